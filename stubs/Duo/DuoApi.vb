' Stand-in for Duo's .NET client library (Duo.DuoApi), with only the calls the Duo page makes.
' Each call is signed as Duo's Auth API documentation describes and sent over HTTP to the host that the settings name.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Namespace Duo

    Public Class DuoApi
        Private ReadOnly _IntegrationKey As String
        Private ReadOnly _SecretKey As String
        Private ReadOnly _Host As String

        Public Sub New(integrationKey As String, secretKey As String, host As String)
            _IntegrationKey = integrationKey
            _SecretKey = secretKey
            _Host = host
        End Sub

        ''' <summary>Calls the API and returns the "response" of its JSON answer; an answer whose stat is not OK throws with the service's message.</summary>
        Public Function JSONApiCall(Of T)(method As String, path As String, parameters As Dictionary(Of String, String)) As T
            method = method.ToUpperInvariant()
            Dim query As String = String.Join("&", parameters.OrderBy(Function(p) p.Key, StringComparer.Ordinal).Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)))
            Dim now As DateTime = DateTime.UtcNow
            Dim canonical As String = String.Join(vbLf, now.ToString("r"), method, _Host.ToLowerInvariant(), path, query)

            Dim signature As String
            Using hmac As New HMACSHA1(Encoding.UTF8.GetBytes(_SecretKey))
                signature = BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(canonical))).Replace("-", "").ToLowerInvariant()
            End Using

            ' Sends plain HTTP to the host, unlike Duo's client, which connects over HTTPS.
            Dim request As HttpWebRequest = WebRequest.Create("http://" & _Host & path & If(method = "POST", "", "?" & query))
            request.Method = method
            request.Date = now
            request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_IntegrationKey & ":" & signature))
            If method = "POST" Then
                request.ContentType = "application/x-www-form-urlencoded"
                Using body As New StreamWriter(request.GetRequestStream())
                    body.Write(query)
                End Using
            End If

            Dim response As WebResponse
            Try
                response = request.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                response = ex.Response
            End Try

            Dim answer As Dictionary(Of String, Object)
            Using reader As New StreamReader(response.GetResponseStream())
                answer = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(reader.ReadToEnd())
            End Using
            response.Close()

            If CStr(answer("stat")) <> "OK" Then
                Dim message As String = CStr(answer("message"))
                If answer.ContainsKey("message_detail") Then message &= ": " & CStr(answer("message_detail"))
                ' A failed answer throws a plain Exception carrying only the message text, unlike
                ' Duo's client, which throws its own ApiException type that also carries the code
                ' and HTTP status.
                Throw New Exception(message)
            End If
            Return DirectCast(answer("response"), T)
        End Function
    End Class

End Namespace
