Namespace Passwordstate

    Public Class Audit
        ''' <summary>Stores an audit record with its time.</summary>
        Public Shared Sub AddAuditing(Activity As String, Description As String, PasswordListID As Integer, PasswordID As Integer)
            ' The time is the server's local clock written as text in 24-hour yyyy-MM-dd HH:mm:ss
            ' form, so 2:05 pm becomes 14:05:00, and rows of one day sort by time as plain
            ' strings.
            Database.Execute("INSERT INTO Auditing (DateTime, Activity, Description, PasswordListID, PasswordID) VALUES (@DateTime, @Activity, @Description, @PasswordListID, @PasswordID)",
                             New Dictionary(Of String, Object) From {{"@DateTime", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}, {"@Activity", Activity}, {"@Description", Description}, {"@PasswordListID", PasswordListID}, {"@PasswordID", PasswordID}})
        End Sub
    End Class

End Namespace
