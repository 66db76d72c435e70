''' <summary>
''' Feeds hand-built multistatus XML straight to DAVClient's parsers, with no server involved. One
''' test checks that principal hrefs and the CalDAV component set land on a DAVContainer. The other
''' checks that a response carrying only a status yields no item.
''' </summary>
Public Class DAVClientParseTests

    <Fact>
    Public Sub ParseObjectPropertiesReadsPrincipalUrlAndComponentSet()
        Dim oDoc As New Xml.XmlDocument
        oDoc.LoadXml("<D:multistatus xmlns:D=""DAV:"" xmlns:C=""urn:ietf:params:xml:ns:caldav""><D:response><D:href>/dav/cal/</D:href><D:propstat><D:prop>" &
                     "<D:current-user-principal><D:href>/dav/alice/</D:href></D:current-user-principal>" &
                     "<D:principal-URL><D:href>/dav/principals/users/alice/</D:href></D:principal-URL>" &
                     "<C:supported-calendar-component-set><C:comp name=""VEVENT""/><C:comp name=""VTODO""/></C:supported-calendar-component-set>" &
                     "</D:prop></D:propstat></D:response></D:multistatus>")
        Dim folder As New DAVContainer()
        Assert.Equal(DAVResult.Success, New DAVClient().parseObjectProperties(oDoc, folder))
        Assert.Equal("/dav/alice/", folder.CurrentUserPrincipal.Path)
        Assert.Equal("/dav/principals/users/alice/", folder.PrincipalURL.Path)
        ' VEVENT in the component set is expected to set bSupportsEvents, and VTODO to set
        ' bSupportsTasks.
        Assert.True(folder.bSupportsEvents)
        Assert.True(folder.bSupportsTasks)
    End Sub

    <Fact>
    Public Sub ParseDAVItemListSkipsStatusOnlyEntries()
        ' The first response has a D:status of 404 and no propstat, so it must not become an item.
        Dim reply As New DAVHTTPResponse With {.Body = "<D:multistatus xmlns:D=""DAV:"" xmlns:C=""urn:ietf:params:xml:ns:caldav"">" &
            "<D:response><D:href>/cal/gone.ics</D:href><D:status>HTTP/1.1 404 Not Found</D:status></D:response>" &
            "<D:response><D:href>/cal/e%201.ics</D:href><D:propstat><D:prop><D:getetag>""t1""</D:getetag>" &
            "<C:calendar-data>BEGIN:VCALENDAR</C:calendar-data></D:prop></D:propstat></D:response></D:multistatus>"}
        Dim items As New List(Of DAVItem)
        Assert.Equal(DAVResult.Success, New DAVClient().parseDAVItemList(reply, items))
        ' ItemId is the last path segment with percent-escapes decoded, so "/cal/e%201.ics" gives
        ' "e 1.ics".
        Assert.Equal("e 1.ics", Assert.Single(items).ItemId)
    End Sub

End Class
