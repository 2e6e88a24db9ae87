' Stand-in for the Gmail server and for Google's sign-in, which can't be had here.
'   GmailServer.exe serve <port> <folder>       answers the Gmail API calls the program makes, on 127.0.0.1
'   GmailServer.exe signin <folder> <address>   leaves what Google's consent leaves: a stored token
' <folder>/mailbox holds one file a message (RFC 822 header lines; the id is the file name; unread
' while X-Gmail-Labels holds UNREAD), read on each request. <folder>/tokens.txt holds the access
' tokens the sign-in issued, each with its account's address; any other bearer token gets 401.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Google.Apis.Auth.OAuth2.Responses
Imports Google.Apis.Util.Store
Imports Newtonsoft.Json

Public Module GmailServer

    Sub Main(args As String())
        If args(0) = "signin" Then
            SignIn(args(1), args(2))
        Else
            Start(CInt(args(1)), args(2))
            Thread.Sleep(Timeout.Infinite)
        End If
    End Sub

    Public Function Start(port As Integer, folder As String) As HttpListener
        Directory.CreateDirectory(Path.Combine(folder, "mailbox"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim serve As New Thread(
            Sub()
                Try
                    While listener.IsListening
                        Answer(listener.GetContext(), folder)
                    End While
                Catch ex As HttpListenerException
                    ' Stopped.
                End Try
            End Sub) With {.IsBackground = True}
        serve.Start()
        Return listener
    End Function

    Public Sub SignIn(folder As String, address As String)
        Dim token As New TokenResponse() With {
            .AccessToken = Guid.NewGuid().ToString("N"),
            .RefreshToken = Guid.NewGuid().ToString("N"),
            .TokenType = "Bearer",
            .ExpiresInSeconds = 30 * 24 * 3600,
            .Scope = "https://www.googleapis.com/auth/gmail.readonly",
            .IssuedUtc = DateTime.UtcNow}
        Directory.CreateDirectory(folder)
        File.AppendAllText(Path.Combine(folder, "tokens.txt"), token.AccessToken & " " & address & vbLf)
        ' The folder the program hands to FileDataStore.
        Dim tokenPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                     "GmailNotification\token_gmail")
        Call New FileDataStore(tokenPath, True).StoreAsync("user", token).Wait()
    End Sub

    Private Sub Answer(context As HttpListenerContext, folder As String)
        Dim request = context.Request
        ' gmail/v1/users/{userId}/profile, .../messages or .../messages/{id}
        Dim parts = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim mailbox = Path.Combine(folder, "mailbox")
        Dim address = Account(folder, request.Headers("Authorization"))
        Dim status = 200
        Dim body As Object
        If address Is Nothing Then
            status = 401
            body = New With {.error = New With {.code = 401, .message = "Invalid Credentials"}}
        ElseIf parts.Length = 5 AndAlso parts(4) = "profile" Then
            body = New With {.emailAddress = address}
        ElseIf parts.Length = 5 AndAlso parts(4) = "messages" Then
            Dim max = If(request.QueryString("maxResults"), "100")
            body = New With {.messages = List(mailbox, If(request.QueryString("q"), "")).Take(CInt(max)).
                                Select(Function(f) New With {.id = Path.GetFileName(f)}).ToList()}
        ElseIf parts.Length = 6 AndAlso File.Exists(Path.Combine(mailbox, Path.GetFileName(Uri.UnescapeDataString(parts(5))))) Then
            Dim id = Path.GetFileName(Uri.UnescapeDataString(parts(5)))
            body = New With {.id = id, .payload = New With {
                .headers = ReadHeaders(Path.Combine(mailbox, id)).Select(Function(h) New With {.name = h(0), .value = h(1)}).ToList()}}
        Else
            status = 404
            body = New With {.error = New With {.code = 404, .message = "Not Found"}}
        End If
        Dim bytes = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(body))
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json; charset=UTF-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>The address of the account whose access token is presented, or Nothing.</summary>
    Private Function Account(folder As String, authorization As String) As String
        Dim tokens = Path.Combine(folder, "tokens.txt")
        If authorization Is Nothing OrElse Not File.Exists(tokens) Then Return Nothing
        For Each line In File.ReadAllLines(tokens)
            Dim fields = line.Split(" "c)
            If fields.Length = 2 AndAlso authorization = "Bearer " & fields(0) Then Return fields(1)
        Next
        Return Nothing
    End Function

    ''' <summary>The message files that match the terms is:unread and newer_than:Nd, newest first.</summary>
    Private Function List(mailbox As String, q As String) As IEnumerable(Of String)
        Dim unread = q.Split(" "c).Contains("is:unread")
        Dim newer = Regex.Match(q, "newer_than:(\d+)d")
        Return From f In Directory.GetFiles(mailbox)
               Let headers = ReadHeaders(f)
               Let sent = Sent(f, headers)
               Where (Not unread OrElse Labels(headers).Contains("UNREAD")) AndAlso
                     (Not newer.Success OrElse sent > DateTimeOffset.Now.AddDays(-CInt(newer.Groups(1).Value)))
               Order By sent Descending
               Select f
    End Function

    ''' <summary>The header lines, as name and value, folded lines joined.</summary>
    Private Function ReadHeaders(file As String) As List(Of String())
        Dim headers As New List(Of String())
        For Each line In IO.File.ReadLines(file)
            If line.Trim() = "" Then Exit For
            If Char.IsWhiteSpace(line(0)) AndAlso headers.Count > 0 Then
                headers.Last()(1) &= " " & line.Trim()
            ElseIf line.Contains(":") Then
                Dim colon = line.IndexOf(":"c)
                headers.Add({line.Substring(0, colon), line.Substring(colon + 1).Trim()})
            End If
        Next
        Return headers
    End Function

    Private Function Header(headers As List(Of String()), name As String) As String
        Return headers.Where(Function(h) String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase)).Select(Function(h) h(1)).FirstOrDefault()
    End Function

    Private Function Labels(headers As List(Of String())) As IEnumerable(Of String)
        Return If(Header(headers, "X-Gmail-Labels"), "").Split(","c).Select(Function(l) l.Trim().ToUpperInvariant())
    End Function

    ''' <summary>The Date header; a message without one counts from its file's time.</summary>
    Private Function Sent(file As String, headers As List(Of String())) As DateTimeOffset
        Dim sentAt As DateTimeOffset
        Dim dateLine = Regex.Replace(If(Header(headers, "Date"), ""), "\s*\(.*\)\s*$", "")
        If DateTimeOffset.TryParse(dateLine, CultureInfo.InvariantCulture, DateTimeStyles.None, sentAt) Then Return sentAt
        Return IO.File.GetLastWriteTime(file)
    End Function

End Module
