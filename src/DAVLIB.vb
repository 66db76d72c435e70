Imports System.Net
Imports System.Net.Security
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Web

Public Class SslProtocolsExtensions
        ''' <summary>
        ''' Numeric flag values matching the framework's SslProtocols.Tls12 and Tls11 members, so
        ''' they can be combined with Or like any other SslProtocols value.
        ''' </summary>
        Public Const Tls12 As SslProtocols = CType(&HC00, SslProtocols)
        Public Const Tls11 As SslProtocols = CType(&H300, SslProtocols)
End Class
''' <summary>
''' Create a HTTP request as a structured object and serialise it as a standard HTTP request 
''' string e.g. headers + body
''' </summary>
Friend Class BasicHeaderBuilder
    Private oWH As WebHeaderCollection
    Public Sub New()
        oWH = New WebHeaderCollection
    End Sub
    Public Sub AddEntry(ByVal sEntryName As String, ByVal HeaderValue As String, Optional ByVal bClear As Boolean = False)
        ' Any exception from Clear or Add is discarded. If Add fails after a requested Clear, the
        ' collection stays empty.
        Try
            If bClear Then
                oWH.Clear()
            End If
            oWH.Add(sEntryName, HeaderValue)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the live collection, so later AddEntry calls also change what the caller holds.
    ''' </summary>
    Public Function Serialise() As WebHeaderCollection
        Return oWH
    End Function

End Class

''' <summary>
''' Represents a DAV URI
''' </summary>
Public Class DAVURI
    ''' <summary>
    ''' When making requests this will be populated with a DAV specific status code
    ''' </summary>
    Public StatusCode As Integer
    ''' <summary>
    ''' Contains the LastError encountered by DAVLIB Client
    ''' </summary>
    Public LastError As Integer
    ''' <summary>
    ''' Contains the URI QueryString (value after ?)
    ''' </summary>
    Public QueryString As String
    ''' <summary>
    ''' Contains the URI Path
    ''' </summary>
    Public Path As String
    ''' <summary>
    ''' Contains the protocol i.e. http or https
    ''' </summary>
    Public Protocol As String
    ''' <summary>
    ''' Contains the host segment of the URI
    ''' </summary>
    Public Host As String
    ''' <summary>
    ''' Contains the port number from the URI
    ''' </summary>
    Public Port As String

    ''' <summary>
    ''' Only Path is checked, so a host with an empty path counts as not set.
    ''' </summary>
    Public Function IsSet() As Boolean
        Return Not String.IsNullOrEmpty(Path)
    End Function

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Copies only Path, Host, Port and Protocol. QueryString, StatusCode and LastError are left
    ''' unchanged.
    ''' </summary>
    Public Sub Clone(ByRef Source As DAVURI)
        Path = Source.Path
        Host = Source.Host
        Port = Source.Port
        Protocol = Source.Protocol
    End Sub

    ''' <summary>
    ''' Parse a supplied URI string produce a DAVURI structure
    ''' </summary>
    ''' <param name="uriString">The string containing the URI to be parsed</param>
    ''' <returns>DAVURI</returns>
    ''' <remarks>If no host or protocol is present in the supplied string Host and Protocol parameters 
    ''' will not be populated</remarks>
    Public Function Parse(ByVal uriString As String) As DAVURI
        Dim s As DAVURI = New DAVURI

        If String.IsNullOrEmpty(uriString) Then
            Return s
        End If
        ' Groups: 2 is the scheme, 4 the authority (host and optional port), 5 the path, 7 the
        ' query and 9 the fragment. Every part is optional, so any string matches.
        Dim m As Match = Regex.Match(uriString, "^(([^:/?#]+):)?(//([^/?#]*))?([^?#]*)(\?([^#]*))?(#(.*))?", RegexOptions.IgnoreCase)
        If (m.Success) Then
            ' An unmatched group yields an empty string rather than Nothing, so the ToLower call
            ' below cannot fail on a missing scheme.
            Protocol = m.Groups(2).Value
            Dim HostPart As String = m.Groups(4).Value
            Dim Parts() As String = HostPart.Split(":")

            ' The default port follows the scheme: 443 for https and 80 for anything else,
            ' including no scheme. An explicit port in the authority replaces it.
            If Protocol.ToLower = "https" Then
                Port = "443"
            Else
                Port = "80"
            End If

            If Parts.Length = 2 Then
                Host = Parts(0)
                Port = Parts(1)
            Else
                Host = m.Groups(4).Value
            End If


            Path = m.Groups(5).Value
            QueryString = m.Groups(7).Value

        End If

        Return Me
    End Function

    Public Function GetURL() As String
        If Not String.IsNullOrEmpty(Protocol) Then
            Return Protocol & "://" & Host & ":" & Port & Path
        Else
            ' Without a scheme only the path is returned, and Host and Port are dropped.
            Return Path
        End If
    End Function

    Public Sub New(ByVal uriString As String)
        ' Fills this instance's fields from uriString.
        Parse(uriString)
    End Sub
End Class

Public Class DAVFreeBusyResponse
    Private _Response As String
    Private _StatusString As String

    Public Property Response() As String
        Get
            Return _Response
        End Get
        Set(ByVal value As String)
            _Response = value
        End Set
    End Property
    Public Property StatusString() As String
        Get
            Return _StatusString
        End Get
        Set(ByVal value As String)
            _StatusString = value
        End Set
    End Property
End Class
''' <summary>
''' Represents a HTTP Request
''' </summary>
Public Class DAVHTTPRequest
    Public URI As DAVURI
    Public Headers As WebHeaderCollection = New WebHeaderCollection
    Public Body As String
    Public Verb As String
    Public UserAgent As String = Nothing 'Set to Nothing to force HttpWebRequest class to use Windows defaults
    ''' <summary>
    ''' Create a new HTTP request
    ''' </summary>
    ''' <param name="_Verb">The HTTP method to be used</param>
    ''' <param name="_URI"></param>
    ''' <param name="_Headers"></param>
    ''' <param name="_Body"></param>
    ''' <remarks></remarks>
    Sub New(ByRef _DAVConnection As DAVConnection, ByVal _Verb As String, ByVal _URI As DAVURI, ByRef _Headers As WebHeaderCollection, ByVal _Body As String)
        URI = _URI
        Verb = _Verb
        If (_Headers IsNot Nothing) Then
            ' The passed collection is used by reference, and the default empty collection is
            ' discarded.
            Headers = _Headers 'Replaces all headers with those passed in
        End If

        Body = _Body
    End Sub
