Imports Ralvaria.Utilities

Partial Public Class EntraIDOAuthProvider

    ''' <summary>
    ''' Base address of the Entra ID sign-in service (token endpoint and issuer), from the
    ''' entra_login_url setting.
    ''' </summary>
    Private ReadOnly Property LoginBaseUrl As String
        Get
            Return NullToString(cSettingsHelper.GetOrInsertSetting(m_db, "entra_login_url", "https://login.microsoftonline.com", "", Nothing, Nothing), "https://login.microsoftonline.com").TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>
    ''' Base address of Microsoft Graph, from the entra_graph_url setting.
    ''' </summary>
    Private ReadOnly Property GraphBaseUrl As String
        Get
            Return NullToString(cSettingsHelper.GetOrInsertSetting(m_db, "entra_graph_url", "https://graph.microsoft.com", "", Nothing, Nothing), "https://graph.microsoft.com").TrimEnd("/"c)
        End Get
    End Property

End Class
