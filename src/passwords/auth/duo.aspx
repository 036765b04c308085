<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="duo.aspx.vb" Inherits="passwords_auth_duo" ViewStateEncryptionMode="Always" %>

<!DOCTYPE html>

<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <link href="~/App_Themes/stylesheet-8000.css" rel="stylesheet" type="text/css" />
<script type="text/javascript" src="/App_JScript/jquery-1.12.4.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8692.min.js"></script>
    <title></title>
    <asp:Literal ID="litHead" runat="server" />
    <style type="text/css">
    html, body, form
    {
        height: 100%;
        margin: 0;
        padding: 0;
        overflow: hidden;
    }
    
    #centered
    {
        width: 550px;
        height: 300px;
        position: absolute;
        top: 50%;
        left: 50%;
        margin: -200px auto auto -250px; /* text-align: center; */
    }
   
        #tableDevices {
        width: 100%;
        text-align: center;
        margin-top: 20px;
    }

    #tableDevices tr td {
        text-align: center;
    }

</style>
<telerik:RadCodeBlock runat="server" ID="RadCodeBlock1">
        <script type="text/javascript">

            function SendDevicePushNotification(type) {
                $('#<%= btnUseDevice.ClientID %>');

        var hiddenField = "";
        if (type == 'sms') {
            hiddenField = document.getElementById('<%= hfDeviceIdSms.ClientID %>');
        }
        else if (type == 'phone') {
            hiddenField = document.getElementById('<%= hfDeviceIdPhone.ClientID %>');
        }
        else {
            hiddenField = document.getElementById('<%= hfDeviceIdPush.ClientID %>');
        }

                // find out which device was selected
                var deviceId = "";
                $("input[type = 'radio']").each(function () {
                    if ($(this).is(":checked") == true)
                        deviceId = $(this).val();
                });

                hiddenField.value = deviceId;
            }

            function UseThisDevice(deviceId, type) {
                $('#<%= hfDeviceIdSms.ClientID %>').val(type == 'sms' ? deviceId : '');
                $('#<%= hfDeviceIdPhone.ClientID %>').val(type == 'phone' ? deviceId : '');
                $('#<%= hfDeviceIdPush.ClientID %>').val(type == 'push' ? deviceId : '');
                $('#<%= btnUseDevice.ClientID %>').click();
            }

            function adjustDialogHeight() {
                $('#<%= ScreenOptions.ClientID %>').css('height', '460px');
            }

            function SendPushButton_Click() {
                <%= ClientScript.GetPostBackEventReference(SendPushButton, "") %>;
            }

            function SendPushButton2_Click() {
                <%= ClientScript.GetPostBackEventReference(SendPushButton2, "") %>;
            }

            function PasscodeButton_Click() {
                <%= ClientScript.GetPostBackEventReference(btnLoginAfterPasscode, "") %>;
            }

        </script>
    </telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" AsyncPostBackTimeout="3600"></telerik:RadScriptManager>
    <asp:Timer id="Timer1" runat="server" interval="1000" enabled="false" />
    <asp:Timer id="Timer2" runat="server" interval="5000" enabled="false" />
    <asp:Timer id="Timer3" runat="server" interval="5000" enabled="false" />
       <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" AsyncPostBackTimeout="3600">
        <AjaxSettings>

            <telerik:AjaxSetting AjaxControlID="Timer1">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>
            
            <telerik:AjaxSetting AjaxControlID="Timer2">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>

             <telerik:AjaxSetting AjaxControlID="Timer3">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>

            <telerik:AjaxSetting AjaxControlID="SendPushButton">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>

            <telerik:AjaxSetting AjaxControlID="SendSMSButton">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>

             <telerik:AjaxSetting AjaxControlID="SendPhoneCall">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>

            <telerik:AjaxSetting AjaxControlID="btnUseDevice">
                <UpdatedControls>
                <telerik:AjaxUpdatedControl ControlID="txid" />
                <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline" />
                <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>

        </AjaxSettings>

    </telerik:RadAjaxManager>
    <br />
    <br />
        <div id="ScreenOptions" runat="server" style="margin-left: 20px; width: 550px; height: 360px;">
        <span class="corner_tr"></span><span class="corner_tl"></span><span class="corner_br">
        </span><span class="corner_bl"></span><span class="knob" style="left: 20px; display: none;">
        </span>
        <div class="bd">
            <div class="colmask blogstyle" style="padding: 5px; padding-left: 5px;">
                <div style="margin-top: 5px; margin-left: 10px;">
                    <table style="width: 480px;">
                        <tr>
                            <td>
                                <table style="width: 480px;">
                                <tr>
                                    <td style="text-align: right; vertical-align: top;">
                                        <div style="float: right;" class="title">
                                        <img runat="server" id="Logo" src="/images/logos/dialog_logo.png" alt="" border="0" /><br />
                                        Duo Authentication</div>
                                    </td>
                                </tr>
                                <tr>
                                    <td valign="top" style="height: 15px;">
                                       <telerik:RadCodeBlock runat="server" ID="RadCodeBlock3">
                                                <div class="title">
                                                    <asp:Image runat="server" ID="TitleImage" ImageAlign="Baseline" />&nbsp;&nbsp;<asp:Label ID="TitleLabel" runat="server"></asp:Label></div>
                                            </telerik:RadCodeBlock>
                                        <div class="horizontal_dotted_line" style="width: 400px;"></div>
                                        <div style="text-align: left; padding-top: 5px; padding-left: 0px;">
                                            <asp:Label ID="DescriptionLabel" runat="server"></asp:Label>
                                            <br />
                                            <br />
                                            <br />
                                            <table cellpadding="0" cellspacing="0">
                                                <tr>
                                                <td style="width: 140px; height: 30px;">
                                                    Duo Username&nbsp;:&nbsp;
                                                </td>
                                                <td>
                                                    <asp:TextBox runat="server" ID="Username" Width="372" TextMode="SingleLine" onkeydown="if (event.keyCode == 13) { SendPushButton_Click(); return false; }"></asp:TextBox>
                                                </td>
                                            </tr>
                                            <tr>
                                                <td style="width: 140px; height: 28px;">Passcode</td>
                                                <td>
                                                    <asp:TextBox runat="server" ID="txtPassCode" Width="372" TextMode="SingleLine" onkeydown="if (event.keyCode == 13) { PasscodeButton_Click(); return false; }"></asp:TextBox>
                                                </td>
                                            <tr>
                                                <td style="width: 100px; height: 28px; padding: 5px 0 0px 0; vertical-align: top;"></td>
                                                <td style="vertical-align: top; padding: 5px 0 0px 0;">
                                                    <asp:LinkButton runat="server" ID="btnLoginAfterPasscode" CssClass="stLink2" Text="Passcode Login" />&nbsp;
                                                    <asp:LinkButton runat="server" ID="SendPushButton" CssClass="stLink2" Text="Send Push" />&nbsp;
                                                    <asp:LinkButton runat="server" ID="SendSMSButton" CssClass="stLink2" Text="Send SMS" />&nbsp;
                                                    <asp:LinkButton runat="server" ID="SendPhoneCall" CssClass="stLink2" Text="Call Phone" />
                                                </td>
                                            </tr>
                                                <tr>
                                                    <td colspan="2">
                                                        <div id="devicesList" runat="server" style="padding-left: 20px;">
                                                        </div>
                                                    </td>
                                                </tr>    
                                            </table>
                                        </div>
                                    </td>
                                </tr>
                                <tr>
                                    <td valign="top" style="text-align: center; padding-top: 15px;">
                                        <asp:Label ID="StatusLabel" runat="server" Visible="true" Text="" Height="15px">Status: Awaiting Login</asp:Label>
                                    </td>
                                </tr>
                                </table>
                        </td>
                    </tr>
                    </table>
                </div>
            </div>
        </div>
    </div>
    <!-- Hidden Fields -->
    <asp:TextBox runat="server" ID="DuoIntegrationKey" Visible="false"></asp:TextBox>
    <asp:TextBox runat="server" ID="DuoSecretKey" Visible="false"></asp:TextBox>
    <asp:TextBox runat="server" ID="DuoAPIHostName" Visible="false"></asp:TextBox>
    <asp:TextBox runat="server" ID="txid" Style="display: none;"></asp:TextBox>
    <asp:LinkButton runat="server" ID="SendPushButton2" CssClass="stLink2" Text="Send Push" Style="display: none;" />
    <asp:Button runat="server" ID="btnUseDevice" CssClass="stLink2" Text="Send" Style="display: none;" />
    <asp:HiddenField runat="server" id="hfDeviceIdSms" />
    <asp:HiddenField runat="server" id="hfDeviceIdPhone" />
    <asp:HiddenField runat="server" id="hfDeviceIdPush" />

    </form>
</body>
</html>
