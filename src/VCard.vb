' Builds a VCARD section. The detailed constructor appends VERSION, UID, N, ORG and, if given,
' EMAIL to the base value list, and Serialise writes them in that order.
Imports System

Public Class VCard
    Inherits VDataSection

    Public Sub New()
        MyBase.New("VCARD")
    End Sub

    Public Sub New(ByVal FirstName As String, ByVal Surname As String, Optional ByVal Company As String = "", Optional ByVal EMailAddress As String = "", Optional ByVal sUID As String = "")

        MyBase.New("VCARD")
        AddValue("VERSION", "3.0")
        If Not String.IsNullOrEmpty(sUID) Then
            'Preserve UID on edit
            AddValue("UID", sUID)
        Else
            ' A new GUID is made only when no UID is passed, so passing the stored UID keeps the
            ' card's identity.
            AddValue("UID", System.Guid.NewGuid().ToString())
        End If

        AddValue("N", New VCardNameProperty(Surname, FirstName, "", "", "").Serialise())
        AddValue("ORG", New VCardOrgProperty(Company, "").Serialise())
        If Not String.IsNullOrEmpty(EMailAddress) Then
            AddValue("EMAIL", EMailAddress, "TYPE=PREF,INTERNET")
        End If

    End Sub

    Public Function GetItemId() As String
        ' Gives a new name on every call, unrelated to the UID.
        Return System.Guid.NewGuid().ToString() & ".vcf"
    End Function

End Class
