''' <summary>
''' Checks that vCard structured properties split on unescaped semicolons, turn "\;" inside a
''' component back into ";", and serialise to exactly the text they loaded, and that an inline image
''' property reads a file and writes its bytes as folded Base64.
''' </summary>
Public Class CardPropertyTests

    <Fact>
    Public Sub NameOrgAndAddressRoundTripWithEscapedSemicolons()
        Dim name As New VCardNameProperty()
        ' Five components come out of this line, empty ones included and kept in place: family
        ' "Doe\;Smith", given "Jane", an empty one, prefix "Dr." and an empty last one, which is
        ' why the serialised form ends with ";".
        name.Load("Doe\;Smith;Jane;;Dr.;")
        Assert.Equal("Doe;Smith", name.FamilyName)
        Assert.Equal("Jane", name.GivenName)
        Assert.Equal("Dr.", name.HonorificPrefixes)
        Assert.Equal("Doe\;Smith;Jane;;Dr.;", name.Serialise())

        Dim org As New VCardOrgProperty()
        org.Load("Acme\; Co;Sales")
        Assert.Equal("Acme; Co", org.OrganisationalName)
        Assert.Equal("Acme\; Co;Sales", org.Serialise())

        Dim address As New VCardAddressProperty()
        address.Load(";;1 Main St\; Unit 2;Springfield;IL;62701;USA")
        Assert.Equal("1 Main St; Unit 2", address.StreetAddress)
        Assert.Equal("USA", address.Country)
        Assert.Equal(";;1 Main St\; Unit 2;Springfield;IL;62701;USA", address.Serialise())
    End Sub

    <Fact>
    Public Sub InlineImageSerialisesFoldedBase64()
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim arrData As Byte() = Enumerable.Range(0, 100).Select(Function(i) CByte(i)).ToArray()
        IO.File.WriteAllBytes(sFile, arrData)
        Try
            ' 100 bytes give 136 Base64 characters (34 groups of 4). Only one fold is expected, a
            ' CRLF plus tab after the 76th character.
            Dim sExpected As String = Convert.ToBase64String(arrData).Insert(76, vbCrLf & vbTab)
            Assert.Equal(sExpected, New VDataInlineImageProperty(sFile).Serialise())
        Finally
            IO.File.Delete(sFile)
        End Try
        ' The file is gone by this point, and the property must then serialise to "" instead of
        ' throwing.
        Assert.Equal("", New VDataInlineImageProperty(sFile).Serialise())
    End Sub

End Class