End Class

Public Class DAVHTTPResponse
    Public Result As DAVResult
    Public Body As String
    Public StatusCode As Integer
    Public LastError As Integer
    Public Headers As WebHeaderCollection = New WebHeaderCollection
End Class
''' <summary>
''' Represents an item of data stored as part of a DAV object
''' </summary>
Public Class DAVItem
    ''' <summary>
    ''' Supplied data / hold contextual data for the item
    ''' </summary>
    ''' <remarks></remarks>
    Public Data As String
    ''' <summary>
    ''' Contains a unique changetag (ETag) is one is included in the DAV server response
    ''' </summary>
    Public ChangeTag As String
    ''' <summary>
    ''' URI for the item
    ''' </summary>
    Public URI As New DAVURI
    ''' <summary>
    ''' Contains the ID related to the data for the item
    ''' </summary>
    ''' <remarks></remarks>
    Public ItemId As String
    Public ContentType As String
    ''' <summary>
    ''' Create a new DAVItem object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub
    Public Sub New(ByRef ParentURI As DAVURI, ByVal sItemID As String)
        ' Stores the caller's DAVURI instance itself, so this item and its parent share one URI
        ' object. The four-argument constructor copies the fields instead.
        URI = ParentURI
        ItemId = sItemID
    End Sub
    Public Sub New(ByRef ParentURI As DAVURI, ByVal sItemID As String, ByVal sData As String, ByVal sContentType As String)
        Me.URI.Clone(ParentURI)
        Me.ItemId = sItemID
        Me.Data = sData
        Me.ContentType = sContentType
    End Sub
End Class
''' <summary>
''' Represents a typical DAV collection
''' </summary>
Public Class DAVContainer
    ''' <summary>
    ''' Indicates whether the container contains the parent relationship of the current folder 
    ''' </summary>
    Public bIsHomeSet As Boolean
    Public URI As DAVURI
    Public DisplayName As String
    Public ChangeTag As String

    'Selected account related Urls from DAV
    Public CurrentUserPrincipal As DAVURI 'Type: Href Current User's Principal  
    Public PrincipalURL As DAVURI
    Public AddressBookHomeSet As DAVURI 'Href
    Public CalendarHomeSet As DAVURI 'Type: Href
    Public GatewayDirectory As DAVURI ' Type: Href
    Public ScheduleDefaultCalendarURL As DAVURI
    Public ScheduleOutboxURL As DAVURI
    Public DAVFolderType As DAVContainerType
    Public bIsCollection As Boolean
    Public bSupportsTasks As Boolean
    Public bSupportsEvents As Boolean

    ''' <summary>
    ''' Contains the returned items
    ''' </summary>
    ''' <remarks></remarks>
    Public Items As New List(Of DAVItem)

    ''' <summary>
    ''' Create a new DAVFolder object
    ''' </summary>
    Public Sub New()
        bIsHomeSet = False
    End Sub
    ''' <summary>
    ''' Create a new DAVFolder object
    ''' </summary>
    ''' <param name="_FolderURL">The URL of the folder which is required</param>
    Public Sub New(ByVal _FolderURL As String)
        bIsHomeSet = False
        bSupportsEvents = False
        bSupportsTasks = False
        Try
            'Source URI
            URI = New DAVURI(_FolderURL)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Contacts and Directory use the address book home set, and every other type uses the calendar
    ''' home set. The result is Nothing if that home set was never assigned.
    ''' </summary>
    Public Function GetHomeSetURIByType(ByVal DAVFolderType As DAVContainerType) As DAVURI
        Select Case DAVFolderType
            Case DAVContainerType.Contacts
                Return AddressBookHomeSet
            Case DAVContainerType.Directory
                Return AddressBookHomeSet
            Case DAVContainerType.Calendar
                Return CalendarHomeSet
            Case DAVContainerType.Tasks
                Return CalendarHomeSet
            Case Else
                Return CalendarHomeSet
        End Select
    End Function

