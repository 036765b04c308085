' Stand-in for Duo's Auth API service, on 127.0.0.1 only. It checks each call's signature against the keys it was started with
' and answers preauth, auth and auth_status from a small users file and what it has sent. /device is the phones' side:
' /device lists the pushes, calls and SMS sent, /device/answer?txid=..&answer=allow|deny answers a waiting push or call,
' /device/sms?number=.. reads the passcodes sent to that number.
' Usage: DuoService <port> <users file> <integration key> <secret key>
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Web

Module Program
    Private Class Transaction
        Public Username As String
        Public Result As String
        Public Status As String
        Public StatusMessage As String
        Public Description As String
    End Class

    Private Class SentPasscode
        Public Username As String
        Public Number As String
        Public Passcode As String
        Public Used As Boolean
    End Class

    Private IntegrationKey As String
    Private SecretKey As String
    Private Users As JsonArray
    Private ReadOnly Transactions As New Dictionary(Of String, Transaction)
    Private ReadOnly SentPasscodes As New List(Of SentPasscode)

    Sub Main(args As String())
        Users = JsonNode.Parse(File.ReadAllText(args(1)))("users").AsArray()
        IntegrationKey = args(2)
        SecretKey = args(3)

        Dim listener As New HttpListener
        ' Listens on plain HTTP, unlike Duo's Auth API, which is served over HTTPS only.
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Duo service stand-in on http://127.0.0.1:" & args(0) & "/")

        ' One request at a time, so the state needs no locks.
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Handle(context)
            Catch ex As Exception
                Console.WriteLine(ex)
                Fail(context, 500, 50000, "Internal server error", Nothing)
            End Try
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim parameters As NameValueCollection
        If request.HttpMethod = "POST" Then
            parameters = HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
        Else
            parameters = HttpUtility.ParseQueryString(request.Url.Query)
        End If
        Dim path As String = request.Url.AbsolutePath

        If path.StartsWith("/device") Then
            HandleDevice(context, path, parameters)
            Return
        End If

        Dim credentials As String() = {"", ""}
        Dim authorization As String = If(request.Headers("Authorization"), "")
        If authorization.StartsWith("Basic ") Then credentials = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6))).Split(":"c)
        If credentials.Length <> 2 OrElse credentials(0) = "" Then
            Fail(context, 401, 40101, "Missing request credentials", Nothing)
            Return
        End If
        If credentials(0) <> IntegrationKey Then
            Fail(context, 401, 40102, "Invalid integration key in request credentials", Nothing)
            Return
        End If
        Dim canonical As String = String.Join(vbLf, request.Headers("Date"), request.HttpMethod.ToUpperInvariant(), request.Headers("Host").ToLowerInvariant(), path,
                                              String.Join("&", parameters.AllKeys.OrderBy(Function(key) key, StringComparer.Ordinal).Select(Function(key) Uri.EscapeDataString(key) & "=" & Uri.EscapeDataString(parameters(key)))))
        If credentials(1) <> Convert.ToHexStringLower(HMACSHA1.HashData(Encoding.UTF8.GetBytes(SecretKey), Encoding.UTF8.GetBytes(canonical))) Then
            Fail(context, 401, 40103, "Invalid signature in request credentials", Nothing)
            Return
        End If

        Dim user As JsonNode = Users.FirstOrDefault(Function(u) u("username").GetValue(Of String)() = parameters("username"))
        Select Case path
            Case "/auth/v2/preauth"
                If user Is Nothing Then
                    ' An unknown user gets enroll without the enroll_portal_url that Duo also
                    ' returns with this result.
                    Ok(context, New JsonObject From {{"result", "enroll"}, {"status_msg", "Enroll an authentication device to proceed"}})
                Else
                    Ok(context, New JsonObject From {{"result", "auth"}, {"status_msg", "Account is active"}, {"devices", user("devices").DeepClone()}})
                End If

            Case "/auth/v2/auth"
                If user Is Nothing Then
                    Fail(context, 400, 40002, "Invalid request parameters", "username")
                    Return
                End If
                Dim transaction As Transaction = Authenticate(user, parameters)
                If transaction Is Nothing Then
                    Fail(context, 400, 40002, "Invalid request parameters", "no capable device")
                    Return
                End If
                Dim txid As String = Guid.NewGuid().ToString()
                Transactions(txid) = transaction
                ' Answers at once with a txid and never reads an async parameter, unlike Duo,
                ' which does this only when async=1 is sent and otherwise holds the request until
                ' the factor finishes and returns its result.
                Ok(context, New JsonObject From {{"txid", txid}})

            Case "/auth/v2/auth_status"
                Dim transaction As Transaction = Nothing
                If Not Transactions.TryGetValue(If(parameters("txid"), ""), transaction) Then
                    Fail(context, 400, 40002, "Invalid request parameters", "txid")
                    Return
                End If
                Ok(context, New JsonObject From {{"result", transaction.Result}, {"status", transaction.Status}, {"status_msg", transaction.StatusMessage}})

            Case Else
                Fail(context, 404, 40401, "Resource not found", Nothing)
        End Select
    End Sub

    ''' <summary>Starts the factor that the call asks for; Nothing when no device of the user (or the named one) can do it.</summary>
    Private Function Authenticate(user As JsonNode, parameters As NameValueCollection) As Transaction
        Dim username As String = parameters("username")
        Dim factor As String = parameters("factor")

        If factor = "passcode" Then
            Dim passcode As String = parameters("passcode")
            Dim sent As SentPasscode = SentPasscodes.Find(Function(s) s.Username = username AndAlso s.Passcode = passcode AndAlso Not s.Used)
            If sent IsNot Nothing Then sent.Used = True
            If sent IsNot Nothing OrElse user("passcodes").AsArray().Any(Function(p) p.GetValue(Of String)() = passcode) Then
                Return New Transaction With {.Username = username, .Result = "allow", .Status = "allow", .StatusMessage = "Success. Logging you in..."}
            End If
            Return New Transaction With {.Username = username, .Result = "deny", .Status = "deny", .StatusMessage = "Incorrect passcode. Please try again."}
        End If

        Dim wanted As String = If(parameters("device"), "auto")
        Dim device As JsonNode = user("devices").AsArray().FirstOrDefault(Function(d) (wanted = "auto" OrElse d("device").GetValue(Of String)() = wanted) AndAlso
                                                                             d("capabilities").AsArray().Any(Function(c) c.GetValue(Of String)() = factor))
        If device Is Nothing Then Return Nothing
        Dim number As String = device("number").GetValue(Of String)()

        Select Case factor
            Case "sms"
                Dim passcode As String = RandomNumberGenerator.GetInt32(100000, 1000000).ToString()
                SentPasscodes.Add(New SentPasscode With {.Username = username, .Number = number, .Passcode = passcode})
                Console.WriteLine("SMS to " & number & ": " & passcode)
                Return New Transaction With {.Username = username, .Result = "deny", .Status = "sent", .StatusMessage = "New SMS passcodes sent.", .Description = "sms to " & number}
            Case "push"
                Return New Transaction With {.Username = username, .Result = "waiting", .Status = "pushed", .StatusMessage = "Pushed a login request to your device...", .Description = "push to " & device("name").GetValue(Of String)()}
            Case Else
                Return New Transaction With {.Username = username, .Result = "waiting", .Status = "calling", .StatusMessage = "Calling your phone...", .Description = "call to " & number}
        End Select
    End Function

    Private Sub HandleDevice(context As HttpListenerContext, path As String, parameters As NameValueCollection)
        Select Case path
            Case "/device/answer"
                Dim transaction As Transaction = Nothing
                Dim answer As String = parameters("answer")
                If Not Transactions.TryGetValue(If(parameters("txid"), ""), transaction) OrElse transaction.Result <> "waiting" OrElse (answer <> "allow" AndAlso answer <> "deny") Then
                    Reply(context, 404, "No waiting push or call with that txid, or an answer other than allow or deny.")
                    Return
                End If
                transaction.Result = answer
                transaction.Status = answer
                transaction.StatusMessage = If(answer = "allow", "Success. Logging you in...", "Login request denied.")
                Reply(context, 200, answer)

            Case "/device/sms"
                Reply(context, 200, String.Join(vbLf, SentPasscodes.Where(Function(s) s.Number = parameters("number")).Select(Function(s) s.Passcode)))

            Case Else
                Reply(context, 200, String.Join(vbLf, Transactions.Where(Function(t) t.Value.Description IsNot Nothing).Select(Function(t) t.Key & " " & t.Value.Username & ": " & t.Value.Description & " (" & t.Value.Result & ")")))
        End Select
    End Sub

    Private Sub Ok(context As HttpListenerContext, response As JsonObject)
        Send(context, 200, "application/json", New JsonObject From {{"stat", "OK"}, {"response", response}}.ToJsonString())
    End Sub

    Private Sub Fail(context As HttpListenerContext, status As Integer, code As Integer, message As String, detail As String)
        Dim answer As New JsonObject From {{"stat", "FAIL"}, {"code", code}, {"message", message}}
        If detail IsNot Nothing Then answer("message_detail") = detail
        Send(context, status, "application/json", answer.ToJsonString())
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, text As String)
        Send(context, status, "text/plain", text)
    End Sub

    Private Sub Send(context As HttpListenerContext, status As Integer, contentType As String, body As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
