' Stand-in for Telerik's ASP.NET AJAX controls (Telerik.Web.UI), with only what the Duo page uses.
' Partial AJAX updates are not rebuilt: the page's buttons and timers post back the whole page.
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI

Namespace Telerik.Web.UI

    ''' <summary>Renders what it holds, code blocks included.</summary>
    Public Class RadCodeBlock
        Inherits Control
    End Class

    ''' <summary>The page's script manager, which the asp:Timer controls need.</summary>
    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    ''' <summary>Takes the AJAX settings of the markup as written and shows alerts.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadAjaxManager
        Inherits Control

        Public Property AsyncPostBackTimeout As Integer

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        ''' <summary>Shows the text in a browser alert on the page that comes back.</summary>
        Public Sub Alert(text As String)
            ScriptManager.RegisterStartupScript(Page, GetType(RadAjaxManager), "Alert", "alert(""" & HttpUtility.JavaScriptStringEncode(text) & """);", True)
        End Sub
    End Class

    <ParseChildren(True)>
    Public Class AjaxSetting
        Public Property AjaxControlID As String

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
        Public Property UpdatePanelRenderMode As UpdatePanelRenderMode
    End Class

End Namespace
