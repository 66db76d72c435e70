''' <summary>
''' How IssueRequest treats a redirect reply. Both follow the Location header, resending the same
''' verb, body and credentials.
''' </summary>
Public Enum RequestRedirections
    AllowRedirections = 0
    ResubmitAuthenticatedRedirections = 1
End Enum

''' <summary>
''' HTTP layer under DAVClient: holds the server settings and sends DAVHTTPRequest objects with
''' HttpWebRequest, using HTTP Basic credentials.
''' </summary>
Public Class DAVConnection
    ''' <summary>
    ''' Host, Port and isSSL only build the base URL for URIs without a protocol, while UserName and
    ''' Password go into a Basic Authorization header on every attempt, including each resend after
    ''' a redirect.
    ''' </summary>
    Public Host As String
    Public Port As Integer
    Public isSSL As Boolean
    Public UserName As String
    Public Password As String
    ''' <summary>
    ''' Path tried before the /.well-known probes, e.g. /caldav.php/
    ''' </summary>
    Public EntryPointPath As String = ""
    Public bLog As Boolean = False
    Public LogString As String = ""
    Public ServerCapability As New FeatureSupport
    ''' <summary>
    ''' User-Agent sent for calendar lookups. Nothing leaves the default.
    ''' </summary>
    Public CalDAVAgent As String = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal _Host As String, ByVal _Port As Integer, ByVal _IsSSL As Boolean, ByVal _UserName As String, ByVal _Password As String, Optional ByVal _EntryPoint As String = "")
        Host = _Host
        Port = _Port
        isSSL = _IsSSL
        UserName = _UserName
        Password = _Password
        EntryPointPath = _EntryPoint
    End Sub

    Public Sub New(ByVal _Host As String, ByVal _IsSSL As Boolean, ByVal _UserName As String, ByVal _Password As String)
        ' Picks the port from the scheme, 443 with SSL and 80 without, and leaves EntryPointPath
        ' empty.
        Me.New(_Host, If(_IsSSL, 443, 80), _IsSSL, _UserName, _Password)
    End Sub

    ''' <summary>
    ''' A URI without a protocol is taken relative to this connection's server.
    ''' </summary>
    Private Function GetRequestURL(ByVal URI As DAVURI) As String
        ' A URI that carries its own protocol is used as it stands, so a rewritten redirect target
        ' ignores Host and Port.
        If Not String.IsNullOrEmpty(URI.Protocol) Then Return URI.GetURL
        Return IIf(isSSL, "https://", "http://") & Host & ":" & Port & URI.Path
    End Function

    ''' <summary>
    ''' Sends the request and follows up to maxRedirections redirects. request.URI is left on the
    ''' final location, and its StatusCode and LastError are set from the reply.
    ''' </summary>
    Public Function IssueRequest(ByVal request As DAVHTTPRequest, ByVal redirections As RequestRedirections, ByVal maxRedirections As Integer) As DAVHTTPResponse
        Dim davResponse As New DAVHTTPResponse
        Dim sURL As String = GetRequestURL(request.URI)

        ' Runs at most maxRedirections + 1 times, one first send plus one per followed redirect;
        ' with 0, a 3xx reply is returned as a failure.
        For iRedirect As Integer = 0 To maxRedirections
            Dim webResponse As Net.HttpWebResponse = Nothing
            Try
                Dim webRequest As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(sURL), Net.HttpWebRequest)
                webRequest.Method = request.Verb
                ' Automatic redirects are off so that the loop resends the verb, body and
                ' credentials itself.
                webRequest.AllowAutoRedirect = False
                webRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(UserName & ":" & Password))
                For Each sKey As String In request.Headers.AllKeys
                    Dim sValue As String = request.Headers(sKey)
                    ' HttpWebRequest rejects Content-Type, User-Agent and Connection through
                    ' Headers.Add, so these are set through properties, and only the value close
                    ' turns keep-alive off.
                    Select Case sKey.ToLowerInvariant
                        Case "content-type" : webRequest.ContentType = sValue
                        Case "user-agent" : webRequest.UserAgent = sValue
                        Case "connection" : webRequest.KeepAlive = sValue.ToLowerInvariant <> "close"
                        Case Else : webRequest.Headers.Add(sKey, sValue)
                    End Select
                Next
                ' A non-Nothing request.UserAgent overrides any User-Agent header copied above.
                If request.UserAgent IsNot Nothing Then webRequest.UserAgent = request.UserAgent

                ' An empty body sends no request stream and no ContentLength.
                If Not String.IsNullOrEmpty(request.Body) Then
                    Dim arrBody As Byte() = Text.Encoding.UTF8.GetBytes(request.Body)
                    ' ContentLength counts UTF-8 bytes, which can exceed the character count.
                    webRequest.ContentLength = arrBody.Length
                    Using oStream As IO.Stream = webRequest.GetRequestStream()
                        oStream.Write(arrBody, 0, arrBody.Length)
                    End Using
                End If

                webResponse = DirectCast(webRequest.GetResponse(), Net.HttpWebResponse)
            Catch ex As Net.WebException
                ' A 4xx or 5xx reply raises WebException but still carries the response, so its
                ' status and body are read; a network failure leaves it Nothing.
                webResponse = TryCast(ex.Response, Net.HttpWebResponse)
            Catch ex As Exception
                webResponse = Nothing
            End Try

            ' With no reply at all, StatusCode is 0 and LastError is -1, which callers can tell
            ' apart from an HTTP error code.
            If webResponse Is Nothing Then
                davResponse.Result = DAVResult.Failure
                davResponse.StatusCode = 0
                davResponse.LastError = -1
                Exit For
            End If

            Using webResponse
                davResponse.StatusCode = CInt(webResponse.StatusCode)
                davResponse.Headers = webResponse.Headers
                Using oReader As New IO.StreamReader(webResponse.GetResponseStream())
                    davResponse.Body = oReader.ReadToEnd()
                End Using
            End Using

            Dim sLocation As String = davResponse.Headers("Location")
            ' Follows only a 3xx reply with a Location while the budget remains; on the last pass
            ' a 3xx falls through to Failure with LastError equal to its status.
            If davResponse.StatusCode >= 300 AndAlso davResponse.StatusCode < 400 AndAlso Not String.IsNullOrEmpty(sLocation) AndAlso iRedirect < maxRedirections Then
                sURL = New Uri(New Uri(sURL), sLocation).AbsoluteUri
                request.URI = New DAVURI(sURL)
                Continue For
            End If

            If davResponse.StatusCode >= 200 AndAlso davResponse.StatusCode < 300 Then
                davResponse.Result = DAVResult.Success
                davResponse.LastError = 0
            Else
                davResponse.Result = DAVResult.Failure
                davResponse.LastError = davResponse.StatusCode
            End If
            Exit For
        Next

        ' Runs after every exit from the loop, so the URI records the outcome of the last attempt,
        ' failures included.
        request.URI.StatusCode = davResponse.StatusCode
        request.URI.LastError = davResponse.LastError
        Return davResponse
    End Function
End Class
