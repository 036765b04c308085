Namespace Passwordstate

    Public Class SystemSetting
        ''' <summary>The settings row with the Duo integration key, secret key and API host name.</summary>
        Public Shared Function QueryDuoSettings() As DataTable
            Return Database.Execute("SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM SystemSettings", New Dictionary(Of String, Object))
        End Function
    End Class

End Namespace
