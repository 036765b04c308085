Namespace Passwordstate

    Public Class PasswordList
        ''' <summary>The rows of the given password lists, with their title (PasswordList) and image (ImageFileName).</summary>
        Public Shared Function QueryPasswordListAccess(PasswordListIDs As String()) As DataTable
            Dim parameters As New Dictionary(Of String, Object)
            For index As Integer = 0 To PasswordListIDs.Length - 1
                parameters("@ID" & index) = PasswordListIDs(index)
            Next
            Return Database.Execute("SELECT PasswordListID, PasswordList, ImageFileName FROM PasswordLists WHERE PasswordListID IN (" & String.Join(", ", parameters.Keys) & ")", parameters)
        End Function
    End Class

End Namespace
