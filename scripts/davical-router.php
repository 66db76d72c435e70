<?php
// Router for PHP's built-in server: /.well-known/ requests go to DAViCal's own handler, as a
// web server's rewrite rule would send them. Everything else is served as usual.
if (strpos($_SERVER['REQUEST_URI'], '/.well-known/') === 0) {
    header('Location: /caldav.php' . $_SERVER['REQUEST_URI'], true, 301);
    return true;
}
return false;
