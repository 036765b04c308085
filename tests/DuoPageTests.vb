Imports Xunit

''' <summary>The jobs of the Duo page, driven as a browser drives them, against the site and the Duo service stand-in that run.sh starts.</summary>
Public Class DuoPageTests
    ''' <summary>
    ''' A successful Duo sign-in is expected to redirect here, and the tests compare it with the
    ''' Location header that DuoPage keeps from the last response.
    ''' </summary>
    Private Const ViewPasswords As String = "/passwords/shared/viewpasswords.aspx?PasswordListID=1"
    Private Const BruteForce As String = "/passwords/auth/bruteforce.aspx"

    <Fact>
    Public Sub OpeningThePage()
        Dim page As DuoPage = DuoPage.SignIn("jsmith")
        Assert.Contains(">Network Devices</span>", page.Html)
        Assert.Equal("jsmith", page.Value("Username"))
        Assert.Equal("Status: Awaiting Login", page.Status)

        ' A client that never signed in has no session cookie, so the page is expected to redirect
        ' to logon with a ReturnUrl.
        Dim stranger As New DuoPage
        stranger.Open(DuoPage.PagePath)
        Assert.StartsWith("/logon.aspx?ReturnUrl=", stranger.Location)

        ' With loginFailureCount already at bruteForceAttempts (3 of 3), the very first load is
        ' expected to redirect to the brute force page.
        Assert.Equal(BruteForce, DuoPage.SignIn("jsmith", bruteForceAttempts:=3, loginFailureCount:=3).Location)
    End Sub

    <Fact>
    Public Sub DuoPushAllowedAndDenied()
        Dim page As DuoPage = DuoPage.SignIn("jsmith")
        ' This button only sets the status and answers with a script call to
        ' SendPushButton2_Click, which no browser runs here, so the test posts SendPushButton2
        ' itself.
        page.PostBack("SendPushButton")
        Assert.Equal("Status: Sending Push Notification...", page.Status)
        Assert.Contains("SendPushButton2_Click();", page.Html)
        page.PostBack("SendPushButton2")
        page.PostBack("Timer2")
        Assert.Equal("Status: Waiting for Push Notification to be Accepted", page.Status)
        ' Value reads the txid that the page keeps in a hidden input, and /device/answer turns
        ' that waiting transaction to allow.
        DuoPage.Device("/device/answer?answer=allow&txid=" & page.Value("txid"))
        page.PostBack("Timer2")
        Assert.Equal(ViewPasswords, page.Location)
        ' Audits matches only rows whose Description holds this page's UserID in parentheses, so
        ' rows left by other tests don't count.
        Assert.Contains("successfully authenticated (Duo Push Authentication)", page.Audits())

        Dim denied As DuoPage = DuoPage.SignIn("jsmith")
        ' The denied case skips SendPushButton and posts SendPushButton2 straight away.
        denied.PostBack("SendPushButton2")
        DuoPage.Device("/device/answer?answer=deny&txid=" & denied.Value("txid"))
        denied.PostBack("Timer2")
        Assert.Equal("Status: Dou Authentication Failed", denied.Status)
        Assert.Contains("failed to authenticate (Duo Push Authentication)", denied.Audits())
    End Sub

    <Theory>
    <InlineData("SendPushButton2", "hfDeviceIdPush", "push", "push to Home phone")>
    <InlineData("SendSMSButton", "hfDeviceIdSms", "sms", "sms to 555-0202")>
    <InlineData("SendPhoneCall", "hfDeviceIdPhone", "phone", "call to 555-0202")>
    Public Sub ChoosingOneOfSeveralDevices(button As String, deviceField As String, type As String, sent As String)
        Dim page As DuoPage = DuoPage.SignIn("bwilson")
        page.PostBack(button)
        Assert.Equal("Status: Awaiting Device Selection", page.Status)
        ' &#34; is the encoded double quote, since the page writes these arguments HTML-encoded
        ' into its markup.
        Assert.Contains("UseThisDevice(&#34;DPBWILSON2&#34;, &#34;" & type & "&#34;)", page.Html)
        page.PostBack("btnUseDevice", (deviceField, "DPBWILSON2"))
        Assert.Contains(page.Value("txid") & " bwilson: " & sent, DuoPage.Device("/device"))
    End Sub

    <Fact>
    Public Sub SmsPasscodeLogin()
        Dim page As DuoPage = DuoPage.SignIn("jsmith")
        page.PostBack("SendSMSButton")
        Assert.Equal("Status: Waiting for SMS Code to be Accepted", page.Status)
        page.PostBack("btnLoginAfterPasscode", ("txtPassCode", DuoPage.Device("/device/sms?number=555-0101").Split(vbLf).Last()))
        Assert.Equal(ViewPasswords, page.Location)
        Assert.Contains("successfully authenticated (Manual AD and Duo SMS Authentication)", page.Audits())
    End Sub

    <Fact>
    Public Sub PhoneCallAnswered()
        Dim page As DuoPage = DuoPage.SignIn("jsmith")
        page.PostBack("SendPhoneCall")
        Assert.Equal("Status: Waiting for Phone Call to be Accepted", page.Status)
        DuoPage.Device("/device/answer?answer=allow&txid=" & page.Value("txid"))
        ' A phone call is polled by Timer3, not by Timer2 as a push is.
        page.PostBack("Timer3")
        Assert.Equal(ViewPasswords, page.Location)
        Assert.Contains("successfully authenticated (Duo Phone Call Authentication)", page.Audits())
    End Sub

    <Fact>
    Public Sub PasscodeLogin()
        Dim page As DuoPage = DuoPage.SignIn("jsmith")
        page.PostBack("btnLoginAfterPasscode")
        Assert.Contains("alert(""The login button is only used for Device or SMS Passcodes. Please specify your Passcode before proceeding."");", page.Html)
        page.PostBack("btnLoginAfterPasscode", ("txtPassCode", "246810"))
        Assert.Equal(ViewPasswords, page.Location)
        Assert.Contains("successfully authenticated (Duo Passcode Authentication)", page.Audits())
    End Sub

    <Fact>
    Public Sub StatusErrorIsResetByTimer1()
        Dim page As DuoPage = DuoPage.SignIn("")
        Dim otherUser As DuoPage = DuoPage.SignIn("")
        page.PostBack("SendPushButton")
        Assert.Equal("Status: Username cannot be blank.", page.Status)
        ' Five ticks of page are interleaved with five of otherUser, so a tick count shared
        ' between sessions would reach six after three rounds and reset page too early; only
        ' page's own sixth tick is expected to reset it.
        For tick As Integer = 1 To 5
            page.PostBack("Timer1")
            otherUser.PostBack("Timer1")
        Next
        Assert.Equal("Status: Username cannot be blank.", page.Status)
        page.PostBack("Timer1")
        Assert.Equal("Status: Awaiting Login", page.Status)
    End Sub

    <Fact>
    Public Sub WrongPasscodesAreCountedUntilBruteForce()
        Dim page As DuoPage = DuoPage.SignIn("jsmith", bruteForceAttempts:=2)
        page.PostBack("btnLoginAfterPasscode", ("txtPassCode", "000000"))
        Assert.Equal("Status: Dou Authentication Failed", page.Status)
        Assert.Contains("failed to authenticate (Duo Passcode Authentication)", page.Audits())
        ' The second failure reaches bruteForceAttempts = 2, and reopening the page afterwards
        ' still redirects, so the count is expected to outlive the postback.
        page.PostBack("btnLoginAfterPasscode", ("txtPassCode", "000000"))
        Assert.Equal(BruteForce, page.Location)
        page.Open(DuoPage.PagePath)
        Assert.Equal(BruteForce, page.Location)
    End Sub

    <Fact>
    Public Sub UnknownDuoUser()
        Dim page As DuoPage = DuoPage.SignIn("nobody", bruteForceAttempts:=1)
        page.PostBack("SendPushButton2")
        Assert.Equal("Status: Duo Username Not Known", page.Status)

        ' A phone call to an unknown user counts as a failure.
        Dim calling As DuoPage = DuoPage.SignIn("nobody", bruteForceAttempts:=1)
        calling.PostBack("SendPhoneCall")
        ' With bruteForceAttempts at 1, that single counted failure is enough to redirect.
        Assert.Equal(BruteForce, calling.Location)
    End Sub

    <Fact>
    Public Sub NoCapableDevice()
        Dim page As DuoPage = DuoPage.SignIn("tokenonly")
        page.PostBack("SendPushButton2")
        Assert.Equal("Status: No Device Found for User.", page.Status)
    End Sub

    <Fact>
    Public Sub ReadOnlyDuoUserNameIsUsedInsteadOfTheTypedOne()
        Dim page As DuoPage = DuoPage.SignIn("jsmith", usernameReadOnly:="True")
        Assert.Contains("name=""Username"" disabled=""disabled""", page.Html)
        ' PostBack drops disabled inputs, so Username=nobody is added only through this change,
        ' and the page is still expected to push to jsmith from the sign-in.
        page.PostBack("SendPushButton2", ("Username", "nobody"))
        Assert.Equal("Status: Waiting for Push Notification to be Accepted", page.Status)
    End Sub

    <Fact>
    Public Sub WrongSecretKeyShowsTheServicesMessage()
        ' Query turns Nothing into an empty @value, which this SELECT does not use.
        Dim key As String = DuoPage.Query("SELECT DuoSecretKey FROM SystemSettings", Nothing)
        DuoPage.Query("UPDATE SystemSettings SET DuoSecretKey = @value", "wrong")
        Try
            Dim page As DuoPage = DuoPage.SignIn("jsmith")
            page.PostBack("SendPushButton2")
            Assert.Equal("Status: Invalid signature in request credentials", page.Status)
        Finally
            ' Finally restores the real key even when the assertion fails, so that later tests
            ' still sign their calls correctly.
            DuoPage.Query("UPDATE SystemSettings SET DuoSecretKey = @value", key)
        End Try
    End Sub
End Class
