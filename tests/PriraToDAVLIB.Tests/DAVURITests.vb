''' <summary>
''' Pins how DAVURI splits a URL into protocol, host, port, path and query, and how it fills in 443
''' or 80 when no port is given. GetURL rebuilds the URL from these parts. A bare path keeps an
''' empty protocol and comes back unchanged, and that empty protocol is what
''' DAVConnection.GetRequestURL checks to treat a URI as relative.
''' </summary>
Public Class DAVURITests

    <Fact>
    Public Sub ParseReturnsTheParsedUriWithItsQuery()
        Dim uri As DAVURI = New DAVURI().Parse("https://dav.example.net:8443/cal/")
        Assert.Equal("https", uri.Protocol)
        Assert.Equal("dav.example.net", uri.Host)
        ' Port is held as a string, not a number.
        Assert.Equal("8443", uri.Port)
        Assert.Equal("/cal/", uri.Path)
        Assert.Equal("x=1", New DAVURI("http://h:8080/p?x=1").QueryString)
    End Sub

    <Fact>
    Public Sub NewDAVURITakesDefaultPortsAndBuildsTheURL()
        Dim secure As New DAVURI("https://dav.example.net/cal/")
        Assert.Equal("443", secure.Port)
        ' GetURL always writes the port, even when it is the default.
        Assert.Equal("https://dav.example.net:443/cal/", secure.GetURL())
        Assert.Equal("8443", New DAVURI("https://dav.example.net:8443/cal/").Port)
        Dim plain As New DAVURI("http://dav.example.net/card/")
        Assert.Equal("80", plain.Port)
        Assert.Equal("dav.example.net", plain.Host)
        Dim bare As New DAVURI("/caldav.php/admin/")
        Assert.Equal("", bare.Protocol)
        Assert.Equal("/caldav.php/admin/", bare.Path)
        Assert.Equal("/caldav.php/admin/", bare.GetURL())
    End Sub

End Class
