#!/usr/bin/env bash
# Installs (once) and starts a DAViCal CalDAV/CardDAV server on 127.0.0.1 for the tests and the
# example, creates admin's calendar, address book and gal/ directory, and leaves the server running.
# Settings: DAV_PORT (8008), DAV_PASSWORD (davlib-admin), the admin password set at creation.
set -euo pipefail
PORT=${DAV_PORT:-8008}
PASSWORD=${DAV_PASSWORD:-davlib-admin}
HERE=$(cd "$(dirname "$0")" && pwd)

if ! dpkg -s davical php-cli postgresql curl >/dev/null 2>&1; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends davical php-cli postgresql curl
fi

read -r PGVER PGCLUSTER _ < <(pg_lsclusters -h | head -n 1)
HBA=/etc/postgresql/$PGVER/$PGCLUSTER/pg_hba.conf
sed -i -E 's/^(local\s+all\s+all\s+)peer/\1trust/' "$HBA"
pg_ctlcluster "$PGVER" "$PGCLUSTER" start 2>/dev/null || pg_ctlcluster "$PGVER" "$PGCLUSTER" reload

if ! su postgres -c "psql -Atc \"select 1 from pg_database where datname='davical'\"" | grep -q 1; then
    su postgres -c "/usr/share/davical/dba/create-database.sh davical '$PASSWORD'"
fi

URL=http://127.0.0.1:$PORT
if ! curl -s -o /dev/null "$URL/"; then
    nohup php -S "127.0.0.1:$PORT" -t /usr/share/davical/htdocs "$HERE/davical-router.php" >/tmp/davical-php.log 2>&1 &
    for _ in $(seq 1 50); do curl -s -o /dev/null "$URL/" && break; sleep 0.2; done
fi

# Admin's collections; a 405 means they exist already.
curl -s -o /dev/null -w "MKCALENDAR %{http_code}\n" -u "admin:$PASSWORD" -X MKCALENDAR "$URL/caldav.php/admin/calendar/"
for BOOK in addresses gal; do
    curl -s -o /dev/null -w "MKCOL $BOOK %{http_code}\n" -u "admin:$PASSWORD" -X MKCOL -H "Content-Type: application/xml" \
        --data '<?xml version="1.0" encoding="utf-8"?><D:mkcol xmlns:D="DAV:" xmlns:C="urn:ietf:params:xml:ns:carddav"><D:set><D:prop><D:resourcetype><D:collection/><C:addressbook/></D:resourcetype></D:prop></D:set></D:mkcol>' \
        "$URL/caldav.php/admin/$BOOK/"
done
# gal/ is admin's directory: the principal names it as its directory-gateway.
curl -s -o /dev/null -w "PROPPATCH %{http_code}\n" -u "admin:$PASSWORD" -X PROPPATCH -H "Content-Type: application/xml" \
    --data '<?xml version="1.0" encoding="utf-8"?><D:propertyupdate xmlns:D="DAV:" xmlns:V="urn:ietf:params:xml:ns:carddav"><D:set><D:prop><V:directory-gateway><D:href>/caldav.php/admin/gal/</D:href></V:directory-gateway></D:prop></D:set></D:propertyupdate>' \
    "$URL/caldav.php/admin/"
