''' <summary>
''' Where the DAViCal server that scripts/davical.sh starts answers, and what the DAV tests share.
''' </summary>
Public Module TestServer
    Public ReadOnly Host As String = "127.0.0.1"
    Public ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("DAV_PORT"), "8008"))
    Public ReadOnly UserName As String = "admin"
    Public ReadOnly Password As String = If(Environment.GetEnvironmentVariable("DAV_PASSWORD"), "davlib-admin")
    Public Const EntryPoint As String = "/caldav.php/"
    ''' <summary>admin's e-mail address in DAViCal, the free/busy attendee.</summary>
    Public ReadOnly UserAddress As String = "calendars@example.net"

    Public Function NewClient(Optional ByVal sEntryPoint As String = EntryPoint) As DAVClient
        Dim client As New DAVClient(Host, Port, False, UserName, Password, sEntryPoint)
        client.FetchFolders()
        Return client
    End Function

    Public Function NewEvent(ByVal sUID As String, ByVal sStart As String, ByVal sEnd As String, ByVal sSummary As String) As VCalendar
        Dim vc As New VCalendar("-//PriraTo//DAVLIB Tests//EN", "2.0")
        vc.Master.SetValue("UID", sUID)
        vc.Master.SetValue("DTSTART", sStart)
        vc.Master.SetValue("DTEND", sEnd)
        vc.Master.SetValue("SUMMARY", sSummary)
        Return vc
    End Function
End Module

''' <summary>Tests that share the server run one at a time.</summary>
<CollectionDefinition("DAV server", DisableParallelization:=True)>
Public Class DAVServerCollection
End Class
