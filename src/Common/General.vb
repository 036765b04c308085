Imports System.Web

Namespace Passwordstate.Common

    ''' <summary>Helpers that the site's pages call without a class name.</summary>
    Public Module General
        ''' <summary>Sends a request whose session has no signed-in user to the sign-in page, with the path to come back to.</summary>
        Public Sub QuerySessionStatus(ReturnPath As String)
            If CStr(HttpContext.Current.Session("UserID")) = "" Then
                HttpContext.Current.Response.Redirect("/logon.aspx?ReturnUrl=" & HttpUtility.UrlEncode(ReturnPath), True)
            End If
        End Sub

        ''' <summary>The client's address of the current request.</summary>
        Public Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        ''' <summary>The extra head markup of the site's look.</summary>
        Public Function ReturnCSSStyling() As String
            Return "<style type=""text/css"">body { font-family: Verdana, Arial, sans-serif; font-size: 12px; color: #777777; }</style>"
        End Function
    End Module

End Namespace
