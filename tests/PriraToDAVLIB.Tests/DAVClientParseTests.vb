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
        Assert.True(folder.bSupportsEvents)
        Assert.True(folder.bSupportsTasks)
    End Sub

End Class
