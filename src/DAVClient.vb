' Talks to CalDAV and CardDAV servers on top of DAVConnection. It finds a user's calendar, task,
' contact and directory collections, lists and downloads their items, uploads and deletes single
' items, polls a collection for changes and asks for free/busy time. Discovery flows from
' FetchFolders or GetFolder into discoverResource, which probes paths with getObjectRequest until
' a reply names a current-user-principal, then reads the principal's home sets and narrows to one
' collection with resolveObjectRequest and searchForObject. Request bodies are built as strings
' and sent through the inherited IssueRequest, and XML replies are read with XPath under the
' prefixes C, D and A for the CalDAV, DAV and CardDAV namespaces. Found folders are cached in
' FolderItems, and report support seen in replies is recorded in ServerCapability, which
' getContactItems reads back.
Imports System.Web
Imports System.Xml

''' <summary>
''' Uses members it does not declare, such as IssueRequest, EntryPointPath, Host, Port, isSSL,
''' CalDAVAgent, ServerCapability, bLog and LogString, and appends its diagnostics to LogString only
''' when bLog is set.
''' </summary>
Public Class DAVClient
    Inherits DAVConnection

    ''' <summary>
    ''' Cache of found folders keyed by the exact string passed to GetFolder, so "calendar" and
    ''' "Calendar" would be separate keys; GetFolder adds an entry only after its own lookup misses
    ''' and the discovery succeeds.
    ''' </summary>
    Public FolderItems As New List(Of KeyValuePair(Of String, DAVFolder))
    ''' <summary>
    ''' Names under which parseObjectProperties records report support in ServerCapability when a
    ''' PROPFIND reply lists the matching supported report.
    ''' </summary>
    Private Const Feature_Calendar_Report_MultiGet As String = "report/calendar-multiget"
    Private Const Feature_Calendar_Report_Query As String = "report/calendar-query"
    Private Const Feature_Calendar_Report_SyncCollection As String = "report/calendar-sync-collection"

    Private Const Feature_AddressBook_Report_MultiGet As String = "report/addressbook-multiget"
    Private Const Feature_AddressBook_Report_Query As String = "report/addressbook-query"

    Private Const Feature_Report_SyncCollection As String = "report/sync-collection"

    ''' <summary>
    ''' Picks a type from substrings of the lower-cased key, testing in a fixed order so the first
    ''' hit wins: "MyCalendarTasks" gives Calendar because "calendar" is tested before "tasks",
    ''' "$GAL" matches "$gal" as Directory, and a name with none of the words is a plain Folder.
    ''' </summary>
    Public Function GetContainerTypeByName(sFolderKey As String) As DAVContainerType
        If sFolderKey.ToLower.Contains("calendar") Then Return DAVContainerType.Calendar
        If sFolderKey.ToLower.Contains("tasks") Then Return DAVContainerType.Tasks
        If sFolderKey.ToLower.Contains("contacts") Then Return DAVContainerType.Contacts
        If sFolderKey.ToLower.Contains("$gal") Then Return DAVContainerType.Directory
        Return DAVContainerType.Folder

    End Function

    ''' <summary>
    ''' Returns the cached folder for a key, or, on a miss with bAllowDiscovery set, finds it over
    ''' the network and caches it on success. A failed discovery returns Nothing and caches nothing,
    ''' so the next call tries again; with bAllowDiscovery False a miss simply returns Nothing.
    ''' </summary>
    Public Function GetFolder(sFolderKey As String, Optional bAllowDiscovery As Boolean = True, Optional FolderType As DAVContainerType = DAVContainerType.Undefined) As DAVFolder
        Dim CurFolder As DAVContainer = Nothing
        ' Linear scan with an exact, case-sensitive comparison; the first entry with the key wins.
        For Each CurEntry In FolderItems
            If CurEntry.Key = sFolderKey Then
                CurFolder = CurEntry.Value
                Exit For
            End If
        Next

        ' The caller's type wins and the name is consulted only when none is given, so
        ' GetFolder("Work", , Calendar) discovers a calendar although the name alone would give
        ' Folder.
        If FolderType = DAVContainerType.Undefined Then
            FolderType = GetContainerTypeByName(sFolderKey)
        End If

        ' Discovery runs only on a cache miss, so a cached folder is returned as it is even when
        ' the requested type differs from the one it was found as.
        If CurFolder Is Nothing And bAllowDiscovery Then
            ' The request methods fill in this object's properties rather than replacing it, which
            ' is what lets the same instance be cached and returned.
            CurFolder = New DAVFolder(Me)
            ' A plain Folder key is treated as a path and fetched directly; every other type goes
            ' through principal discovery.
            If FolderType = DAVContainerType.Folder Then
                ' Get Folder
                If getObjectRequest(New DAVURI(sFolderKey), FolderType, CurFolder) = DAVResult.Success Then
                    ' The entry is stored under the caller's key, not under the URL the server
                    ' reported.
                    FolderItems.Add(New KeyValuePair(Of String, DAVFolder)(sFolderKey, DirectCast(CurFolder, DAVFolder)))
                Else
                    ' Dropping the half-filled object makes the method return Nothing for this
                    ' key.
                    CurFolder = Nothing
                End If
            Else
                ' Get Family
                If discoverResource(CurFolder, FolderType) = DAVResult.Success Then
                    FolderItems.Add(New KeyValuePair(Of String, DAVFolder)(sFolderKey, DirectCast(CurFolder, DAVFolder)))
                Else
                    CurFolder = Nothing
                End If
            End If
        End If

        Return DirectCast(CurFolder, DAVFolder)
    End Function

    ''' <summary>
    ''' Fills the cache with the four standard collection types, discovering each on its own. With
    ''' bReload False it does nothing once any folder is cached, even if some of the four were never
    ''' found.
    ''' </summary>
    Public Sub FetchFolders(Optional bReload As Boolean = False)
        ' Clearing first makes the calls below rediscover every folder, each of which may issue
        ' several requests.
        If bReload Then FolderItems.Clear()
        If FolderItems.Count = 0 Then
            ' Assume that the discovery process is required
            GetFolder("Contacts", , DAVContainerType.Contacts)
            GetFolder("Calendar", , DAVContainerType.Calendar)
            GetFolder("Tasks", , DAVContainerType.Tasks)
            ' The type is passed explicitly, so these four lookups do not depend on
            ' GetContainerTypeByName.
            GetFolder("$GAL", , DAVContainerType.Directory)
        End If
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(_Host As String, _Port As Integer, _IsSSL As Boolean, _UserName As String, _Password As String, Optional _EntryPoint As String = "")
        MyBase.New(_Host, _Port, _IsSSL, _UserName, _Password, _EntryPoint)
    End Sub

    Public Sub New(_Host As String, _IsSSL As Boolean, _UserName As String, _Password As String)
        MyBase.New(_Host, _IsSSL, _UserName, _Password)
    End Sub

    ''' <summary>
    ''' Copies a node's InnerText into TargetBuffer and treats a missing node as empty text, so
    ''' callers can pass SelectSingleNode results straight in. It returns False only when reading
    ''' the text throws, and TargetBuffer is emptied in that case too; callers in this class ignore
    ''' the return value.
    ''' </summary>
    Public Function GetXMLNodeString(ByRef pNode As XmlNode, ByRef TargetBuffer As String) As Boolean
        Dim bStatus As Boolean = True
        Try
            If pNode IsNot Nothing Then
                TargetBuffer = pNode.InnerText
            Else
                TargetBuffer = String.Empty
            End If
        Catch ex As Exception
            TargetBuffer = String.Empty
            bStatus = False
        End Try


        Return bStatus
    End Function

    ''' <summary>
    ''' Replaces TargetURI with a new DAVURI every time, even when the node is absent, so a property
    ''' missing from a later reply overwrites whatever an earlier reply put there.
    ''' </summary>
    Public Sub GetXMLNodeURI(ByRef pNode As XmlNode, ByRef TargetURI As DAVURI)
        Dim sBuffer As String = ""
        GetXMLNodeString(pNode, sBuffer)

        TargetURI = New DAVURI(sBuffer)
    End Sub

    ''' <summary>
    ''' Copies discovery properties from a reply into DAVObject and records supported reports on the
    ''' connection. Each XPath begins with //, so the first match in document order counts; in a
    ''' Depth 1 listing a value may come from a child entry rather than the listed resource. It
    ''' returns Success in every case.
    ''' </summary>
    Public Function parseObjectProperties(ByRef oXMLDoc As XmlDocument, ByRef DAVObject As DAVContainer) As DAVResult

        Dim iResult As DAVResult = DAVResult.Success
        ' These prefixes belong to this manager only; XPath matches on namespace URI, so the
        ' server may use any prefixes of its own.
        Dim oNSManager As New XmlNamespaceManager(oXMLDoc.NameTable)

        oNSManager.AddNamespace("C", "urn:ietf:params:xml:ns:caldav")
        oNSManager.AddNamespace("D", "DAV:")
        oNSManager.AddNamespace("A", "urn:ietf:params:xml:ns:carddav")

        ' The first href in the document, which for a Depth 0 PROPFIND is the probed resource
        ' itself.
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//D:response/D:href", oNSManager), DAVObject.URI)
        ' discoverResource keeps probing until this principal value is set, so this line decides
        ' whether discovery moves on.
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//D:current-user-principal/D:href", oNSManager), DAVObject.CurrentUserPrincipal)
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//D:principal-URL/D:href", oNSManager), DAVObject.PrincipalURL)

        ' Home sets tell discoverResource where the principal keeps its address books and
        ' calendars; it later asks the container for the one matching the folder type.
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//A:addressbook-home-set/D:href", oNSManager), DAVObject.AddressBookHomeSet)
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//C:calendar-home-set/D:href", oNSManager), DAVObject.CalendarHomeSet)
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//C:schedule-outbox-URL/D:href", oNSManager), DAVObject.ScheduleOutboxURL)

        ' When present, discoverResource uses this gateway directly as the URI of a Directory
        ' folder.
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//A:directory-gateway/D:href", oNSManager), DAVObject.GatewayDirectory)
        GetXMLNodeURI(oXMLDoc.SelectSingleNode("//C:schedule-default-calendar-URL/D:href", oNSManager), DAVObject.ScheduleDefaultCalendarURL)

        ' Determine if the container supports 
        '    Events OR Tasks (or both)

        DAVObject.bSupportsTasks = Not oXMLDoc.SelectSingleNode("//C:supported-calendar-component-set/C:comp[@name='VTODO']", oNSManager) Is Nothing
        ' Both flags come from the first component set in the reply; a container that lists
        ' neither VTODO nor VEVENT, or sends no set, ends with both False.
        DAVObject.bSupportsEvents = Not oXMLDoc.SelectSingleNode("//C:supported-calendar-component-set/C:comp[@name='VEVENT']", oNSManager) Is Nothing
        ' Reset before the test so a reused object does not keep a True from an earlier reply.
        DAVObject.bIsCollection = False

        If Not oXMLDoc.SelectSingleNode("//D:resourcetype/D:collection", oNSManager) Is Nothing Then
            DAVObject.bIsCollection = True
        End If

        ' Calendar is the starting value, so a resource with no calendar, addressbook or directory
        ' resourcetype is typed Calendar; the tests run in order, and if several types appear the
        ' directory test, run last, wins.
        DAVObject.DAVFolderType = DAVContainerType.Calendar
        If Not oXMLDoc.SelectSingleNode("//D:resourcetype/C:calendar", oNSManager) Is Nothing Then
            DAVObject.DAVFolderType = DAVContainerType.Calendar
        End If

        If Not oXMLDoc.SelectSingleNode("//D:resourcetype/A:addressbook", oNSManager) Is Nothing Then
            DAVObject.DAVFolderType = DAVContainerType.Contacts
        End If

        If Not oXMLDoc.SelectSingleNode("//D:resourcetype/A:directory", oNSManager) Is Nothing Then
            DAVObject.DAVFolderType = DAVContainerType.Directory
        End If

        ' A DAV sync-collection report is stored under the calendar feature name whatever kind of
        ' container the reply describes.
        If Not oXMLDoc.SelectSingleNode("//D:supported-report-set/D:supported-report/D:report/D:sync-collection", oNSManager) Is Nothing Then
            Me.ServerCapability.AddFeature(Feature_Calendar_Report_SyncCollection, "")
        End If

        If Not oXMLDoc.SelectSingleNode("//D:supported-report-set/D:supported-report/D:report/C:calendar-multiget", oNSManager) Is Nothing Then
            Me.ServerCapability.AddFeature(Feature_Calendar_Report_MultiGet, "")
        End If

        If Not oXMLDoc.SelectSingleNode("//D:supported-report-set/D:supported-report/D:report/A:addressbook-multiget", oNSManager) Is Nothing Then
            Me.ServerCapability.AddFeature(Feature_AddressBook_Report_MultiGet, "")
        End If

        ' This is the one capability this class reads back: getContactItems falls back to an
        ' addressbook-query only when it was recorded.
        If Not oXMLDoc.SelectSingleNode("//D:supported-report-set/D:supported-report/D:report/A:addressbook-query", oNSManager) Is Nothing Then
            Me.ServerCapability.AddFeature(Feature_AddressBook_Report_Query, "")
        End If


        Return iResult
    End Function

    ''' <summary>
    ''' Loads the body as XML and passes it to parseObjectProperties; an empty body or XML that
    ''' fails to load gives Failure, so an HTTP success with no usable body counts as not found.
    ''' </summary>
    Public Function parseObjectResponse(ByRef davResponse As DAVHTTPResponse, ByRef DAVObject As DAVContainer) As DAVResult
        Dim iResult As DAVResult = DAVResult.Failure
        If Not String.IsNullOrEmpty(davResponse.Body) Then
            Try
                Dim oDoc As New XmlDocument
                ' With no resolver, LoadXml does not fetch external DTDs or entities that the
                ' reply refers to.
                oDoc.XmlResolver = Nothing
                oDoc.LoadXml(davResponse.Body)
                iResult = parseObjectProperties(oDoc, DAVObject)

            Catch ex As Exception
                iResult = DAVResult.Failure
            End Try
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Walks the response entries of a listing and copies the href of the first collection matching
    ''' the wanted type into DAVObject.URI, returning Failure if none matches. Contacts and
    ''' directories match on resourcetype alone, tasks need a calendar listing VTODO, and every
    ''' other type needs a calendar that lists VEVENT or lists no components.
    ''' </summary>
    Public Function searchForObject(ByRef oXMLDoc As XmlDocument, ByRef DAVObject As DAVContainer, FolderType As DAVContainerType) As DAVResult
        Dim iResult As DAVResult = DAVResult.Failure
        Dim oNSManager As New XmlNamespaceManager(oXMLDoc.NameTable)

        oNSManager.AddNamespace("C", "urn:ietf:params:xml:ns:caldav")
        oNSManager.AddNamespace("D", "DAV:")
        oNSManager.AddNamespace("A", "urn:ietf:params:xml:ns:carddav")

        ' Every response entry is examined, including the one for the listed collection itself.
        Dim oNodeList As XmlNodeList = oXMLDoc.SelectNodes("//D:response", oNSManager)

        ' Paths below are relative to the entry, so each property is read from the same entry
        ' whose href is taken.
        For Each oNode As XmlNode In oNodeList
            Try

                Select Case FolderType
                    Case DAVContainerType.Contacts
                        Dim bIsContactContainer As Boolean =
                            Not oNode.SelectSingleNode("D:propstat/D:prop/D:resourcetype/A:addressbook", oNSManager) Is Nothing
                        If bIsContactContainer Then
                            GetXMLNodeURI(oNode.SelectSingleNode("D:href", oNSManager), DAVObject.URI)
                            iResult = DAVResult.Success
                        End If

                    Case DAVContainerType.Tasks
                        Dim bIsTaskContainer As Boolean =
                            Not oNode.SelectSingleNode("D:propstat/D:prop/D:resourcetype/C:calendar", oNSManager) Is Nothing

                        If bIsTaskContainer Then
                            ' Set for every calendar examined, so after a failed search the flag
                            ' reflects the last calendar seen.
                            DAVObject.bSupportsTasks = Not oNode.SelectSingleNode("D:propstat/D:prop/C:supported-calendar-component-set/C:comp[@name='VTODO']", oNSManager) Is Nothing

                            If DAVObject.bSupportsTasks Then
                                Dim sURI As String = ""
                                GetXMLNodeString(oNode.SelectSingleNode("D:href", oNSManager), sURI)
                                DAVObject.URI = New DAVURI(sURI)
                                iResult = DAVResult.Success
                            End If

                        End If

                    ' Only the resourcetype is checked here; component sets play no part for
                    ' directories.
                    Case DAVContainerType.Directory
                        Dim bIsContactContainer As Boolean =
                            Not oNode.SelectSingleNode("D:propstat/D:prop/D:resourcetype/A:directory", oNSManager) Is Nothing

                        If bIsContactContainer Then
                            GetXMLNodeURI(oNode.SelectSingleNode("D:href", oNSManager), DAVObject.URI)
                            iResult = DAVResult.Success
                        End If

                    Case Else

                        Dim bIsCalendarContainer As Boolean =
                            Not oNode.SelectSingleNode("D:propstat/D:prop/D:resourcetype/C:calendar", oNSManager) Is Nothing

                        If bIsCalendarContainer Then
                            ' Example: a listing with a calendar offering only VTODO and then one
                            ' offering VEVENT skips the first and returns the second.
                            DAVObject.bSupportsEvents = Not oNode.SelectSingleNode("D:propstat/D:prop/C:supported-calendar-component-set/C:comp[@name='VEVENT']", oNSManager) Is Nothing

                            If Not DAVObject.bSupportsEvents AndAlso
                                oNode.SelectSingleNode("D:propstat/D:prop/C:supported-calendar-component-set/C:comp", oNSManager) Is Nothing Then
                                ' If no supported components are specified - assume that is an event-capable container
                                DAVObject.bSupportsEvents = True
                            End If

                            ' A match writes both the flag and the URI; a rejected calendar still
                            ' leaves its bSupportsEvents value on DAVObject.
                            If DAVObject.bSupportsEvents Then
                                GetXMLNodeURI(oNode.SelectSingleNode("D:href", oNSManager), DAVObject.URI)
                                iResult = DAVResult.Success
                            End If

                        End If
                End Select

                ' Tested after each entry, so the first match ends the scan; an exception from one
                ' entry is swallowed and the next entry is tried.
                If iResult = DAVResult.Success Then
                    Exit For
                End If

            Catch ex As Exception
            End Try
        Next


        Return iResult
    End Function

    ''' <summary>
    ''' Lists the children of a URL, normally a home set, with a PROPFIND and picks one collection
    ''' of the wanted type through parseResolveObjectRequest. On success DAVObject.URI is the
    ''' matching child, or the queried URL itself when the matched URI is not set; on failure a note
    ''' goes to the log when logging is on.
    ''' </summary>
    Public Function resolveObjectRequest(ByRef HomeSetURL As DAVURI, ByRef DAVObject As DAVContainer, Optional FolderType As DAVContainerType = DAVContainerType.Calendar) As DAVResult
        Dim iResult As DAVResult = DAVResult.Success

        ' Request query target namespace
        Dim sRequest As String = "PROPFIND"
        Dim bDoSearch As Boolean = False

        Try
            Dim CustomHeaders As New BasicHeaderBuilder
            CustomHeaders.AddEntry("Content-Type", "application/xml; charset=utf-8", False)
            ' The PROPFIND branch below asks for Depth 1, since the children must be listed to
            ' find the matching one.
            CustomHeaders.AddEntry("Depth", "0", False)

            Dim sBody As String = ""

            If bDoSearch Then
                sRequest = "SEARCH"

                sBody = "<D:searchrequest xmlns:D=" + Chr(34) + "DAV:" + Chr(34) + ">"
                sBody &= "<D:basicsearch>"
                sBody &= "<D:select>"
                sBody &= "<D:prop>"
                sBody &= "<D:getetag/>"
                sBody &= "<D:displayname/>"
                sBody &= "<D:current-user-principal/>"
                sBody &= "<D:principal-URL/>"
                sBody &= "<D:supported-report-set/>"
                sBody &= "<D:resourcetype/>"
                If FolderType = DAVContainerType.Calendar Or FolderType = DAVContainerType.Tasks Then
                    sBody += "<C:supported-calendar-component-set xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + "/>"
                End If
                sBody &= "</D:prop>"
                sBody &= "</D:select>"
                sBody &= "<D:from>"
                sBody &= "<D:scope>"
                sBody &= "<D:href>" & HomeSetURL.GetURL & "</D:href>"
                sBody &= "<D:depth>1</D:depth>"
                sBody &= "</D:scope>"
                sBody &= "</D:from>"
                sBody &= "<D:where>"
                sBody &= "<D:is-collection/>"
                sBody &= "</D:where>"
                sBody &= "</D:basicsearch>"
                sBody &= "</D:searchrequest>"

            Else
                CustomHeaders.Serialise.Set("Depth", "1")

                ' In this body A is the DAV namespace, unlike the parsing code where A means
                ' CardDAV; the server reads only the namespace URI.
                sBody = "<A:propfind xmlns:A=" + Chr(34) + "DAV:" + Chr(34) + ">"
                sBody &= "<A:prop>"
                sBody &= "<A:current-user-principal/>"
                sBody &= "<A:principal-URL/>"
                sBody &= "<A:resourcetype/>"
                ' searchForObject needs the component set to tell VEVENT calendars from VTODO
                ' ones; without it in the reply a task calendar could not match.
                If FolderType = DAVContainerType.Calendar Or FolderType = DAVContainerType.Tasks Then
                    sBody += "<C:supported-calendar-component-set xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + "/>"
                End If
                ' Asking for supported-report-set lets parseObjectProperties record multiget and
                ' query support from this listing.
                If FolderType = DAVContainerType.Calendar Or FolderType = DAVContainerType.Tasks Or FolderType = DAVContainerType.Contacts Then
                    sBody &= "<A:supported-report-set/>"
                End If

                sBody &= "</A:prop>"
                sBody &= "</A:propfind>"
            End If

            ' HomeSetURL is the target, so the collections found are its children.
            Dim davRequest As New DAVHTTPRequest(Me, sRequest, HomeSetURL, CustomHeaders.Serialise, sBody)

            ' Only calendar lookups override the user agent, with the connection's CalDAVAgent
            ' value.
            If FolderType = DAVContainerType.Calendar Then
                davRequest.UserAgent = CalDAVAgent
            End If


            Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
            iResult = davResponse.Result

            If iResult = DAVResult.Success Then
                iResult = parseResolveObjectRequest(davResponse, DAVObject, FolderType)

                ' The status is logged only when the request itself succeeded; a failed request
                ' goes straight to the failure branch.
                If bLog Then LogString &= "Attempted to locate collection at: " & HomeSetURL.GetURL & ". Status=" & davResponse.StatusCode.ToString
            End If

            If iResult = DAVResult.Success Then
                ' The If branch is empty on purpose of its test: a URI found by the search is
                ' kept, otherwise the queried URL is used.
                If DAVObject.URI.IsSet Then
                Else
                    DAVObject.URI = HomeSetURL
                End If
            Else
                If bLog Then
                    ' The not-found note is added only when the transport reported no error, which
                    ' marks a listing with no match apart from a failed connection.
                    If davResponse.LastError = 0 Then
                        LogString &= ", Collectioon could not be found "
                    End If
                    LogString &= "." & vbCrLf
                End If
            End If

        Catch ex As Exception
            ' Any exception while building, sending or parsing becomes Failure, with nothing
            ' logged.
            iResult = DAVResult.Failure
        End Try

        Return iResult
    End Function

    ''' <summary>
    ''' Runs the general property parse first so principal, home sets and report support in the
    ''' listing are captured, then lets searchForObject decide the result, overwriting the first
    ''' one. The property parse also sets DAVObject.URI to the first href, the listed collection; a
    ''' match replaces it. An empty body returns Success and changes nothing.
    ''' </summary>
    Public Function parseResolveObjectRequest(ByRef davResponse As DAVHTTPResponse, ByRef DAVObject As DAVContainer, FolderType As DAVContainerType) As DAVResult
        Dim iResult As DAVResult = DAVResult.Success
        If Not String.IsNullOrEmpty(davResponse.Body) Then
            Try
                Dim oDoc As New XmlDocument
                oDoc.XmlResolver = Nothing
                oDoc.LoadXml(davResponse.Body)

                iResult = parseObjectProperties(oDoc, DAVObject)

                iResult = searchForObject(oDoc, DAVObject, FolderType)

            Catch ex As Exception
                iResult = DAVResult.Failure
            End Try

        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Reads the display name and a change marker from a PROPFIND reply: calendars and tasks prefer
    ''' the calendarserver getctag, and any type falls back to the DAV getetag when no ctag is
    ''' present. A body that fails to load leaves both values as they were and returns Failure.
    ''' </summary>
    Public Function parseObjectState(ByRef davResponse As DAVHTTPResponse, ByRef DAVContainerProps As DAVContainer, _davFolderType As DAVContainerType)
        Dim iResult As DAVResult = DAVResult.Success

        If Not String.IsNullOrEmpty(davResponse.Body) Then
            Try
                Dim oDoc As New XmlDocument
                oDoc.XmlResolver = Nothing
                oDoc.LoadXml(davResponse.Body)

                Dim oNSManager As New XmlNamespaceManager(oDoc.NameTable)
                oNSManager.AddNamespace("C", "urn:ietf:params:xml:ns:caldav")
                oNSManager.AddNamespace("D", "DAV:")
                oNSManager.AddNamespace("A", "urn:ietf:params:xml:ns:carddav")
                oNSManager.AddNamespace("CS", "http://calendarserver.org/ns/")

                GetXMLNodeString(oDoc.SelectSingleNode("//D:prop/D:displayname", oNSManager), DAVContainerProps.DisplayName)
                ' Cleared before the lookups so a reply with neither tag leaves it empty;
                ' PollFolderForChanges then sees that as a change from a stored tag.
                DAVContainerProps.ChangeTag = String.Empty

                If _davFolderType = DAVContainerType.Calendar Or _davFolderType = DAVContainerType.Tasks Then
                    GetXMLNodeString(oDoc.SelectSingleNode("//D:prop/CS:getctag", oNSManager), DAVContainerProps.ChangeTag)
                End If

                If String.IsNullOrEmpty(DAVContainerProps.ChangeTag) Then
                    ' Attempt to discover a standard ETag
                    GetXMLNodeString(oDoc.SelectSingleNode("//D:prop/D:getetag", oNSManager), DAVContainerProps.ChangeTag)
                End If

            Catch ex As Exception
                iResult = DAVResult.Failure
            End Try
        Else
            iResult = DAVResult.Failure
        End If


        Return iResult
    End Function

    ''' <summary>
    ''' PROPFINDs the container's own URI for its display name, etag and, for calendars and tasks,
    ''' ctag, and stores what parseObjectState extracts. The result returned is the HTTP result;
    ''' parseObjectState's own result is ignored, so a body that fails to load still returns Success
    ''' with the old values kept.
    ''' </summary>
    Public Function getObjectState(ByRef DAVContainerProps As DAVContainer, _davFolderType As DAVContainerType) As DAVResult
        Dim iResult As DAVResult = DAVResult.Success

        Dim sBody As String = "<d:propfind xmlns:d=" + Chr(34) + "DAV:" + Chr(34)
        ' The calendarserver namespace is declared only when the ctag is requested, so contact
        ' bodies carry no unused prefix.
        If _davFolderType = DAVContainerType.Calendar Or _davFolderType = DAVContainerType.Tasks Then
            sBody &= " xmlns:cs=" + Chr(34) + "http://calendarserver.org/ns/" + Chr(34)
        End If
        sBody &= ">"

        sBody &= "<d:prop>"
        sBody &= "<d:displayname/>"
        If _davFolderType = DAVContainerType.Calendar Or _davFolderType = DAVContainerType.Tasks Then
            sBody &= "<cs:getctag/>"
        End If
        sBody &= "<d:getetag/>"
        sBody &= "</d:prop>"
        sBody &= "</d:propfind>"

        Dim davRequestHeaders As New Net.WebHeaderCollection
        davRequestHeaders.Add("Content-Type", "application/xml")
        Dim davRequest As New DAVHTTPRequest(Me, "PROPFIND", DAVContainerProps.URI, davRequestHeaders, sBody)
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
        iResult = davResponse.Result

        parseObjectState(davResponse, DAVContainerProps, _davFolderType)

        Return iResult
    End Function

    ''' <summary>
    ''' Sends a Depth 0 PROPFIND to one URL for the principal, home sets and report support that fit
    ''' the folder type. On success it parses the reply into DAVObject and sets its URI to the
    ''' request's URI; on failure it stores the status and error on ServiceURL.
    ''' </summary>
    Public Function getObjectRequest(ServiceURL As DAVURI, _davFolderType As DAVContainerType, ByRef DAVObject As DAVContainer) As DAVResult

        Dim iResult As DAVResult = DAVResult.Success

        Dim sBody As String = "<D:propfind xmlns:D=" + Chr(34) + "DAV:" + Chr(34) + ">"
        sBody &= "<D:prop>"
        sBody &= "<D:current-user-principal/>"
        sBody &= "<D:principal-URL/>"
        sBody &= "<D:resourcetype/>"
        ' Calendar and task probes ask for CalDAV properties and contact and directory probes for
        ' CardDAV ones; a plain Folder probe asks for neither and gets only principal and
        ' resourcetype.
        If _davFolderType = DAVContainerType.Calendar Or _davFolderType = DAVContainerType.Tasks Then
            sBody &= "<C:schedule-outbox-URL xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + "/>"
            sBody &= "<C:calendar-home-set xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + "/>"
            sBody &= "<C:supported-calendar-data xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + "/>"
            sBody &= "<D:supported-report-set/>"
        End If

        If _davFolderType = DAVContainerType.Contacts Or _davFolderType = DAVContainerType.Directory Then
            sBody &= "<V:addressbook-home-set xmlns:V=" + Chr(34) + "urn:ietf:params:xml:ns:carddav" + Chr(34) + "/>"
            sBody &= "<V:directory-gateway xmlns:V=" + Chr(34) + "urn:ietf:params:xml:ns:carddav" + Chr(34) + "/>"
            sBody &= "<V:supported-address-data xmlns:V=" + Chr(34) + "urn:ietf:params:xml:ns:carddav" + Chr(34) + "/>"
            sBody &= "<D:supported-report-set/>"
        End If
        sBody &= "</D:prop>"
        sBody &= "</D:propfind>"

        Dim davRequestHeaders As New Net.WebHeaderCollection
        davRequestHeaders.Add("Content-Type", "application/xml")
        ' Depth 0 limits the reply to the probed URL itself, so the // lookups in
        ' parseObjectProperties read that resource's properties.
        davRequestHeaders.Add("Depth", "0")

        Dim davRequest As New DAVHTTPRequest(Me, "PROPFIND", ServiceURL, davRequestHeaders, sBody)

        ' This probe resubmits authenticated redirections, while the other requests in this class
        ' use AllowRedirections.
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.ResubmitAuthenticatedRedirections, 5)
        iResult = davResponse.Result

        If bLog Then
            LogString &= "Attempted to locate resource at: " & ServiceURL.GetURL & ". Status=" & davResponse.StatusCode.ToString
            ' The whole reply body goes into the log, so each probe can add a large entry.
            LogString &= IIf(Not String.IsNullOrEmpty(davResponse.Body), ". Response: " & davResponse.Body, "")
            If davResponse.LastError <> 0 Then
                LogString &= ", Error=" & davResponse.LastError.ToString
            End If
            LogString &= "." & vbCrLf
        End If

        If iResult = DAVResult.Success Then
            ' A container marked as a home set keeps its properties: the request still runs and
            ' its status is returned, but nothing is parsed into it.
            If Not DAVObject.bIsHomeSet Then
                ' parseObjectResponse fails on an empty body or XML that fails to load, turning an
                ' HTTP success into Failure.
                iResult = parseObjectResponse(davResponse, DAVObject)

                If iResult = DAVResult.Success Then
                    ' For discovery probes this records which path produced the reply, and
                    ' discoverResource later lists that URL when no home set is found.
                    DAVObject.URI = davRequest.URI
                End If
            End If
        Else
            ' Update container objects with last error and last status values.
            ServiceURL.LastError = davResponse.LastError
            ServiceURL.StatusCode = davResponse.StatusCode

        End If

        getObjectRequest = iResult

    End Function

    ''' <summary>
    ''' Finds one collection of the requested type by first locating the user's principal. It probes
    ''' the entry point, a well-known path or the caller's hint, and, unless the caller gave a hint
    ''' with no entry point set, a list of common paths until a reply names a principal. Directories
    ''' then use an advertised gateway; other types ask the principal for a home set and resolve a
    ''' collection under it. Results are written into DAVFolder; with no principal it logs and
    ''' fails.
    ''' </summary>
    Public Function discoverResource(ByRef DAVFolder As DAVContainer, Optional DAVFolderType As DAVContainerType = DAVContainerType.Calendar, Optional WellKnownHint As String = Nothing) As DAVResult
        Dim UserHints As New DAVContainer, DiscoveredFolders As DAVContainer
        Dim iResult As DAVResult = DAVResult.Success

        ' Cleared only when the caller passes its own hint and no entry point is set, which skips
        ' the fallback probes below.
        Dim bIsWellKnownHint As Boolean = True


        If String.IsNullOrEmpty(EntryPointPath) Then
            If String.IsNullOrEmpty(WellKnownHint) Then
                If DAVFolderType = DAVContainerType.Calendar Or DAVFolderType = DAVContainerType.Tasks Then
                    ' Example: a Tasks lookup with no entry point probes /.well-known/caldav
                    ' first; a Folder lookup has no well-known path and goes straight to the
                    ' fallback list.
                    WellKnownHint = "/.well-known/caldav"
                ElseIf DAVFolderType = DAVContainerType.Contacts Or DAVFolderType = DAVContainerType.Directory Then
                    WellKnownHint = "/.well-known/carddav"
                Else
                    WellKnownHint = Nothing
                End If
            Else
                bIsWellKnownHint = False
            End If


            If Not String.IsNullOrEmpty(WellKnownHint) Then
                ' This result is overwritten later; only whether UserHints gained a principal
                ' decides the next step.
                iResult = getObjectRequest(New DAVURI(WellKnownHint), DAVFolderType, UserHints)
            End If

        Else
            ' A configured entry point replaces the well-known path, but the fallback probes below
            ' still run if it yields no principal.
            iResult = getObjectRequest(New DAVURI(EntryPointPath), DAVFolderType, UserHints)
        End If

        ' Each probe runs only while no principal is set; a probe that fails at HTTP level leaves
        ' UserHints as it was, and a successful one replaces the principal with whatever its reply
        ' holds. Order for Contacts: /, /WebDAV, /dav, /carddav, /addressbook, /home; Calendar
        ' tries /caldav instead of the two CardDAV paths, and Tasks and Directory try the CardDAV
        ' ones.
        If bIsWellKnownHint Then
            If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                getObjectRequest(New DAVURI("/"), DAVFolderType, UserHints)
            End If

            If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                getObjectRequest(New DAVURI("/WebDAV"), DAVFolderType, UserHints)
            End If

            If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                getObjectRequest(New DAVURI("/dav"), DAVFolderType, UserHints)
            End If

            If DAVFolderType = DAVContainerType.Calendar Then
                If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                    getObjectRequest(New DAVURI("/caldav"), DAVFolderType, UserHints)
                End If
            End If

            If DAVFolderType <> DAVContainerType.Calendar Then
                If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                    getObjectRequest(New DAVURI("/carddav"), DAVFolderType, UserHints)
                End If

                If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                    getObjectRequest(New DAVURI("/addressbook"), DAVFolderType, UserHints)
                End If
            End If

            If UserHints.CurrentUserPrincipal Is Nothing OrElse Not UserHints.CurrentUserPrincipal.IsSet Then
                getObjectRequest(New DAVURI("/home"), DAVFolderType, UserHints)
            End If

        End If


        ' DiscoveredFolders takes the principal's own properties, kept apart from DAVFolder so its
        ' home sets can be read without touching the result object.
        DiscoveredFolders = New DAVContainer()
        If UserHints.CurrentUserPrincipal IsNot Nothing AndAlso UserHints.CurrentUserPrincipal.IsSet Then
            If DAVFolderType = DAVContainerType.Directory Then
                ' The gateway comes from the probe reply itself, so a directory that advertises
                ' one needs no request to the principal; the home sets are copied across as well.
                If Not UserHints.GatewayDirectory Is Nothing And UserHints.GatewayDirectory.IsSet Then
                    DAVFolder.URI = UserHints.GatewayDirectory
                    DAVFolder.GatewayDirectory = UserHints.GatewayDirectory
                    DAVFolder.CurrentUserPrincipal = UserHints.CurrentUserPrincipal
                    DAVFolder.CalendarHomeSet = UserHints.CalendarHomeSet
                    DAVFolder.AddressBookHomeSet = UserHints.AddressBookHomeSet
                    DAVFolder.DAVFolderType = DAVContainerType.Directory
                    iResult = DAVResult.Success
                Else
                    ' Without a gateway, the URL whose reply gave the principal is listed for a
                    ' directory collection.
                    iResult = resolveObjectRequest(UserHints.URI, DAVFolder, DAVFolderType)
                End If
            Else
                If DAVFolderType = DAVContainerType.Folder Then
                    ' A plain Folder has no home set to look up, so this path reports Failure.
                    iResult = DAVResult.Failure
                Else
                    ' The principal is fetched for its home sets; its own result is overwritten by
                    ' the resolve step below.
                    iResult = getObjectRequest(UserHints.CurrentUserPrincipal, DAVFolderType, DiscoveredFolders)

                    Dim TargetCollectionURI As DAVURI = DiscoveredFolders.GetHomeSetURIByType(DAVFolderType)

                    ' With no home set of the right type the probed URL is listed instead, so
                    ' collections directly under it can still be found.
                    If TargetCollectionURI Is Nothing OrElse Not TargetCollectionURI.IsSet Then
                        ' Attempt to resolve the collection
                        iResult = resolveObjectRequest(UserHints.URI, DAVFolder, DAVFolderType)
                    Else

                        iResult = resolveObjectRequest(TargetCollectionURI, DAVFolder, DAVFolderType)
                    End If

                    ' The scheduling outbox is taken from the principal when the collection
                    ' listing supplied none.
                    If DAVFolder.ScheduleOutboxURL Is Nothing OrElse Not DAVFolder.ScheduleOutboxURL.IsSet Then
                        DAVFolder.ScheduleOutboxURL = DiscoveredFolders.ScheduleOutboxURL
                    End If

                    If iResult <> DAVResult.Success Then
                        If TargetCollectionURI Is Nothing OrElse TargetCollectionURI.IsSet Then
                            If Not DiscoveredFolders.GatewayDirectory Is Nothing And DiscoveredFolders.CalendarHomeSet.IsSet Then
                                DAVFolder.CalendarHomeSet = TargetCollectionURI
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' The message names the configured scheme, host and port rather than the paths that
            ' were probed.
            If bLog Then
                LogString &= "Unable to locate DAV Service [Current User Principal resource] at: "
                LogString += IIf(isSSL, "https://", "http://") + Host & ":" & Port
                If Not UserHints.URI Is Nothing AndAlso UserHints.URI.LastError > 0 Then
                    LogString &= ", HTTP Error: " & UserHints.URI.LastError
                End If
                LogString &= ". Please review the server settings (and verify the configuration of any firewalls)." & vbCrLf
            End If

            iResult = DAVResult.Failure
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Turns bare LF line ends into CRLF and drops lone CRs, but only when the text holds no CRLF
    ''' at all; text with any CRLF is left as it is. It returns 1 when no CRLF was present and 2
    ''' otherwise, and callers here ignore the value. Example: "A" CR "B" LF "C" becomes "AB" CRLF
    ''' "C".
    ''' </summary>
    Public Function NormaliseCrLf(ByRef sData As String) As Int64
        If Not sData.Contains(vbCrLf) Then
            sData = sData.Replace(vbCr, "")
            sData = sData.Replace(vbLf, vbCrLf)
            NormaliseCrLf = 1
        Else
            NormaliseCrLf = 2
        End If
    End Function

    ''' <summary>
    ''' Turns each response entry of a multistatus reply into a DAVItem and adds it when it is not a
    ''' collection and its content type suits the folder type; ids are the last URL-decoded segment
    ''' of the href. Items is cleared first unless bAppend is set, so batched calls can build one
    ''' list. Any XML error stops the scan with Failure but keeps the items already added.
    ''' </summary>
    Public Function parseDAVItemList(ByRef davResponse As DAVHTTPResponse, ByRef Items As List(Of DAVItem), Optional DAVFolderType As DAVContainerType = DAVContainerType.Calendar, Optional bAppend As Boolean = False) As DAVResult
        Dim iResult As DAVResult = DAVResult.Success

        ' Clearing comes before the empty-body check, so an empty reply in replace mode leaves
        ' Items empty and returns Failure.
        If Not bAppend Then Items.Clear()

        Dim bIsCollection As Boolean = False

        If Not String.IsNullOrEmpty(davResponse.Body) Then
            Dim xmlDoc As New XmlDocument
            xmlDoc.XmlResolver = Nothing
            Try

                xmlDoc.LoadXml(davResponse.Body)


                Dim oNSManager As New XmlNamespaceManager(xmlDoc.NameTable)

                oNSManager.AddNamespace("C", "urn:ietf:params:xml:ns:caldav")
                oNSManager.AddNamespace("D", "DAV:")
                oNSManager.AddNamespace("A", "urn:ietf:params:xml:ns:carddav")
                Dim oNodeList As XmlNodeList = xmlDoc.SelectNodes("//D:response", oNSManager)

                For Each oNode As XmlNode In oNodeList
                    Dim oCalItem As New DAVItem

                    ' The raw href goes into the item's URI path as received; only the id below is
                    ' decoded.
                    GetXMLNodeString(oNode.SelectSingleNode("D:href", oNSManager), oCalItem.URI.Path)

                    ' Example: "/cal/home/a%201.ics" gives id "a 1.ics", while "/cal/home/sub/"
                    ' ends in an empty segment and gets id "/".
                    Dim sCalItem As String = HttpUtility.UrlDecode(oCalItem.URI.Path)
                    Dim slID() As String = sCalItem.Split("/")
                    If slID.Length > 0 Then
                        oCalItem.ItemId = slID(slID.GetUpperBound(0))
                    End If

                    bIsCollection = sCalItem.EndsWith("/")
                    If bIsCollection Then
                        oCalItem.ItemId &= "/"
                    End If

                    If String.IsNullOrEmpty(oCalItem.ItemId) Then
                        oCalItem.ItemId = sCalItem
                    End If

                    Dim oTempNode As XmlNode = oNode.SelectSingleNode("D:propstat/D:prop", oNSManager)

                    If Not oTempNode Is Nothing Then
                        ' Collection status is now taken from resourcetype, replacing the
                        ' trailing-slash test above, while the slash stays on the id.
                        bIsCollection = Not oTempNode.SelectSingleNode("D:resourcetype/D:collection", oNSManager) Is Nothing

                        ' Contact and directory replies carry address-data and everything else
                        ' calendar-data; a listing PROPFIND has neither, so Data stays empty.
                        Select Case DAVFolderType
                            Case DAVContainerType.Contacts
                                GetXMLNodeString(oTempNode.SelectSingleNode("A:address-data", oNSManager), oCalItem.Data)
                                NormaliseCrLf(oCalItem.Data)
                            Case DAVContainerType.Directory
                                GetXMLNodeString(oTempNode.SelectSingleNode("A:address-data", oNSManager), oCalItem.Data)
                                NormaliseCrLf(oCalItem.Data)
                            Case Else
                                GetXMLNodeString(oTempNode.SelectSingleNode("C:calendar-data", oNSManager), oCalItem.Data)
                                NormaliseCrLf(oCalItem.Data)
                        End Select

                    Else
                        ' A status-only entry, such as a 404 for a missing item, holds no item.
                        Continue For
                    End If

                    ' The etag becomes the item's ChangeTag, which later updates and comparisons
                    ' rely on.
                    GetXMLNodeString(oTempNode.SelectSingleNode("D:getetag", oNSManager), oCalItem.ChangeTag)
                    GetXMLNodeString(oTempNode.SelectSingleNode("D:getcontenttype", oNSManager), oCalItem.ContentType)

                    ' Sniffing the data overrides the server's content type, so a body served with
                    ' a generic type still qualifies; with no data the server's type stands.
                    If oCalItem.Data.StartsWith("BEGIN:VCARD", StringComparison.OrdinalIgnoreCase) Then
                        oCalItem.ContentType = "text/x-vcard"
                    ElseIf oCalItem.Data.StartsWith("BEGIN:VCALENDAR", StringComparison.OrdinalIgnoreCase) Then
                        oCalItem.ContentType = "text/calendar"
                    End If

                    ' Only Calendar and Contacts can yield items, so Directory and Tasks keep
                    ' nothing here; getItems and getContactItems always pass Contacts, and
                    ' getCalendarItems uses the Calendar default for task folders as well. A type
                    ' such as "text/calendar; charset=utf-8" passes because Contains is used.
                    Dim bIsSupportedFormat As Boolean =
                        ((DAVFolderType = DAVContainerType.Calendar) And (oCalItem.ContentType.ToLower.Contains("text/calendar"))) Or
                        ((DAVFolderType = DAVContainerType.Contacts) And ((oCalItem.ContentType.ToLower.Contains("text/vcard")) Or (oCalItem.ContentType.ToLower.Contains("text/x-vcard"))))

                    If Not bIsCollection And bIsSupportedFormat Then
                        Items.Add(oCalItem)
                    End If
                Next

            Catch ex As Exception
                iResult = DAVResult.Failure
            End Try


        Else
            iResult = DAVResult.Failure
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Refreshes DAVFolder.Items in one of three ways: a Depth 1 PROPFIND of etags and types when
    ''' bGetData is False, a calendar-multiget of the named items when data is wanted and ItemList
    ''' has names, or a calendar-query for every VCALENDAR object otherwise. The reply replaces
    ''' Items, and entries without a calendar type are dropped by parseDAVItemList.
    ''' </summary>
    Public Function getCalendarItems(ByRef DAVFolder As DAVContainer, Optional ByRef ItemList As List(Of String) = Nothing, Optional bGetData As Boolean = False) As DAVResult
        Dim iResult As DAVResult = DAVResult.Success

        Dim sRequest As String = "REPORT"
        Dim davRequestHeaders As New BasicHeaderBuilder

        davRequestHeaders.AddEntry("Content-Type", "application/xml;charset=" + Chr(34) + "utf-8" + Chr(34), True)

        Dim sBody As String = ""

        If Not bGetData Then
            sRequest = "PROPFIND"
            sBody &= "<A:propfind xmlns:A=" + Chr(34) + "DAV:" + Chr(34) + ">"
            sBody &= "<A:prop>"
            sBody &= "<A:getetag/>"
            sBody &= "<A:getcontenttype/>"
            sBody &= "<A:resourcetype/>"
            sBody &= "</A:prop>"
            sBody &= "</A:propfind>"

            davRequestHeaders.AddEntry("Depth", "1", False)

        Else
            If Not (ItemList Is Nothing) AndAlso ItemList.Count > 0 Then
                ' Batch Multi-Get
                davRequestHeaders.AddEntry("Depth", "0", False)

                ' Multiget is a REPORT on the folder at Depth 0 that names each item by href, so
                ' only those items come back.
                sBody = "<C:calendar-multiget xmlns:D=" + Chr(34) + "DAV:" + Chr(34) + " xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + ">"
                sBody &= "<D:prop>"
                sBody &= "<D:getetag/>"
                sBody &= "<C:calendar-data/>"
                sBody &= "<D:getcontenttype/>"
                sBody &= "</D:prop>"

                For Each sItem As String In ItemList
                    Dim sItemPath As String = DAVFolder.URI.Path
                    ' Item names are relative to the folder and are the decoded ItemIds, so they
                    ' are escaped for the href. Folder "/cal/home" and "a 1.ics" give
                    ' "/cal/home/a%201.ics".
                    If Not DAVFolder.URI.Path.EndsWith("/") Then sItemPath &= "/"
                    sItemPath &= Uri.EscapeDataString(sItem)

                    sBody &= "<A:href xmlns:A=" + Chr(34) + "DAV:" + Chr(34) + ">" & sItemPath & "</A:href>"

                Next
                sBody &= "</C:calendar-multiget>"
            Else
                ' Search for items (this request type is not particularly conducive to large numbers of items)
                davRequestHeaders.AddEntry("Depth", "1", False)

                ' The filter matches every calendar object with no time range, so the whole
                ' collection's data comes back in one reply.
                sBody = "<c:calendar-query xmlns:d=" + Chr(34) + "DAV:" + Chr(34) + " xmlns:c=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + ">"
                sBody &= "<d:prop>"

                sBody &= "<d:getetag/>"
                ' bGetData is always True on this path, so calendar-data is always requested.
                If bGetData Then sBody &= "<c:calendar-data/>"
                sBody &= "<d:getcontenttype/>"
                sBody &= "</d:prop>"
                sBody &= "<c:filter>"
                sBody &= "<c:comp-filter name=" + Chr(34) + "VCALENDAR" + Chr(34) + "/>"
                sBody &= "</c:filter>"
                sBody &= "</c:calendar-query>"
            End If
        End If

        ' All three kinds of request target the folder URI itself.
        Dim davRequest As New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
        iResult = davResponse.Result

        If iResult = DAVResult.Success Then
            ' Parsed with the Calendar default whatever the folder's own type, replacing the
            ' previous list.
            iResult = parseDAVItemList(davResponse, DAVFolder.Items)
        End If


        Return iResult
    End Function


    ''' <summary>
    ''' Lists a folder with a Depth 1 PROPFIND for etags, content types and resourcetypes and
    ''' replaces DAVFolder.Items with the result, judging each entry as a contact; the body matches
    ''' what FormatItemPROPFINDRequest builds.
    ''' </summary>
    Public Function getItems(ByRef DAVFolder As DAVContainer) As DAVResult
        Dim iResult As DAVResult = DAVResult.Success

        Dim sRequest As String = "PROPFIND"
        Dim davRequestHeaders As New BasicHeaderBuilder

        davRequestHeaders.AddEntry("Content-Type", "application/xml;charset=" + Chr(34) + "utf-8" + Chr(34), True)

        Dim sBody As String = ""


        sBody &= "<A:propfind xmlns:A=" + Chr(34) + "DAV:" + Chr(34) + ">"
        sBody &= "<A:prop>"
        sBody &= "<A:getetag/>"
        sBody &= "<A:getcontenttype/>"
        sBody &= "<A:resourcetype/>"
        sBody &= "</A:prop>"
        sBody &= "</A:propfind>"

        davRequestHeaders.AddEntry("Depth", "1", False)


        Dim davRequest As New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
        iResult = davResponse.Result

        If iResult = DAVResult.Success Then
            ' Only entries whose type names a vCard are kept; no data is requested, so the
            ' sniffing in parseDAVItemList has nothing to act on.
            iResult = parseDAVItemList(davResponse, DAVFolder.Items, DAVContainerType.Contacts)
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Body for a listing PROPFIND that asks only for etag, content type and resourcetype, enough
    ''' to spot changed items and skip sub-collections without downloading data.
    ''' </summary>
    Private Function FormatItemPROPFINDRequest() As String
        Dim sBody As String = ""

        sBody &= "<A:propfind xmlns:A=" + Chr(34) + "DAV:" + Chr(34) + ">"
        sBody &= "<A:prop>"
        sBody &= "<A:getetag/>"
        sBody &= "<A:getcontenttype/>"
        sBody &= "<A:resourcetype/>"
        sBody &= "</A:prop>"
        sBody &= "</A:propfind>"

        Return sBody
    End Function

    ''' <summary>
    ''' Builds an addressbook-multiget REPORT body naming each item by an href under the folder
    ''' path. A on the root means CardDAV, so each href redeclares A as DAV locally. Example: folder
    ''' "/ab" with names "x.vcf" and "y z.vcf" gives "/ab/x.vcf" and "/ab/y%20z.vcf"; an empty list
    ''' gives a body with no hrefs.
    ''' </summary>
    Public Function FormatMultiGetRequest(ByRef DAVFolder As DAVContainer, ByRef ItemList As List(Of String)) As String
        Dim sBody As String = "<A:addressbook-multiget xmlns:D=" + Chr(34) + "DAV:" + Chr(34) + " xmlns:A=" + Chr(34) + "urn:ietf:params:xml:ns:carddav" + Chr(34) + ">"
        sBody &= "<D:prop>"
        sBody &= "<D:getetag/>"
        sBody &= "<A:address-data/>"
        sBody &= "<D:getcontenttype/>"
        sBody &= "</D:prop>"

        For Each sItem As String In ItemList
            Dim sItemPath As String = DAVFolder.URI.Path
            If Not DAVFolder.URI.Path.EndsWith("/") Then sItemPath &= "/"
            ' Names are the decoded ItemIds, so they are escaped again for the href.
            sItemPath &= Uri.EscapeDataString(sItem)

            sBody &= "<A:href xmlns:A=" + Chr(34) + "DAV:" + Chr(34) + ">" & sItemPath & "</A:href>"

        Next
        sBody &= "</A:addressbook-multiget>"

        Return sBody
    End Function

    ''' <summary>
    ''' Loads a contact or directory folder. Without bGetData it lists etags and types, replacing
    ''' Items. With bGetData and no ItemList it lists the folder, then fetches each listed card by
    ''' multiget in batches, appending to the current Items without clearing them, or falls back to
    ''' an addressbook-query when there are no names and the server listed that report. With an
    ''' ItemList it fetches those cards in one multiget, replacing Items. The result is that of the
    ''' last request made.
    ''' </summary>
    Public Function getContactItems(ByRef DAVFolder As DAVContainer, Optional ByRef ItemList As List(Of String) = Nothing, Optional bGetData As Boolean = False, Optional BatchSize As Integer = 50) As DAVResult
        Dim iResult As DAVResult

        Dim sRequest As String = "REPORT"
        Dim davRequestHeaders As New BasicHeaderBuilder

        davRequestHeaders.AddEntry("Content-Type", "application/xml;charset=" + Chr(34) + "utf-8" + Chr(34), True)

        Dim sBody As String = ""

        If Not bGetData Then
            sRequest = "PROPFIND"
            sBody = FormatItemPROPFINDRequest()

            davRequestHeaders.AddEntry("Depth", "1", False)
            Dim davRequest As New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
            Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
            iResult = davResponse.Result

            If iResult = DAVResult.Success Then
                iResult = parseDAVItemList(davResponse, DAVFolder.Items, DAVContainerType.Contacts)
            End If
        Else
            ' Multiget must name each item, so the folder is listed first and the listing's ids
            ' supply the names.
            If ItemList Is Nothing OrElse ItemList.Count = 0 Then
                davRequestHeaders.AddEntry("Depth", "1", False)

                sRequest = "PROPFIND"
                sBody = FormatItemPROPFINDRequest()

                Dim davRequest As New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
                Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
                iResult = davResponse.Result

                If iResult = DAVResult.Success Then
                    Dim tmpList As New List(Of DAVItem)
                    Dim ReportList As New List(Of String)
                    ' Parsed as contacts, so only entries typed as vCards end up in the batches.
                    iResult = parseDAVItemList(davResponse, tmpList, DAVContainerType.Contacts)

                    sRequest = "REPORT"

                    For Each CurEntry In tmpList
                        ' The batch is sent once the list has grown past BatchSize, before the
                        ' next name is added, so each request carries BatchSize + 1 names and the
                        ' last batch is always left for the request below. With the default of 50,
                        ' a folder of 120 contacts goes out as 51 and 51, and the last 18 are sent
                        ' by the request below.
                        If ReportList.Count > BatchSize Then
                            sBody = FormatMultiGetRequest(DAVFolder, ReportList)

                            davRequest = New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
                            davResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
                            iResult = davResponse.Result

                            If iResult = DAVResult.Success Then
                                ' Append mode lets each batch add to Items, and the final request
                                ' below appends the same way.
                                iResult = parseDAVItemList(davResponse, DAVFolder.Items, DAVContainerType.Contacts, True)
                            End If
                            ' Cleared after the send and before the current name is added, so that
                            ' name starts the next batch.
                            ReportList.Clear()
                        End If
                        ReportList.Add(CurEntry.ItemId)
                    Next

                    ' The remainder goes out through the shared request further down.
                    If ReportList.Count > 0 Then
                        sBody = FormatMultiGetRequest(DAVFolder, ReportList)
                    Else
                        sBody = ""
                    End If
                End If

                ' Used only when no multiget body was built; bGetData is True here, so the query
                ' also asks for card data.
                If String.IsNullOrEmpty(sBody) AndAlso Me.ServerCapability.HasFeature(Feature_AddressBook_Report_Query) Then
                    sBody = Me.GetAddressbookReportQuery(bGetData, DAVFolder.DAVFolderType)
                End If


                ' An empty body means no names and no query support, so nothing is sent and the
                ' result stays that of the listing.
                If Not String.IsNullOrEmpty(sBody) Then
                    davRequest = New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
                    davResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
                    iResult = davResponse.Result

                    If iResult = DAVResult.Success Then
                        iResult = parseDAVItemList(davResponse, DAVFolder.Items, DAVContainerType.Contacts, True)
                    End If
                End If


            Else
                sRequest = "REPORT"
                davRequestHeaders.AddEntry("Depth", "1", False)

                If ItemList.Count > 0 Then
                    ' Batch Multi-Get
                    sBody = FormatMultiGetRequest(DAVFolder, ItemList)
                Else
                    sBody = Me.GetAddressbookReportQuery(bGetData, DAVFolder.DAVFolderType)
                End If

                Dim davRequest As New DAVHTTPRequest(Me, sRequest, DAVFolder.URI, davRequestHeaders.Serialise, sBody)
                Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
                iResult = davResponse.Result

                If iResult = DAVResult.Success Then
                    ' Without append, this reply replaces Items, so fetching named cards leaves
                    ' only those cards in the folder.
                    iResult = parseDAVItemList(davResponse, DAVFolder.Items, DAVContainerType.Contacts)
                End If
            End If
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Builds an addressbook-query REPORT body matching every card in the folder, asking for etags,
    ''' content types and, when bGetData is set, the card data. For directory folders a prop-filter
    ''' keeps only cards in which X-ADDRESSBOOKSERVER-KIND is not defined.
    ''' </summary>
    Public Function GetAddressbookReportQuery(bGetData As Boolean, Optional DAVFolderType As DAVContainerType = DAVContainerType.Contacts)
        Dim sBody As String = ""

        sBody = "<A:addressbook-query xmlns:D=" + Chr(34) + "DAV:" + Chr(34) + " xmlns:A=" + Chr(34) + "urn:ietf:params:xml:ns:carddav" + Chr(34) + ">"
        sBody &= "<D:prop>"
        sBody &= "<D:getetag/>"
        If bGetData Then sBody &= "<A:address-data/>"
        sBody &= "<D:getcontenttype/>"
        sBody &= "</D:prop>"

        If DAVFolderType = DAVContainerType.Directory Then
            ' Filter out non-Gal items
            '  The iCloud server returns inconsistent results if presented with calendars and calendar groups
            ' This filter limits the scope to just GAL listings

            sBody &= "<A:filter>"
            sBody &= "<A:prop-filter name=" & Chr(34) & "X-ADDRESSBOOKSERVER-KIND" & Chr(34) & " test=" & Chr(34) & "anyof" & Chr(34) & ">"
            sBody &= "<A:is-not-defined />"
            sBody &= "</A:prop-filter>"
            sBody &= "</A:filter>"

        End If

        sBody &= "</A:addressbook-query>"

        Return sBody
    End Function

    ''' <summary>
    ''' Downloads one item with GET from its path plus "/" plus its id and, on success, replaces its
    ''' data and refreshes etag and content type when the reply sends them; on failure the status
    ''' and error go to the item's URI. Example: path "/ab" with id "x.vcf" requests "/ab/x.vcf".
    ''' </summary>
    Public Function getDAVItem(ByRef targetItem As DAVItem) As DAVResult
        Dim iResult As DAVResult
        Dim CustomHeaders As New BasicHeaderBuilder

        If Not String.IsNullOrEmpty(targetItem.ContentType) Then CustomHeaders.AddEntry("Content-Type", targetItem.ContentType, False)

        Dim DAVURI As New DAVURI(targetItem.URI.Path & "/" & targetItem.ItemId)

        Dim davRequest As New DAVHTTPRequest(Me, "GET", DAVURI, CustomHeaders.Serialise, targetItem.Data)
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
        iResult = davResponse.Result

        If iResult = DAVResult.Success Then
            ' Adjust the ETag value
            Dim CurValue As String = davResponse.Headers.Get("ETag")
            ' A missing or empty header keeps the item's previous value.
            If Not String.IsNullOrEmpty(CurValue) Then targetItem.ChangeTag = CurValue
            CurValue = davResponse.Headers.Get("Content-Type")
            If Not String.IsNullOrEmpty(CurValue) Then targetItem.ContentType = CurValue

            ' The body is stored as received, without the line-end normalising that list parsing
            ' applies.
            targetItem.Data = davResponse.Body

        Else
            targetItem.URI.LastError = davResponse.LastError
            targetItem.URI.StatusCode = davResponse.StatusCode
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Uploads an item with PUT and stores the etag the server returns. A new item carries
    ''' If-None-Match: *, so the server refuses the PUT when something already exists at that URL;
    ''' an update leaves it out and overwrites. On failure the status and error are written to the
    ''' item's URI.
    ''' </summary>
    Public Function addDAVItem(ByRef NewItem As DAVItem, Optional bIsUpdate As Boolean = False) As DAVResult
        Dim CustomHeaders As New BasicHeaderBuilder

        If Not String.IsNullOrEmpty(NewItem.ContentType) Then CustomHeaders.AddEntry("Content-Type", NewItem.ContentType, False)
        If Not String.IsNullOrEmpty(NewItem.ChangeTag) Then CustomHeaders.AddEntry("ETag", NewItem.ChangeTag, False)

        CustomHeaders.AddEntry("Connection", "Keep-Alive", False)
        CustomHeaders.AddEntry("User-Agent", "CylaTia DAVClient/1.0", False)

        If Not bIsUpdate Then CustomHeaders.AddEntry("If-None-Match", "*", False)

        Dim DAVURI As New DAVURI
        DAVURI.Clone(NewItem.URI)
        ' Example: path "/ab" with id "x.vcf" becomes "/ab/x.vcf", while a path already ending
        ' "/x.vcf" is left as it is, so either a folder or an item URI can be passed.
        If (Not String.IsNullOrEmpty(NewItem.ItemId)) AndAlso Not DAVURI.Path.EndsWith("/" & NewItem.ItemId) Then
            If Not DAVURI.Path.EndsWith("/") Then DAVURI.Path &= "/"
            DAVURI.Path &= NewItem.ItemId
        End If

        Dim davRequest As New DAVHTTPRequest(Me, "PUT", DAVURI, CustomHeaders.Serialise, NewItem.Data)
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
        Dim iResult As DAVResult = davResponse.Result

        If iResult = DAVResult.Success Then
            ' Adjust the ETag value
            Dim CurValue As String = davResponse.Headers.Get("ETag")
            ' The server's new etag replaces the stored one so later comparisons use the uploaded
            ' version; without the header the old tag stays.
            If Not String.IsNullOrEmpty(CurValue) Then NewItem.ChangeTag = CurValue
        Else
            NewItem.URI.LastError = davResponse.LastError
            NewItem.URI.StatusCode = davResponse.StatusCode
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Deletes the item at its URI path plus its id and writes the reply's status and error to the
    ''' item's URI whether or not the delete succeeded. A non-empty id is appended without checking
    ''' the path's ending, so the item's URI must be its folder's URI for the request to reach the
    ''' item.
    ''' </summary>
    Public Function deleteDAVItem(ByRef targetItem As DAVItem) As DAVResult
        Dim DAVURI As New DAVURI
        DAVURI.Clone(targetItem.URI)

        If Not String.IsNullOrEmpty(targetItem.ItemId) Then
            If Not DAVURI.Path.EndsWith("/") Then DAVURI.Path &= "/"
            DAVURI.Path &= targetItem.ItemId
        End If

        Dim davRequest As New DAVHTTPRequest(Me, "DELETE", DAVURI, Nothing, String.Empty)
        Dim davResponse As DAVHTTPResponse = Me.IssueRequest(davRequest, RequestRedirections.AllowRedirections, 5)
        Dim iResult As DAVResult = davResponse.Result
        targetItem.URI.StatusCode = davResponse.StatusCode
        targetItem.URI.LastError = davResponse.LastError

        Return iResult
    End Function

    Public Function updateDAVItem(ByRef NewItem As DAVItem) As DAVResult
        Return addDAVItem(NewItem, True)
    End Function

    ''' <summary>
    ''' Fetches the folder's change tag into a separate copy and compares it with
    ''' DAVFolder.ChangeTag, returning Changed and storing the new tag at the first difference.
    ''' Without bKeepListening it checks once; with it, it sleeps between checks until the expiry
    ''' passes. A failed request or timeout returns Expired. If DAVFolder.ChangeTag is still empty,
    ''' the first check that yields a tag reports Changed at once.
    ''' </summary>
    Public Function PollFolderForChanges(ByRef DAVFolder As DAVContainer, ByRef bKeepListening As Boolean, _DAVFolderType As DAVContainerType, intervalInMilliSeconds As Integer, expirationInSeconds As Integer) As DAVPollState
        Dim bChangesDetected As Boolean, bIsExpired As Boolean, iIteratorCount As Integer
        ' The copy has the same path, host, port and protocol, so getObjectState queries the same
        ' resource while DAVFolder's name and tag stay as they are until a change is confirmed.
        Dim DAVFolderCopy As New DAVContainer(DAVFolder.URI.Path)

        DAVFolderCopy.URI.Host = DAVFolder.URI.Host
        DAVFolderCopy.URI.Port = DAVFolder.URI.Port
        DAVFolderCopy.URI.Protocol = DAVFolder.URI.Protocol
        Dim PollState As DAVPollState = DAVPollState.Expired

        bChangesDetected = False
        bIsExpired = False
        Dim pQueueExpiration As New Stopwatch
        pQueueExpiration.Start()
        iIteratorCount = 0
        Do While Not bIsExpired And Not bChangesDetected
            Dim davResponse As DAVResult = Me.getObjectState(DAVFolderCopy, _DAVFolderType)
            If davResponse = DAVResult.Success Then
                ' Tags are compared as plain strings, so any difference, including a switch
                ' between ctag and etag, counts as a change.
                bChangesDetected = Not (DAVFolder.ChangeTag = DAVFolderCopy.ChangeTag)
                If bChangesDetected Then
                    PollState = DAVPollState.Changed
                    DAVFolder.ChangeTag = DAVFolderCopy.ChangeTag
                Else
                    If bKeepListening Then
                        ' The expiry is checked before sleeping, so polling can run past it by up
                        ' to one interval plus a request: with a 10000 ms interval and 15 s expiry
                        ' the checks fall near 0, 10 and 20 s. CLng keeps large values from
                        ' overflowing Integer, as 3000000 seconds times 1000 would.
                        If pQueueExpiration.ElapsedMilliseconds >= CLng(expirationInSeconds) * 1000 Then
                            bIsExpired = True
                        Else
                            Threading.Thread.Sleep(intervalInMilliSeconds)
                        End If
                    Else
                        bIsExpired = True
                    End If
                End If
            Else
                ' A failed request gives the same Expired value as a timeout, so callers cannot
                ' tell them apart from the result.
                bIsExpired = True
            End If
        Loop

        Return PollState
    End Function

    ''' <summary>
    ''' Takes the calendar data and request status from the first CalDAV response element of a
    ''' schedule-response reply. A reply with no such element returns Failure and leaves
    ''' FreeBusyResponse as it was; further elements are ignored.
    ''' </summary>
    Public Function parseFreeBusyRequest(ByRef davResponse As DAVHTTPResponse, ByRef FreeBusyResponse As DAVFreeBusyResponse) As DAVResult
        Dim iResult As DAVResult = DAVResult.Failure

        If Not String.IsNullOrEmpty(davResponse.Body) Then
            Dim xmlDoc As New XmlDocument
            xmlDoc.XmlResolver = Nothing
            Try

                xmlDoc.LoadXml(davResponse.Body)

                Dim oNSManager As New XmlNamespaceManager(xmlDoc.NameTable)
                oNSManager.AddNamespace("C", "urn:ietf:params:xml:ns:caldav")
                oNSManager.AddNamespace("D", "DAV:")

                ' C:response is the CalDAV schedule-response entry, not the DAV multistatus one,
                ' hence the C prefix.
                Dim oNodeList As XmlNodeList = xmlDoc.SelectNodes("//C:response", oNSManager)

                If Not oNodeList Is Nothing Then
                    For Each oNode As XmlNode In oNodeList
                        GetXMLNodeString(oNode.SelectSingleNode("C:calendar-data", oNSManager), FreeBusyResponse.Response)
                        GetXMLNodeString(oNode.SelectSingleNode("C:request-status", oNSManager), FreeBusyResponse.StatusString)
                        iResult = DAVResult.Success
                        Exit For
                    Next
                Else
                    iResult = DAVResult.Success
                End If

            Catch ex As Exception
                iResult = DAVResult.Failure
            End Try


        Else
            iResult = DAVResult.Failure
        End If

        Return iResult
    End Function


    ''' <summary>
    ''' Asks for one user's free/busy time by POSTing a VFREEBUSY request to SchedulingURL with the
    ''' user as organizer, attendee, originator and recipient, then parses the schedule-response. If
    ''' the POST fails it sends a free-busy-query REPORT to the same URL and stores the reply body
    ''' as the response. Range times get a Z suffix without conversion, so RangeStart and RangeEnd
    ''' must already be UTC.
    ''' </summary>
    Public Function getDAVFreeBusy(ByRef FreeBusyResponse As DAVFreeBusyResponse, sUserAddress As String, RangeStart As DateTime, RangeEnd As DateTime, SchedulingURL As DAVURI) As DAVResult
        Dim iResult As DAVResult

        Dim sBody As String = ""

        sBody &= "BEGIN:VCALENDAR" & vbCrLf
        sBody &= "VERSION:2.0" & vbCrLf
        sBody &= "PRODID:-//PRIRATO Pty. Ltd.//DAV Client//EN" & vbCrLf
        sBody &= "METHOD:REQUEST" & vbCrLf
        sBody &= "BEGIN:VFREEBUSY" & vbCrLf
        ' Only DTSTAMP is converted with ToUniversalTime; the invariant culture keeps the digits
        ' and separators the same on every locale.
        sBody &= "DTSTAMP:" & Now.ToUniversalTime.ToString("yyyyMMddTHHmmss", Globalization.CultureInfo.InvariantCulture) & "Z" & vbCrLf
        sBody &= "ORGANIZER:mailto:" & sUserAddress & vbCrLf
        sBody &= "DTSTART:" & RangeStart.ToString("yyyyMMddTHHmmss", Globalization.CultureInfo.InvariantCulture) & "Z" & vbCrLf
        sBody &= "DTEND:" & RangeEnd.ToString("yyyyMMddTHHmmss", Globalization.CultureInfo.InvariantCulture) & "Z" & vbCrLf
        ' The UID is the user's address itself, so repeated requests share one UID.
        sBody &= "UID:" & sUserAddress & vbCrLf
        sBody &= "ATTENDEE:mailto:" & sUserAddress & vbCrLf
        sBody &= "END:VFREEBUSY" & vbCrLf
        sBody &= "END:VCALENDAR" & vbCrLf

        Dim RequestSerialisation = New BasicHeaderBuilder

        RequestSerialisation.AddEntry("Content-Type", "text/calendar", False)
        ' Originator and Recipient carry the same address as the body, so the request asks about
        ' the user's own schedule.
        RequestSerialisation.AddEntry("Originator", "mailto:" & sUserAddress, False)
        RequestSerialisation.AddEntry("Recipient", "mailto:" & sUserAddress, False)

        Dim DAVRequest As New DAVHTTPRequest(Me, "POST", SchedulingURL, RequestSerialisation.Serialise, sBody)
        Dim DAVResponse As DAVHTTPResponse = IssueRequest(DAVRequest, RequestRedirections.AllowRedirections, 5)
        iResult = DAVResponse.Result

        If iResult = DAVResult.Success Then
            ' A successful POST whose reply holds no response element yields Failure here and does
            ' not fall back to the REPORT.
            iResult = parseFreeBusyRequest(DAVResponse, FreeBusyResponse)
        Else

            sBody = ""
            sBody &= "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + " ?>"
            sBody &= "<C:free-busy-query xmlns:D=" + Chr(34) + "DAV:" + Chr(34) + " xmlns:C=" + Chr(34) + "urn:ietf:params:xml:ns:caldav" + Chr(34) + ">"
            ' The REPORT uses the same range strings as the POST, in the basic UTC form the
            ' time-range attributes take.
            sBody &= "<C:time-range start=" + Chr(34) + RangeStart.ToString("yyyyMMddTHHmmss", Globalization.CultureInfo.InvariantCulture) + "Z" + Chr(34) + " end=" + Chr(34) + RangeEnd.ToString("yyyyMMddTHHmmss", Globalization.CultureInfo.InvariantCulture) + "Z" + Chr(34) + "/>"
            sBody &= "</C:free-busy-query>"

            RequestSerialisation = New BasicHeaderBuilder

            RequestSerialisation.AddEntry("Content-Type", "application/xml", False)
            ' Depth 1 lets the query cover the resources under SchedulingURL.
            RequestSerialisation.AddEntry("Depth", "1", False)

            DAVRequest = New DAVHTTPRequest(Me, "REPORT", SchedulingURL, RequestSerialisation.Serialise, sBody)
            Dim DAVResponse2 As DAVHTTPResponse = IssueRequest(DAVRequest, RequestRedirections.AllowRedirections, 5)
            iResult = DAVResponse2.Result
            ' The free-busy-query reply is the VFREEBUSY calendar itself, not a schedule-response.
            If iResult = DAVResult.Success Then FreeBusyResponse.Response = DAVResponse2.Body

        End If

        Return iResult
    End Function

End Class