End Class

Public Class FeatureSupport
    Private Features As List(Of KeyValuePair(Of String, String))
    Public Sub New()
        Features = New List(Of KeyValuePair(Of String, String))
    End Sub

    ''' <summary>
    ''' Returns 1 on success, including when the key already exists. The first value stored for a
    ''' key is kept. Returns 0 if the check throws, for example on a Nothing FeatureId.
    ''' </summary>
    Public Function AddFeature(ByVal FeatureId As String, ByVal Value As String) As Integer
        Dim iResult As Integer
        iResult = 1 'All OK
        Try
            If Not HasFeature(FeatureId) Then
                Features.Add(New KeyValuePair(Of String, String)(FeatureId, Value))
            End If
        Catch ex As Exception
            iResult = 0
        End Try
        Return iResult
    End Function

    Public Function HasFeature(ByVal FeatureId As String) As Boolean
        Dim bFound As Boolean
        bFound = False
        For Each s As KeyValuePair(Of String, String) In Features
            ' Keys are compared without regard to case, so "Tasks" and "TASKS" are the same
            ' feature.
            If s.Key.ToUpper = FeatureId.ToUpper Then
                bFound = True
                Exit For
            End If
        Next
        Return bFound
    End Function
End Class

Public Class DAVFolder
    Inherits DAVContainer

    Private Connection As DAVClient


    Sub New(ByRef dc As DAVClient)
        Connection = dc
    End Sub

    ''' <summary>
    ''' Returns Nothing when the server add does not succeed, otherwise the item that was sent.
    ''' </summary>
    Public Function CreateItem(ByRef vci As VCard) As DAVItem

        Dim r As DAVItem = Nothing
        Dim DAVItem As New DAVItem(URI, vci.GetItemId, vci.Serialise(False, True), "text/vcard")
        If (Connection.addDAVItem(DAVItem, False)) Then
            r = DAVItem
        End If

        Return r
    End Function
    Public Function CreateItem(ByRef vci As VCalendar) As DAVItem

        Dim r As DAVItem = Nothing
        Dim DAVItem As New DAVItem(URI, vci.GetItemId, vci.Serialise(False, True), "text/calendar")
        If (Connection.addDAVItem(DAVItem, False)) Then
            r = DAVItem
        End If

        Return r
    End Function

    Public Function ListItems() As DAVResult
        Return Connection.getItems(Me)
    End Function


    Public Function UpdateItem(ByVal ItemId As String, ByRef vci As VCalendar) As Boolean
        ' True only for DAVResult.Success. Any other result maps to False.
        Return Connection.updateDAVItem(New DAVItem(URI, ItemId, vci.Serialise(False, True), "text/calendar")) = DAVResult.Success
    End Function
    Public Function UpdateItem(ByVal ItemId As String, ByRef vci As VCard) As Boolean

        Return Connection.updateDAVItem(New DAVItem(URI, ItemId, vci.Serialise(False, True), "text/vcard")) = DAVResult.Success
    End Function
    Public Function DeleteItem(ByVal ItemId As String) As Boolean
        ' The item shares this folder's URI object through the two-argument constructor.
        Return Connection.deleteDAVItem(New DAVItem(URI, ItemId)) = DAVResult.Success
    End Function


End Class
