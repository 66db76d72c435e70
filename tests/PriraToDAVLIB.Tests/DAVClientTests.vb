''' <summary>
''' Runs DAVClient against a live server whose address and account come from TestServer. The class
''' sits in the "DAV server" collection with parallel runs disabled, so tests that create and delete
''' items never overlap. Most tests get a client from NewClient, which calls FetchFolders, and then
''' resolve a folder by name or path. They create items, read them back in the plain, with-data and
''' selected-id modes, and delete what they made, in most cases inside Finally.
''' </summary>
<Collection("DAV server")>
Public Class DAVClientTests

    Private Shared Sub AssertStandardFolders(ByVal client As DAVClient)
        ' Calendar and Tasks both resolve to the same /admin/calendar/ collection, and that
        ' collection must report support for both events and tasks.
        Assert.EndsWith("/admin/addresses/", client.GetFolder("Contacts", False).URI.Path)
        Dim calendar As DAVFolder = client.GetFolder("Calendar", False)
        Assert.EndsWith("/admin/calendar/", calendar.URI.Path)
        Assert.True(calendar.bSupportsEvents)
        Assert.True(calendar.bSupportsTasks)
        Assert.EndsWith("/admin/calendar/", client.GetFolder("Tasks", False).URI.Path)
    End Sub

    <Fact>
    Public Sub DiscoveryFromEntryPointFindsCollections()
        ' NewClient() passes the "/caldav.php/" entry point, so discovery begins at that path.
        AssertStandardFolders(NewClient())
    End Sub

    <Fact>
    Public Sub DiscoveryThroughWellKnownRedirectFindsCollections()
        ' An empty entry point makes discovery start at the /.well-known probes, and it must reach
        ' the same collections by following the redirect.
        AssertStandardFolders(NewClient(""))
    End Sub

    <Fact>
    Public Sub GetFolderOfPlainPathFindsCollection()
        ' A path passed instead of a folder name still resolves to a collection, with its type set
        ' to Contacts.
        Dim folder As DAVFolder = NewClient().GetFolder("/caldav.php/admin/addresses/")
        Assert.Equal("/caldav.php/admin/addresses/", folder.URI.Path)
        Assert.True(folder.bIsCollection)
        Assert.Equal(DAVContainerType.Contacts, folder.DAVFolderType)
    End Sub

    <Fact>
    Public Sub DiscoveryWithWrongPasswordFailsAndLogs()
        ' This client is built without NewClient, so FetchFolders is never called and the
        ' GetFolder call alone produces the 401 that the log must record.
        Dim client As New DAVClient(Host, Port, False, UserName, "wrong-password", EntryPoint)
        client.bLog = True
        Assert.Null(client.GetFolder("Contacts"))
        Assert.Contains("Unable to locate DAV Service", client.LogString)
        Assert.Contains("Status=401", client.LogString)
    End Sub

    <Fact>
    Public Sub ContactIsCreatedListedUpdatedReadAndDeleted()
        Dim client As DAVClient = NewClient()
        Dim contacts As DAVFolder = client.GetFolder("Contacts")
        Dim created As DAVItem = contacts.CreateItem(New VCard("Grace", "Hopper", "Navy", "grace@example.net"))
        Assert.NotNull(created)

        Assert.Equal(DAVResult.Success, contacts.ListItems())
        Dim listed As DAVItem = contacts.Items.Find(Function(i) i.ItemId = created.ItemId)
        Assert.False(String.IsNullOrEmpty(listed.ChangeTag))

        Assert.True(contacts.UpdateItem(created.ItemId, New VCard("Grace B.", "Hopper")))
        ' Rebuilds the item from the folder path, without its trailing slash, plus the ItemId, so
        ' that getDAVItem fetches the data fresh rather than reusing listed data.
        Dim fetched As New DAVItem(New DAVURI(contacts.URI.Path.TrimEnd("/"c)), created.ItemId)
        Assert.Equal(DAVResult.Success, client.getDAVItem(fetched))
        Dim card As New VDataSection("")
        card.Load(fetched.Data)
        Assert.Equal("Hopper;Grace B.;;;", card.GetStringValue("N"))
        ' The update must change the item's tag on the server, so the tag fetched now differs from
        ' the one listed before the update.
        Assert.NotEqual(listed.ChangeTag, fetched.ChangeTag)

        Assert.True(contacts.DeleteItem(created.ItemId))
        contacts.ListItems()
        Assert.DoesNotContain(contacts.Items, Function(i) i.ItemId = created.ItemId)
    End Sub

    <Fact>
    Public Sub EventIsCreatedFoundInEveryModeUpdatedAndDeleted()
        Dim client As DAVClient = NewClient()
        Dim calendar As DAVFolder = client.GetFolder("Calendar")
        Dim created As DAVItem = calendar.CreateItem(NewEvent("modes-1@davlib.test", "20300105T090000Z", "20300105T100000Z", "Planning"))
        Assert.NotNull(created)
        Try
            Assert.Equal(DAVResult.Success, client.getCalendarItems(calendar))
            Dim tagged As DAVItem = calendar.Items.Find(Function(i) i.ItemId = created.ItemId)
            Assert.False(String.IsNullOrEmpty(tagged.ChangeTag))
            ' A plain listing fills ChangeTag but leaves Data as "". Passing True as the third
            ' argument below asks for the bodies as well.
            Assert.Equal("", tagged.Data)

            Assert.Equal(DAVResult.Success, client.getCalendarItems(calendar, Nothing, True))
            Assert.Contains("SUMMARY:Planning", calendar.Items.Find(Function(i) i.ItemId = created.ItemId).Data)

            Dim oneItem As New List(Of String) From {created.ItemId}
            ' A list of ItemIds limits the fetch to those items, and calendar.Items then holds
            ' only the one requested.
            Assert.Equal(DAVResult.Success, client.getCalendarItems(calendar, oneItem, True))
            Assert.Contains("UID:modes-1@davlib.test", Assert.Single(calendar.Items).Data)

            Assert.True(calendar.UpdateItem(created.ItemId, NewEvent("modes-1@davlib.test", "20300105T090000Z", "20300105T100000Z", "Review")))
            client.getCalendarItems(calendar, oneItem, True)
            Assert.Contains("SUMMARY:Review", Assert.Single(calendar.Items).Data)
        Finally
            ' The assert inside Finally makes a failed delete fail the test, even when an earlier
            ' assert has already failed.
            Assert.True(calendar.DeleteItem(created.ItemId))
        End Try
        client.getCalendarItems(calendar)
        Assert.DoesNotContain(calendar.Items, Function(i) i.ItemId = created.ItemId)
    End Sub

    <Fact>
    Public Sub ContactItemsComeBackInEachMode()
        Dim client As DAVClient = NewClient()
        Dim contacts As DAVFolder = client.GetFolder("Contacts")
        Dim created As New List(Of String)
        For Each sName As String In {"One", "Two", "Three"}
            created.Add(contacts.CreateItem(New VCard(sName, "Batch")).ItemId)
        Next
        ' The caller picks this ItemId, with a space and "&" in it, so that such names are checked
        ' through add, list and fetch.
        Dim named As New DAVItem(contacts.URI, "Batch & Four.vcf", New VCard("Four", "Batch").Serialise(False, True), "text/vcard")
        Assert.Equal(DAVResult.Success, client.addDAVItem(named))
        created.Add(named.ItemId)
        Try
            Assert.Equal(DAVResult.Success, client.getContactItems(contacts))
            Assert.All(created, Sub(id) Assert.Equal("", contacts.Items.Find(Function(i) i.ItemId = id).Data))
            Dim nListed As Integer = contacts.Items.Count

            ' Items is cleared before each mode so that every assert sees only what that one call
            ' returned.
            contacts.Items.Clear()
            ' The fourth argument is varied, first 1 and then one less than the plain listing's
            ' count. In both runs every card must come back with its data, and the count must
            ' match the plain listing.
            Assert.Equal(DAVResult.Success, client.getContactItems(contacts, Nothing, True, 1))
            Assert.All(created, Sub(id) Assert.StartsWith("BEGIN:VCARD", contacts.Items.Find(Function(i) i.ItemId = id).Data))
            Assert.All(contacts.Items, Sub(i) Assert.StartsWith("BEGIN:VCARD", i.Data))

            contacts.Items.Clear()
            Assert.Equal(DAVResult.Success, client.getContactItems(contacts, Nothing, True, nListed - 1))
            Assert.Equal(nListed, contacts.Items.Count)

            Dim oneItem As New List(Of String) From {created(1)}
            Assert.Equal(DAVResult.Success, client.getContactItems(contacts, oneItem, True))
            Assert.Contains("N:Batch;Two;;;", Assert.Single(contacts.Items).Data)
        Finally
            created.ForEach(Sub(id) contacts.DeleteItem(id))
        End Try
    End Sub

    <Fact>
    Public Sub DirectoryFromPrincipalGatewayListsItsCards()
        Dim client As DAVClient = NewClient("/caldav.php/admin/")
        ' With the principal path as entry point, the name "$GAL" resolves to a Directory-type
        ' folder at /caldav.php/admin/gal/.
        Dim directory As DAVFolder = client.GetFolder("$GAL", False)
        Assert.Equal(DAVContainerType.Directory, directory.DAVFolderType)
        Assert.Equal("/caldav.php/admin/gal/", directory.URI.Path)
        Dim created As New List(Of String)
        For Each sName As String In {"Ada", "Alan"}
            created.Add(directory.CreateItem(New VCard(sName, "Directory")).ItemId)
        Next
        Try
            Assert.Equal(DAVResult.Success, client.getContactItems(directory, Nothing, True))
            Assert.Contains("N:Directory;Ada;;;", directory.Items.Find(Function(i) i.ItemId = created(0)).Data)
            Assert.Contains("N:Directory;Alan;;;", directory.Items.Find(Function(i) i.ItemId = created(1)).Data)
        Finally
            created.ForEach(Sub(id) directory.DeleteItem(id))
        End Try
    End Sub

    <Fact>
    Public Sub PollSeesAnAddedItemAndExpiresWithoutChange()
        Dim client As DAVClient = NewClient()
        Dim calendar As DAVFolder = client.GetFolder("Calendar")
        Assert.Equal(DAVResult.Success, client.getObjectState(calendar, DAVContainerType.Calendar))
        Assert.False(String.IsNullOrEmpty(calendar.ChangeTag))
        ' Nothing has changed since getObjectState stored the tag, so the poll must end as
        ' Expired.
        Assert.Equal(DAVPollState.Expired, client.PollFolderForChanges(calendar, False, DAVContainerType.Calendar, 10, 1))

        Dim created As DAVItem = calendar.CreateItem(NewEvent("poll-1@davlib.test", "20300106T090000Z", "20300106T100000Z", "Poll"))
        Try
            Dim sBefore As String = calendar.ChangeTag
            ' After an event is created, the poll must report Changed and store the new tag on
            ' calendar.ChangeTag.
            Assert.Equal(DAVPollState.Changed, client.PollFolderForChanges(calendar, True, DAVContainerType.Calendar, 10, 5))
            Assert.NotEqual(sBefore, calendar.ChangeTag)
            ' A second poll, right after the first and with 0 as the last argument, finds nothing
            ' newer than the tag just stored, and so reports Expired.
            Assert.Equal(DAVPollState.Expired, client.PollFolderForChanges(calendar, True, DAVContainerType.Calendar, 10, 0))
        Finally
            calendar.DeleteItem(created.ItemId)
        End Try
    End Sub

    <Fact>
    Public Sub FreeBusyReportsTheCreatedEvent()
        Dim client As DAVClient = NewClient()
        Dim calendar As DAVFolder = client.GetFolder("Calendar")
        Dim created As DAVItem = calendar.CreateItem(NewEvent("busy-1@davlib.test", "20300107T140000Z", "20300107T153000Z", "Busy"))
        Try
            Dim reply As New DAVFreeBusyResponse
            ' Queries UserAddress for 7 to 8 January 2030 through the folder's schedule outbox.
            Assert.Equal(DAVResult.Success, client.getDAVFreeBusy(reply, UserAddress, New Date(2030, 1, 7), New Date(2030, 1, 8), calendar.ScheduleOutboxURL))
            ' A request status in the 2.x class is the iTIP success class.
            Assert.StartsWith("2.0", reply.StatusString)
            Dim vReply As New VCalendar()
            vReply.Load(reply.Response)
            ' The busy period must equal the event's own UTC start and end, 14:00 to 15:30.
            Assert.Equal("20300107T140000Z/20300107T153000Z", vReply.GetStringValue("VFREEBUSY.FREEBUSY"))
        Finally
            calendar.DeleteItem(created.ItemId)
        End Try
    End Sub

End Class
