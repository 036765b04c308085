Imports System.Drawing
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports Duo
Imports Passwordstate
Imports Passwordstate.Common

''' <summary>
''' Code-behind for the page that gates access to one password list behind a Duo second factor. It
''' offers push, SMS, phone call and typed passcode. Push and phone requests are sent asynchronously
''' and then polled by timers. SMS and passcode end with the user submitting a code. On success the
''' session is marked as authenticated for the list in Session("PasswordListID"), and the browser is
''' redirected to the list view.
''' </summary>
Public Class passwords_auth_duo
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents Timer1 As Global.System.Web.UI.Timer
    Protected WithEvents Timer2 As Global.System.Web.UI.Timer
    Protected WithEvents Timer3 As Global.System.Web.UI.Timer
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Logo As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents TitleImage As Global.System.Web.UI.WebControls.Image
    Protected WithEvents TitleLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadCodeBlock3 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents DescriptionLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Username As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnLoginAfterPasscode As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents SendPushButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents SendSMSButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents SendPhoneCall As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents devicesList As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents StatusLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ScreenOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DuoIntegrationKey As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DuoSecretKey As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DuoAPIHostName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txid As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents SendPushButton2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnUseDevice As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hfDeviceIdSms As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hfDeviceIdPhone As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hfDeviceIdPush As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Tick counter for Timer1, kept in ViewState so it survives the AJAX postbacks of each timer
    ''' tick. Before anything is stored, CInt(Nothing) reads as 0. Timer1_Tick counts it up to 6 and
    ''' then resets the status line.
    ''' </summary>
    Public Property Counter As Integer
        Get
            Return CInt(ViewState("Counter"))
        End Get
        Set(value As Integer)
            ViewState("Counter") = value
        End Set
    End Property

    ''' <summary>
    ''' The setup runs only on the first GET. Postbacks from buttons and timers rely on the session
    ''' values and view state written here.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & ReturnCSSStyling()

            ' The Duo integration key, secret key and API host name are copied into the session
            ' here. Every Duo call on this page reads them from the session, so they must be
            ' loaded before any button or timer handler runs.
            DescriptionLabel.Text = "Please specify your Duo Account details below, and click on the appropriate authentication button."

            QueryPasswordListOptions()
            QueryDuoSettings()

            ' The Duo user name is prefilled from the session. The read-only flag is compared as
            ' the string "True". When it is set, the user only needs to type a passcode, so focus
            ' goes there instead.
            Username.Text = Session("DuoUserName")
            If Session("DuoUsernameReadOnly") = "True" Then
                Username.Enabled = False
                txtPassCode.Focus()
            Else
                Username.Focus()
            End If

            ' Both session values are late-bound Objects. Redirect with endResponse True stops
            ' this request, so the page is not rendered once the failure count has reached the
            ' configured number of attempts.
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Postback target for the device table built by the Send methods. It acts only when exactly
    ''' one of the three hidden device ids is non-empty. For example, Sms "D1" with Phone and Push
    ''' empty calls CallSmsCode("D1"). Two or more filled fields, or none, match no branch and
    ''' nothing happens.
    ''' </summary>
    Protected Sub btnUseDevice_Click(sender As Object, e As EventArgs) Handles btnUseDevice.Click
        If hfDeviceIdSms.Value <> "" AndAlso hfDeviceIdPhone.Value = "" AndAlso hfDeviceIdPush.Value = "" Then CallSmsCode(hfDeviceIdSms.Value)
        If hfDeviceIdPhone.Value <> "" AndAlso hfDeviceIdSms.Value = "" AndAlso hfDeviceIdPush.Value = "" Then CallPhoneCode(hfDeviceIdPhone.Value)
        If hfDeviceIdPhone.Value = "" AndAlso hfDeviceIdSms.Value = "" AndAlso hfDeviceIdPush.Value <> "" Then CallPushCode(hfDeviceIdPush.Value)
    End Sub

    ''' <summary>
    ''' Loads the list's display name and icon for the page header. The single list id is wrapped in
    ''' an array because QueryPasswordListAccess takes an array of ids.
    ''' </summary>
    Public Sub QueryPasswordListOptions()
        Dim _PasswordList As DataTable

        Dim _PasswordListID As String() = {CStr(Session("PasswordListID"))}

        _PasswordList = PasswordList.QueryPasswordListAccess(_PasswordListID)

        ' With no matching row, the title and image keep whatever the markup gives them.
        If _PasswordList.Rows.Count = 0 Then
            'Do nothing at this stage
        Else
            ' Each row overwrites the title and image, so if several rows came back the last one
            ' would be shown. The name is HTML-encoded because it is rendered into a label. An
            ' empty ImageFileName falls back to the generic key bullet image.
            For Each row As DataRow In _PasswordList.Rows
                TitleLabel.Text = HttpUtility.HtmlEncode(row.Item("PasswordList").ToString)
                If row.Item("ImageFileName").ToString <> "" Then
                    TitleImage.ImageUrl = "~/images/lookupimages/" & row.Item("ImageFileName").ToString
                Else
                    TitleImage.ImageUrl = "~/images/bullet_key.png"
                End If
            Next
        End If

        _PasswordList.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the Duo credentials from system settings into the session. With several rows the last
    ''' row wins. With none, the session keeps whatever it held before, possibly Nothing.
    ''' </summary>
    Public Sub QueryDuoSettings()
        Dim _DuoSettings As DataTable
        _DuoSettings = SystemSetting.QueryDuoSettings()

        For Each row As DataRow In _DuoSettings.Rows
            Session("DuoIntegrationKey") = row.Item("DuoIntegrationKey")
            Session("DuoSecretKey") = row.Item("DuoSecretKey")
            Session("DuoAPIHostName") = row.Item("DuoAPIHostName")
        Next

        _DuoSettings.Dispose()
    End Sub

    ''' <summary>
    ''' Locks the UI while a Duo request is in flight. The three send buttons and the user name are
    ''' always disabled. The passcode box and login button are disabled only for "push" and "phone",
    ''' because the SMS and passcode flows still need the user to type a code. Any other AuthType,
    ''' such as "sms" or "passcode", leaves them usable.
    ''' </summary>
    Public Sub DisableControls(AuthType As String)
        SendPushButton.Enabled = False
        ' Clearing the client-side click script, along with Enabled, means the disabled link
        ' neither posts back nor runs its confirm or progress script.
        SendPushButton.OnClientClick = Nothing
        SendPushButton.CssClass = "stLink2_Disabled"

        SendSMSButton.Enabled = False
        SendSMSButton.OnClientClick = Nothing
        SendSMSButton.CssClass = "stLink2_Disabled"

        SendPhoneCall.Enabled = False
        SendPhoneCall.OnClientClick = Nothing
        SendPhoneCall.CssClass = "stLink2_Disabled"

        Username.Enabled = False

        If AuthType = "push" Or AuthType = "phone" Then
            txtPassCode.Enabled = False

            btnLoginAfterPasscode.Enabled = False
            btnLoginAfterPasscode.OnClientClick = Nothing
            btnLoginAfterPasscode.CssClass = "stLink2_Disabled"
        End If
    End Sub

    ''' <summary>
    ''' Reverses DisableControls for every control. This is called from Timer1_Tick after a status
    ''' message has been shown, and when a poll ends in deny.
    ''' </summary>
    Public Sub EnableControls()
        SendPushButton.Enabled = True
        ' Writes an empty onclick attribute on the rendered link.
        SendPushButton.Attributes("OnClick") = ""
        SendPushButton.CssClass = "stLink2"

        SendSMSButton.Enabled = True
        SendSMSButton.Attributes("OnClick") = ""
        SendSMSButton.CssClass = "stLink2"

        SendPhoneCall.Enabled = True
        SendPhoneCall.Attributes("OnClick") = ""
        SendPhoneCall.CssClass = "stLink2"

        btnLoginAfterPasscode.Enabled = True
        btnLoginAfterPasscode.Attributes("OnClick") = ""
        btnLoginAfterPasscode.CssClass = "stLink2"

        ' The user name is re-enabled only when the flag is exactly "False". An unset flag or any
        ' other value keeps it locked.
        If Session("DuoUsernameReadOnly") = "False" Then Username.Enabled = True
        txtPassCode.Enabled = True
    End Sub

    ''' <summary>
    ''' First half of the push flow. This postback only validates the user name and shows a sending
    ''' status. The Duo request itself is made in the SendPushButton2 click handler, which the
    ''' registered startup script is named after.
    ''' </summary>
    Protected Sub SendPushButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendPushButton.Click
        StatusLabel.Text = "Status: Awaiting Login"
        StatusLabel.ForeColor = Color.FromArgb(&H77, &H77, &H77)
        Timer1.Enabled = False
        ' Resetting Counter here gives Timer1 a fresh count of six ticks for whatever message is
        ' shown next.
        Counter = 0

        ' For a blank user name, the red message stays for six Timer1 ticks before Timer1_Tick
        ' restores the idle status and re-enables the controls.
        If Username.Text = "" Then
            StatusLabel.Text = "Status: Username cannot be blank."
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
        Else
            StatusLabel.Text = "Status: Sending Push Notification..."
            StatusLabel.ForeColor = Color.Blue
            Timer1.Enabled = True

            ' The script runs in the browser after this partial response loads.
            Dim javaScript As String = "SendPushButton2_Click();"
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "MyJavaScript", javaScript, True)
        End If
    End Sub

    ''' <summary>
    ''' Second half of the push flow. The controls are locked first so the user cannot start another
    ''' factor while the push request is pending.
    ''' </summary>
    Protected Sub SendPushButton2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendPushButton2.Click
        DisableControls("push")
        SendDuoPush()
    End Sub

    ''' <summary>
    ''' Runs Duo preauth for the user and, if the result allows it, sends an asynchronous push. A
    ''' user with more than one device instead gets a device table, and the push is sent later by
    ''' CallPushCode. A single push stores its txid and starts Timer2, which polls
    ''' AuthenticateDuoPush. Any exception is turned into a red status message.
    ''' </summary>
    Public Sub SendDuoPush()
        Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
        Dim _DuoSecretKey As String = Session("DuoSecretKey")
        Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

        Dim _IPAddress As String = ""

        Try
            Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

            Dim preAuthParams As New Dictionary(Of String, String)()
            ' The same user-name choice is repeated in every Duo call on this page. With a
            ' read-only name the session value is used and the textbox is ignored.
            If Session("DuoUsernameReadOnly") = "True" Then
                preAuthParams("username") = Session("DuoUserName")
            Else
                preAuthParams("username") = Username.Text
            End If
            _IPAddress = GetIPAddress()
            preAuthParams("ipaddr") = _IPAddress
            ' The response is held as a late-bound Object, so ContainsKey and indexing resolve at
            ' run time against the deserialised dictionary. If "result" is absent, nothing on the
            ' page changes and the controls stay as DisableControls left them.
            Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
            If preAuthRet.ContainsKey("result") Then
                ' Under the Duo Auth API, "auth" means a second factor is required and "allow"
                ' means the user may pass without one. Both continue to the auth call here. Any
                ' other result, such as deny or enroll, takes the Else branch and marks the list
                ' as not authenticated.
                If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                    ' The preauth dictionary is reused as the auth request, so user name and IP
                    ' address carry over. async=1 makes the auth call return a txid at once
                    ' instead of blocking until the user answers. Device "auto" lets Duo pick the
                    ' device.
                    preAuthParams("factor") = "push"
                    preAuthParams("async") = "1"
                    preAuthParams("device") = "auto"

                    Dim _Devices As New ArrayList

                    ' The device array is pulled out of the response. If the key is missing, the
                    ' list stays empty, Count is 0, and the single-device path with device "auto"
                    ' is taken.
                    For Each preAuthRetKVP As KeyValuePair(Of String, Object) In preAuthRet
                        If preAuthRetKVP.Key = "devices" Then
                            _Devices = preAuthRetKVP.Value
                        End If
                    Next

                    ' if more than 1 device, send 'em all and let the user authenticate the one that they want
                    If _Devices.Count > 1 Then
                        ' The table is assigned to InnerHtml, so the runat attribute in the string
                        ' is just plain HTML text in the browser.
                        Dim sb As New StringBuilder
                        sb.AppendFormat("<table id='tableDevices' runat='server'>")

                        Dim _Device As String = ""

                        For index As Integer = 0 To _Devices.Count - 1
                            ' Entries without a "number" key get no row. The label shows the phone
                            ' number when it is non-empty and the device name otherwise. For
                            ' example, {device: "D2", number: "", name: "Tablet"} shows "Tablet".
                            If _Devices(index).ContainsKey("number") Then
                                If _Devices(index)("number") <> "" Then
                                    _Device = _Devices(index)("number")
                                Else
                                    _Device = _Devices(index)("name")
                                End If

                                ' Each link calls UseThisDevice with the device id and the factor
                                ' "push". &#34; is an encoded double quote, so the script's string
                                ' literals survive inside the single-quoted onclick attribute. A
                                ' non-empty hfDeviceIdPush, with the others empty, is what
                                ' btnUseDevice_Click sends on to CallPushCode.
                                sb.AppendFormat("<tr><td>{0}</td><td style='height: 23px;'>{1}</td><td><a class='stLink2' style='cursor: pointer;' onclick='UseThisDevice(&#34;" + _Devices(index)("device") + "&#34;, &#34;push&#34;)'>Use Device</a></td></tr>", "<strong>Device</strong>", _Device)
                            End If
                        Next

                        sb.AppendFormat("</table>")

                        devicesList.InnerHtml = sb.ToString()

                        StatusLabel.ForeColor = Color.Red
                        StatusLabel.Text = "Status: Awaiting Device Selection"

                        DisableControls("push")

                        ' The options panel is enlarged to fit the table. Timer1 is stopped so the
                        ' awaiting-selection status is not reset while the user chooses.
                        ScreenOptions.Attributes.Add("Style", "margin-left: 20px; display: block; width: 550px; height: 460px;")
                        Timer1.Enabled = False
                    Else
                        ' Only reached with zero or one device.
                        Dim auth_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                        If auth_ret.ContainsKey("txid") Then
                            ' The txid is kept in a server textbox so it survives to the later
                            ' Timer2 postbacks that poll its status.
                            txid.Text = auth_ret("txid").ToString

                            DisableControls("push")

                            StatusLabel.Text = "Status: Waiting for Push Notification to be Accepted"
                            StatusLabel.ForeColor = Color.Red
                            Timer2.Enabled = True
                        End If
                    End If
                Else
                    ' The authenticated flag is stored per list by appending the list id to the
                    ' key. For example, list 42 uses "PasswordListAuthenticated_42".
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red
                    Timer1.Enabled = True
                End If
            End If
        Catch ex As Exception
            ' Any failure in the Duo exchange marks the list as not authenticated before the
            ' message is shown.
            Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False

            ' The Duo error text for a user without a usable device is replaced with a friendlier
            ' message. Any other exception text is shown as is.
            If ex.Message.Contains("no capable device") Then
                StatusLabel.Text = "Status: No Device Found for User."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: " & ex.Message
                StatusLabel.ForeColor = Color.Red
            End If

            ' Timer1 shows the error for six ticks and then re-enables the controls.
            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Finds a device id by device name, ignoring case. Within each device dictionary it remembers
    ''' the "device" value and takes it when a later "name" entry matches, so it relies on "device"
    ''' being enumerated before "name". The first match wins and "" means no match. For example,
    ''' with [{device: "D1", name: "Work"}, {device: "D2", name: "home"}] and "HOME", it returns
    ''' "D2".
    ''' </summary>
    Public Function GetDeviceID(Devices As ArrayList, DeviceName As String) As String
        Dim _DeviceID As String = ""
        Dim tmpDevice As String = ""

        For Each device As Object In Devices
            For Each kvp As KeyValuePair(Of String, Object) In device

                If kvp.Key = "device" Then tmpDevice = kvp.Value.ToString

                If kvp.Key = "name" AndAlso _DeviceID = "" Then
                    If kvp.Value.ToString.ToLower = DeviceName.ToLower Then
                        _DeviceID = tmpDevice
                    End If
                End If
            Next
            ' Resetting per device stops one entry's id from being paired with the next entry's
            ' name.
            tmpDevice = ""
        Next

        Return _DeviceID
    End Function

    ''' <summary>
    ''' Poll step for a pending push, called on each Timer2 tick. It asks Duo for the status of the
    ''' stored txid. "waiting" keeps polling, "deny" ends the attempt, and "allow" authenticates the
    ''' session and leaves the page. Any other status, or a response without "result", changes
    ''' nothing, so the next tick polls again.
    ''' </summary>
    Public Sub AuthenticateDuoPush()
        Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
        Dim _DuoSecretKey As String = Session("DuoSecretKey")
        Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

        Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)
        Dim authStatusParams As New Dictionary(Of String, String)()
        authStatusParams("txid") = txid.Text

        ' Without a txid no status request is made. The message is shown and Timer1 later resets
        ' the screen.
        If txid.Text = "" Then
            StatusLabel.Text = "Status: Push Notification Not Sent Yet"
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
        Else
            Dim auth_status_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", authStatusParams)

            If auth_status_ret.ContainsKey("result") Then
                Dim _Status As String = auth_status_ret("result").ToString().ToLower()

                Select Case _Status
                    ' Timer2 is left running so the next tick asks again. Timer1 is stopped so the
                    ' status text is not reset while the user is still deciding.
                    Case "waiting"
                        StatusLabel.Text = "Status: Waiting for Push Notification to be Accepted"
                        StatusLabel.ForeColor = Color.Red
                        Timer1.Enabled = False

                    ' A rejected push stops polling, unlocks the controls and writes a failure
                    ' audit entry. This path does not change LoginFailureCount.
                    Case "deny"
                        Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False

                        StatusLabel.Text = "Status: Dou Authentication Failed"
                        StatusLabel.ForeColor = Color.Red
                        Timer1.Enabled = True

                        Timer2.Enabled = False
                        EnableControls()

                        Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (Duo Push Authentication) to the Password List called '" & TitleLabel.Text & "'.", CInt(Session("PasswordListID")), 0)

                    ' On approval the failure counter is cleared and polling stops. The success
                    ' audit entry is written before the redirect, because the redirect ends the
                    ' request.
                    Case "allow"
                        Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True

                        Session("LoginFailureCount") = 0

                        Timer2.Enabled = False

                        Audit.AddAuditing("Password List Authentication", Session("FirstName") & " " & Session("Surname") & " (" & Session("UserID") & ") successfully authenticated (Duo Push Authentication) to the Password List called '" & TitleLabel.Text & "'.", CInt(Session("PasswordListID")), 0)

                        ' The Duo credentials are dropped from the session once they are no longer
                        ' needed. Another Duo attempt on this page then needs a fresh GET, so that
                        ' Page_Load can reload them.
                        Session.Remove("DuoIntegrationKey")
                        Session.Remove("DuoSecretKey")
                        Session.Remove("DuoAPIHostName")

                        ' The current query string is passed on unchanged, so the view page
                        ' receives the same parameters this page got.
                        If Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True Then Response.Redirect("/passwords/shared/viewpasswords.aspx?" & Request.QueryString.ToString)

                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Timer1 works as a message timer. Each tick adds one, and on the sixth tick (Counter 1, 2,
    ''' ... 6) the idle status is restored, the timer stops, Counter returns to 0 and the controls
    ''' are unlocked.
    ''' </summary>
    Protected Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        Counter = Counter + 1

        If Counter = 6 Then
            StatusLabel.Text = "Status: Awaiting Login"
            StatusLabel.ForeColor = Color.FromArgb(&H77, &H77, &H77)
            Timer1.Enabled = False
            Counter = 0

            EnableControls()
        End If
    End Sub

    ''' <summary>
    ''' Each tick is one poll of the pending push transaction.
    ''' </summary>
    Protected Sub Timer2_Tick(sender As Object, e As System.EventArgs) Handles Timer2.Tick
        AuthenticateDuoPush()
    End Sub

    ''' <summary>
    ''' Sends a push to the device the user picked from the table. It repeats preauth so the
    ''' user-name check is applied again. The chosen id then replaces "auto". An empty Device sends
    ''' nothing. On success it follows the same txid and Timer2 polling path as SendDuoPush.
    ''' </summary>
    Public Sub CallPushCode(Device As String)
        Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
        Dim _DuoSecretKey As String = Session("DuoSecretKey")
        Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

        Dim _IPAddress As String = ""

        Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

        Dim preAuthParams As New Dictionary(Of String, String)()
        If Session("DuoUsernameReadOnly") = "True" Then
            preAuthParams("username") = Session("DuoUserName")
        Else
            preAuthParams("username") = Username.Text
        End If
        _IPAddress = GetIPAddress()
        preAuthParams("ipaddr") = _IPAddress
        Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
        If preAuthRet.ContainsKey("result") Then
            If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                preAuthParams("factor") = "push"
                preAuthParams("async") = "1"
                preAuthParams("device") = Device

                If Device <> "" Then
                    Dim auth_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                    If auth_ret.ContainsKey("txid") Then

                        txid.Text = auth_ret("txid").ToString

                        DisableControls("push")

                        StatusLabel.Text = "Status: Waiting for Push Notification to be Accepted"
                        StatusLabel.ForeColor = Color.Red
                        Timer2.Enabled = True
                    End If
                End If
            Else
                Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                StatusLabel.Text = "Status: Duo Username Not Known"
                StatusLabel.ForeColor = Color.Red
                Timer1.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' This description is written into the audit entry when the code is later submitted through
    ''' btnLoginAfterPasscode_Click.
    ''' </summary>
    Protected Sub SendSMSButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendSMSButton.Click
        Session("PasscodeAuthDescription") = "Manual AD and Duo SMS Authentication"

        DisableControls("sms")
        SendDuoSMS()
    End Sub

    ''' <summary>
    ''' Starts the SMS flow. Preauth is run, and the devices are narrowed to those with a non-empty
    ''' phone number, since only those can receive a text. More than one such device gets a
    ''' selection table. Otherwise an asynchronous SMS auth with device "auto" is sent. No polling
    ''' timer is started: the user types the received code and submits it with the login button.
    ''' </summary>
    Public Sub SendDuoSMS()
        ' Any table from an earlier attempt is cleared first.
        devicesList.InnerHtml = ""

        Try
            Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
            Dim _DuoSecretKey As String = Session("DuoSecretKey")
            Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

            Dim _IPAddress As String = ""

            Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

            Dim preAuthParams As New Dictionary(Of String, String)()
            If Session("DuoUsernameReadOnly") = "True" Then
                preAuthParams("username") = Session("DuoUserName")
            Else
                preAuthParams("username") = Username.Text
            End If
            _IPAddress = GetIPAddress()
            preAuthParams("ipaddr") = _IPAddress
            Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
            If preAuthRet.ContainsKey("result") Then
                If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                    preAuthParams("factor") = "sms"
                    preAuthParams("async") = "1"
                    preAuthParams("device") = "auto"

                    Dim _Devices As New ArrayList

                    For Each preAuthRetKVP As KeyValuePair(Of String, Object) In preAuthRet
                        If preAuthRetKVP.Key = "devices" Then _Devices = preAuthRetKVP.Value
                    Next

                    '' if more than 1 device, send 'em all and let the user authenticate the one that they want
                    Dim _UpdatedDeviceList As New ArrayList

                    ' Example: a phone with a number, a second phone with a number and a hardware
                    ' token without one leave two entries. Two entries produce a table. One or
                    ' none goes straight to the auth call.
                    For index As Integer = 0 To _Devices.Count - 1

                        If _Devices(index).ContainsKey("number") Then
                            If _Devices(index)("number") <> "" Then
                                _UpdatedDeviceList.Add(_Devices(index))
                            End If
                        End If
                    Next

                    If _UpdatedDeviceList.Count > 1 Then
                        Dim sb As New StringBuilder
                        sb.AppendFormat("<table id='tableDevices' runat='server'>")

                        Dim _Device As String = ""

                        For index As Integer = 0 To _UpdatedDeviceList.Count - 1

                            ' The filter kept only non-empty numbers, so the number is the value
                            ' shown here.
                            If _UpdatedDeviceList(index)("number") <> "" Then
                                _Device = _UpdatedDeviceList(index)("number")
                            Else
                                _Device = _UpdatedDeviceList(index)("name")
                            End If

                            sb.AppendFormat("<tr><td>{0}</td><td style='height: 23px;'>{1}</td><td><a class='stLink2' style='cursor: pointer;' onclick='UseThisDevice(&#34;" + _UpdatedDeviceList(index)("device") + "&#34;, &#34;sms&#34;)'>Use Device</a></td></tr>", "<strong>Device</strong>", _Device)
                        Next

                        sb.AppendFormat("</table>")

                        devicesList.InnerHtml = sb.ToString()

                        StatusLabel.ForeColor = Color.Red
                        StatusLabel.Text = "Status: Awaiting Device Selection"

                        DisableControls("sms")

                        Timer1.Enabled = False

                        ' The startup script resizes the dialog for the device table. It uses the
                        ' same key as the push script, and only one script per key is registered
                        ' in a request.
                        Dim javaScript As String = "adjustDialogHeight();"
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "MyJavaScript", javaScript, True)
                    Else
                        ' With device "auto" and factor "sms", Duo sends the passcodes by text.
                        ' The call returns a txid, and no passcode check happens yet.
                        Dim auth_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                        If auth_ret.ContainsKey("txid") Then

                            txid.Text = auth_ret("txid").ToString

                            DisableControls("sms")

                            StatusLabel.Text = "Status: Waiting for SMS Code to be Accepted"
                            StatusLabel.ForeColor = Color.Red
                            txtPassCode.Focus()
                        End If
                    End If
                Else
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red
                    Timer1.Enabled = True
                End If
            End If
        Catch ex As Exception
            Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False

            If ex.Message.Contains("no capable device") Then
                StatusLabel.Text = "Status: No Device Found for User."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: " & ex.Message
                StatusLabel.ForeColor = Color.Red
            End If

            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Sends SMS codes to the device chosen from the table, after a fresh preauth. An empty Device
    ''' sends nothing. An unknown user name here counts as a failed login toward the brute-force
    ''' limit.
    ''' </summary>
    Public Sub CallSmsCode(Device As String)
        Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
        Dim _DuoSecretKey As String = Session("DuoSecretKey")
        Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

        Dim _IPAddress As String = ""

        Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

        Dim preAuthParams As New Dictionary(Of String, String)()
        If Session("DuoUsernameReadOnly") = "True" Then
            preAuthParams("username") = Session("DuoUserName")
        Else
            preAuthParams("username") = Username.Text
        End If
        _IPAddress = GetIPAddress()
        preAuthParams("ipaddr") = _IPAddress
        Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
        If preAuthRet.ContainsKey("result") Then
            If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                preAuthParams("device") = Device
                preAuthParams("factor") = "sms"
                preAuthParams("async") = "1"

                If Device <> "" Then
                    Dim auth_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                    If auth_ret.ContainsKey("txid") Then
                        txid.Text = auth_ret("txid").ToString
                        txtPassCode.Focus()
                    End If
                End If
            Else
                Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                StatusLabel.Text = "Status: Duo Username Not Known"
                StatusLabel.ForeColor = Color.Red
                Timer1.Enabled = True


                ' An unset session count is Nothing, which late binding treats as 0, so the first
                ' failure yields 1. Once it reaches BruteForceAttempts, the user is redirected
                ' away and the request ends.
                HttpContext.Current.Session("LoginFailureCount") += 1

                If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                    HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The controls are locked before the call is placed.
    ''' </summary>
    Protected Sub SendPhoneCall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendPhoneCall.Click
        DisableControls("phone")

        DuoPhoneCall()
    End Sub

    ''' <summary>
    ''' Checks a typed passcode from an SMS or a device. After preauth, it sends a passcode auth
    ''' with async=1 and then makes exactly one status request for that txid, without polling. Only
    ''' "allow" succeeds. Any other status, including "waiting", takes the failure branch, which
    ''' audits, counts the failure and may lead to the brute-force redirect.
    ''' </summary>
    Protected Sub btnLoginAfterPasscode_Click(sender As Object, e As EventArgs) Handles btnLoginAfterPasscode.Click
        If txtPassCode.Text = "" Then
            ' Prompt user to specify the password
            RadAjaxManager1.Alert("The login button is only used for Device or SMS Passcodes. Please specify your Passcode before proceeding.")
        Else
            Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
            Dim _DuoSecretKey As String = Session("DuoSecretKey")
            Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

            Dim _IPAddress As String = ""

            ' An unset session value compares equal to "" in VB, so a passcode typed without going
            ' through the SMS button is audited as plain Duo passcode authentication.
            If Session("PasscodeAuthDescription") = "" Then Session("PasscodeAuthDescription") = "Duo Passcode Authentication"

            Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

            Dim preAuthParams As New Dictionary(Of String, String)()

            If Session("DuoUsernameReadOnly") = "True" Then
                preAuthParams("username") = Session("DuoUserName")
            Else
                preAuthParams("username") = Username.Text
            End If

            _IPAddress = GetIPAddress()
            preAuthParams("ipaddr") = _IPAddress

            Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
            If preAuthRet.ContainsKey("result") Then
                If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                    Dim auth_ret As Object
                    Dim auth_status_ret As Object
                    ' The passcode is sent as the factor value, so no device is named.
                    preAuthParams("factor") = "passcode"
                    preAuthParams("async") = "1"

                    preAuthParams("passcode") = txtPassCode.Text
                    auth_ret = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                    If auth_ret.ContainsKey("txid") Then
                        Dim authStatusParams As New Dictionary(Of String, String)()
                        authStatusParams("txid") = auth_ret("txid").ToString
                        preAuthParams("ipaddr") = _IPAddress

                        auth_status_ret = api.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", authStatusParams)
                        If auth_status_ret.ContainsKey("result") Then

                            Dim _Status As String = auth_status_ret("result").ToString().ToLower()
                            If _Status = "allow" Then
                                Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True

                                Session("LoginFailureCount") = 0

                                Timer2.Enabled = False

                                Audit.AddAuditing("Password List Authentication", Session("FirstName") & " " & Session("Surname") & " (" & Session("UserID") & ") successfully authenticated (" & Session("PasscodeAuthDescription") & ") to the Password List called '" & TitleLabel.Text & "'.", CInt(Session("PasswordListID")), 0)

                                Session.Remove("DuoIntegrationKey")
                                Session.Remove("DuoSecretKey")
                                Session.Remove("DuoAPIHostName")

                                ' The redirect ends the request, so nothing after it runs on
                                ' success.
                                If Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True Then Response.Redirect("/passwords/shared/viewpasswords.aspx?" & Request.QueryString.ToString)
                            Else
                                ' The failed attempt is shown, the controls are unlocked and a
                                ' failure audit entry is written with the same description used on
                                ' success.
                                Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False

                                StatusLabel.Text = "Status: Dou Authentication Failed"
                                StatusLabel.ForeColor = Color.Red
                                Timer1.Enabled = True

                                Timer2.Enabled = False
                                EnableControls()

                                Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (" & Session("PasscodeAuthDescription") & ") to the Password List called '" & TitleLabel.Text & "'.", CInt(Session("PasswordListID")), 0)

                                ' Example: with BruteForceAttempts 3 and a count of 2 before this
                                ' attempt, the count becomes 3. The check then passes and the user
                                ' is sent to the brute-force page.
                                HttpContext.Current.Session("LoginFailureCount") += 1

                                If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                                    HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' DisableControls with "passcode" locks the send buttons and the user name but
                    ' keeps the passcode field. Timer1 unlocks everything after six ticks.
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    DisableControls("passcode")
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red
                    Timer1.Enabled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Phone-call counterpart of SendDuoSMS. It uses the same number filter and device table. A
    ''' single call is placed with device "auto", and its txid is polled by Timer3 through
    ''' AuthenticateDuoPhoneCall. An unknown user name also counts toward the brute-force limit.
    ''' </summary>
    Public Sub DuoPhoneCall()
        devicesList.InnerHtml = ""

        Try
            Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
            Dim _DuoSecretKey As String = Session("DuoSecretKey")
            Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

            Dim _IPAddress As String = ""

            Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

            Dim preAuthParams As New Dictionary(Of String, String)()

            If Session("DuoUsernameReadOnly") = "True" Then
                preAuthParams("username") = Session("DuoUserName")
            Else
                preAuthParams("username") = Username.Text
            End If

            _IPAddress = GetIPAddress()
            preAuthParams("ipaddr") = _IPAddress

            Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
            If preAuthRet.ContainsKey("result") Then
                If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                    preAuthParams("factor") = "phone"
                    preAuthParams("async") = "1"
                    preAuthParams("device") = "auto"

                    Dim _Devices As New ArrayList

                    For Each preAuthRetKVP As KeyValuePair(Of String, Object) In preAuthRet
                        If preAuthRetKVP.Key = "devices" Then _Devices = preAuthRetKVP.Value
                    Next

                    '' if more than 1 device, send 'em all and let the user authenticate the one that they want

                    Dim _UpdatedDeviceList As New ArrayList

                    For index As Integer = 0 To _Devices.Count - 1

                        If _Devices(index).ContainsKey("number") Then
                            If _Devices(index)("number") <> "" Then
                                _UpdatedDeviceList.Add(_Devices(index))
                            End If
                        End If
                    Next

                    ' Device rows call UseThisDevice with "phone". btnUseDevice_Click sends a
                    ' non-empty hfDeviceIdPhone, with the others empty, to CallPhoneCode.
                    If _UpdatedDeviceList.Count > 1 Then
                        '' if more than 1 device, send 'em all and let the user authenticate the one that they want
                        Dim sb As New StringBuilder
                        sb.AppendFormat("<table id='tableDevices' runat='server'>")

                        Dim _Device As String = ""

                        For index As Integer = 0 To _UpdatedDeviceList.Count - 1

                            If _UpdatedDeviceList(index)("number") <> "" Then
                                _Device = _UpdatedDeviceList(index)("number")
                            Else
                                _Device = _UpdatedDeviceList(index)("name")
                            End If

                            sb.AppendFormat("<tr><td>{0}</td><td style='height: 23px;'>{1}</td><td><a class='stLink2' style='cursor: pointer;' onclick='UseThisDevice(&#34;" + _UpdatedDeviceList(index)("device") + "&#34;, &#34;phone&#34;)'>Use Device</a></td></tr>", "<strong>Device</strong>", _Device)
                        Next

                        sb.AppendFormat("</table>")

                        devicesList.InnerHtml = sb.ToString()

                        StatusLabel.ForeColor = Color.Red
                        StatusLabel.Text = "Status: Awaiting Device Selection"

                        DisableControls("phone")

                        Timer1.Enabled = False

                        Dim javaScript As String = "adjustDialogHeight();"
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "MyJavaScript", javaScript, True)
                    Else
                        ' With factor "phone", Duo calls the device, and the user's answer on that
                        ' call decides the result reported by auth_status.
                        Dim auth_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                        If auth_ret.ContainsKey("txid") Then

                            txid.Text = auth_ret("txid").ToString

                            DisableControls("phone")

                            StatusLabel.Text = "Status: Waiting for Phone Call to be Accepted"
                            StatusLabel.ForeColor = Color.Red
                            ' Each Timer3 tick polls the call's status through
                            ' AuthenticateDuoPhoneCall.
                            Timer3.Enabled = True
                        End If
                    End If
                Else
                    Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red
                    Timer1.Enabled = True

                    ' Unlike the SMS flow, an unknown user name here counts as a failed login.
                    HttpContext.Current.Session("LoginFailureCount") += 1
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/passwords/auth/bruteforce.aspx", True)
                    End If
                End If
            End If
        Catch ex As Exception
            Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False

            If ex.Message.Contains("no capable device") Then
                StatusLabel.Text = "Status: No Device Found for User."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: " & ex.Message
                StatusLabel.ForeColor = Color.Red
            End If

            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Each tick is one poll of the pending phone-call transaction.
    ''' </summary>
    Protected Sub Timer3_Tick(sender As Object, e As System.EventArgs) Handles Timer3.Tick
        AuthenticateDuoPhoneCall()
    End Sub

    ''' <summary>
    ''' Poll step for a pending phone call. It has the same three outcomes as AuthenticateDuoPush.
    ''' "waiting" keeps polling, "deny" stops Timer3, unlocks the controls and audits a failure, and
    ''' "allow" authenticates the session. Other statuses change nothing.
    ''' </summary>
    Public Sub AuthenticateDuoPhoneCall()
        Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
        Dim _DuoSecretKey As String = Session("DuoSecretKey")
        Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

        Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)
        Dim authStatusParams As New Dictionary(Of String, String)()
        authStatusParams("txid") = txid.Text

        If txid.Text = "" Then
            StatusLabel.Text = "Status: Phone call not connected yet"
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
        Else
            Dim auth_status_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", authStatusParams)

            If auth_status_ret.ContainsKey("result") Then
                Dim _Status As String = auth_status_ret("result").ToString().ToLower()

                Select Case _Status
                    Case "waiting"
                        StatusLabel.Text = "Status: Currently calling the user’s phone"
                        StatusLabel.ForeColor = Color.Red
                        Timer1.Enabled = False

                    Case "deny"
                        Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False

                        StatusLabel.Text = "Status: Dou Authentication Failed"
                        StatusLabel.ForeColor = Color.Red
                        Timer1.Enabled = True

                        Timer3.Enabled = False
                        EnableControls()

                        Audit.AddAuditing("Password List Authentication", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") failed to authenticate (Duo Phone Call) to the Password List called '" & TitleLabel.Text & "'.", CInt(Session("PasswordListID")), 0)

                    ' On approval the failure count is cleared, success is audited, the Duo
                    ' credentials are removed and the browser is redirected with the original
                    ' query string. The redirect ends the request, so the page and its timers are
                    ' not rendered again.
                    Case "allow"
                        Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True

                        Session("LoginFailureCount") = 0

                        Timer2.Enabled = False

                        Audit.AddAuditing("Password List Authentication", Session("FirstName") & " " & Session("Surname") & " (" & Session("UserID") & ") successfully authenticated (Duo Phone Call Authentication) to the Password List called '" & TitleLabel.Text & "'.", CInt(Session("PasswordListID")), 0)

                        Session.Remove("DuoIntegrationKey")
                        Session.Remove("DuoSecretKey")
                        Session.Remove("DuoAPIHostName")

                        If Session("PasswordListAuthenticated_" & Session("PasswordListID")) = True Then Response.Redirect("/passwords/shared/viewpasswords.aspx?" & Request.QueryString.ToString)

                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Places a call to the device chosen from the table, after a fresh preauth. An empty Device
    ''' does nothing. On success it stores the txid and starts Timer3, the same as the single-device
    ''' path in DuoPhoneCall.
    ''' </summary>
    Public Sub CallPhoneCode(Device As String)
        Dim _DuoIntegrationKey As String = Session("DuoIntegrationKey")
        Dim _DuoSecretKey As String = Session("DuoSecretKey")
        Dim _DuoAPIHostName As String = Session("DuoAPIHostName")

        Dim _IPAddress As String = ""

        Dim api As New DuoApi(_DuoIntegrationKey, _DuoSecretKey, _DuoAPIHostName)

        Dim preAuthParams As New Dictionary(Of String, String)()
        If Session("DuoUsernameReadOnly") = "True" Then
            preAuthParams("username") = Session("DuoUserName")
        Else
            preAuthParams("username") = Username.Text
        End If
        _IPAddress = GetIPAddress()
        preAuthParams("ipaddr") = _IPAddress
        Dim preAuthRet As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preAuthParams)
        If preAuthRet.ContainsKey("result") Then
            If preAuthRet("result").ToString().ToLower() = "auth" Or preAuthRet("result").ToString().ToLower() = "allow" Then
                preAuthParams("factor") = "phone"
                preAuthParams("async") = "1"
                preAuthParams("device") = Device

                If Device <> "" Then
                    Dim auth_ret As Object = api.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preAuthParams)
                    If auth_ret.ContainsKey("txid") Then

                        txid.Text = auth_ret("txid").ToString

                        DisableControls("phone")

                        StatusLabel.Text = "Status: Waiting for Phone Call to be Accepted"
                        StatusLabel.ForeColor = Color.Red
                        Timer3.Enabled = True
                    End If
                End If
            Else
                Session("PasswordListAuthenticated_" & Session("PasswordListID")) = False
                StatusLabel.Text = "Status: Duo Username Not Known"
                StatusLabel.ForeColor = Color.Red
                Timer1.Enabled = True
            End If
        End If
    End Sub
End Class
