Public Class VCardTests

    <Fact>
    Public Sub VCardRoundTripsThroughLoad()
        Dim sText As String = New VCard("Ada", "Lovelace", "Analytical Engines", "ada@example.net").Serialise()
        Dim vLoaded As New VDataSection("")
        vLoaded.Load(sText)
        Assert.Equal("VCARD", vLoaded.Name)
        Assert.Equal("Lovelace;Ada;;;", vLoaded.GetStringValue("N"))
        Assert.Equal("Analytical Engines;", vLoaded.GetStringValue("ORG"))
        Assert.Equal("ada@example.net", vLoaded.GetStringValue("EMAIL"))
        Assert.Equal("TYPE=PREF,INTERNET", vLoaded.GetValue("EMAIL").Attributes)
    End Sub

End Class
