<%@ Page Language="vb" %>
<%-- Stand-in for the larger program's sign-in and password-list pages: it sets the session that they set,
     from its query string, then opens the Duo page for the password list. --%>
<script runat="server">
    Sub Page_Load()
        Dim query As NameValueCollection = Request.QueryString
        If query("UserID") = "" Then
            Response.Write("Sign-in stand-in: give UserID, FirstName, Surname, PasswordListID, DuoUserName, DuoUsernameReadOnly, BruteForceAttempts and, if not 0, LoginFailureCount in the query.")
            Return
        End If

        For Each name As String In {"UserID", "FirstName", "Surname", "DuoUserName", "DuoUsernameReadOnly"}
            Session(name) = query(name)
        Next
        For Each name As String In {"PasswordListID", "BruteForceAttempts", "LoginFailureCount"}
            Session(name) = CInt("0" & query(name))
        Next

        Response.Redirect("/passwords/auth/duo.aspx?PasswordListID=" & Session("PasswordListID"))
    End Sub
</script>
