' Creates a contact on a CalDAV/CardDAV server and lists the address book.
' Usage: dotnet run --project example -- HOST PORT USER PASSWORD [ENTRYPOINT]
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: HOST PORT USER PASSWORD [ENTRYPOINT]")
            Return 2
        End If
        Dim client As New DAVClient(args(0), CInt(args(1)), False, args(2), args(3), If(args.Length > 4, args(4), ""))
        client.FetchFolders()
        Dim contacts As DAVFolder = client.GetFolder("Contacts")
        If contacts Is Nothing Then
            Console.WriteLine("No address book found.")
            Return 1
        End If
        Dim created As DAVItem = contacts.CreateItem(New VCard("Ada", "Lovelace", "Engines Ltd", "ada@example.net"))
        Console.WriteLine("Created: " & If(created Is Nothing, "(failed)", created.ItemId))
        contacts.ListItems()
        For Each item As DAVItem In contacts.Items
            Console.WriteLine(item.ItemId & " " & item.ChangeTag)
        Next
        Return If(created Is Nothing, 1, 0)
    End Function
End Module
