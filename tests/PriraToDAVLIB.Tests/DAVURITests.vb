Public Class DAVURITests

    <Fact>
    Public Sub ParseReturnsTheParsedUriWithItsQuery()
        Dim uri As DAVURI = New DAVURI().Parse("https://dav.example.net:8443/cal/")
        Assert.Equal("https", uri.Protocol)
        Assert.Equal("dav.example.net", uri.Host)
        Assert.Equal("8443", uri.Port)
        Assert.Equal("/cal/", uri.Path)
        Assert.Equal("x=1", New DAVURI("http://h:8080/p?x=1").QueryString)
    End Sub

End Class
