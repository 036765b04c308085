Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>A browser on the Duo page: signs in through the sign-in stand-in, then posts the page's form back as the browser does.</summary>
Public Class DuoPage
    Public Shared ReadOnly SiteUrl As String = Environment.GetEnvironmentVariable("SITE_URL")
    Public Shared ReadOnly DuoUrl As String = Environment.GetEnvironmentVariable("DUO_URL")
    Public Const PagePath As String = "/passwords/auth/duo.aspx?PasswordListID=1"

    Private ReadOnly _Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer})
    Public ReadOnly UserID As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Public Html As String = ""
    Public Location As String

    Public Shared Function SignIn(duoUserName As String, Optional usernameReadOnly As String = "False", Optional bruteForceAttempts As Integer = 3, Optional loginFailureCount As Integer = 0) As DuoPage
        Dim page As New DuoPage
        page.Open($"/logon.aspx?UserID={page.UserID}&FirstName=Test&Surname=User&PasswordListID=1&DuoUserName={duoUserName}&DuoUsernameReadOnly={usernameReadOnly}&BruteForceAttempts={bruteForceAttempts}&LoginFailureCount={loginFailureCount}")
        page.Open(page.Location)
        Return page
    End Function

    Public Sub Open(path As String)
        Remember(_Client.GetAsync(SiteUrl & path).Result)
    End Sub

    ''' <summary>Posts the form back for the target control (a link button or timer, or the button btnUseDevice), with the fields changed.</summary>
    Public Sub PostBack(target As String, ParamArray changes As (Name As String, Value As String)())
        Dim fields As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim name As String = Attribute(input.Value, "name")
            If name <> "" AndAlso Attribute(input.Value, "type") <> "submit" AndAlso Attribute(input.Value, "disabled") = "" Then fields(name) = Attribute(input.Value, "value")
        Next
        If target = "btnUseDevice" Then fields(target) = "Send" Else fields("__EVENTTARGET") = target
        For Each change In changes
            fields(change.Name) = change.Value
        Next
        Remember(_Client.PostAsync(SiteUrl & PagePath, New FormUrlEncodedContent(fields)).Result)
    End Sub

    Private Sub Remember(response As HttpResponseMessage)
        Location = response.Headers.Location?.OriginalString
        If response.StatusCode = HttpStatusCode.OK Then Html = response.Content.ReadAsStringAsync().Result
    End Sub

    Public ReadOnly Property Status As String
        Get
            Return WebUtility.HtmlDecode(Regex.Match(Html, "<span id=""StatusLabel""[^>]*>(.*?)</span>").Groups(1).Value)
        End Get
    End Property

    ''' <summary>The value of the input with the given id.</summary>
    Public Function Value(id As String) As String
        Return Attribute(Regex.Match(Html, "<input[^>]*id=""" & id & """[^>]*>").Value, "value")
    End Function

    Private Shared Function Attribute(element As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(element, "\s" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The audit records of this page's user, a line each.</summary>
    Public Function Audits() As String
        Return Query("SELECT group_concat(Description, char(10)) FROM Auditing WHERE Description LIKE @value", "%(" & UserID & ")%")
    End Function

    ''' <summary>Runs SQL with one parameter, @value, on the site's database and returns the first column of its first row.</summary>
    Public Shared Function Query(sql As String, value As String) As String
        Using connection As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("DATABASE"))
            connection.Open()
            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            command.Parameters.AddWithValue("@value", If(value, ""))
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>The phone's side at the Duo service stand-in: answers a push or call, or reads what /device shows.</summary>
    Public Shared Function Device(path As String) As String
        Using client As New HttpClient
            Return client.GetStringAsync(DuoUrl & path).Result
        End Using
    End Function
End Class
