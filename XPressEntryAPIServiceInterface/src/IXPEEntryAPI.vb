' Declares a WCF service contract whose one operation takes a username and password and answers
' with a LoginResult. That result class carries a connection status, an error string, a
' button-press flag and the logged-in user's role data, each readable and writable through a
' property over a private field.
Imports System.ServiceModel
Imports System.Web.Services
Imports XPressEntry.modXPEDataTypes
Imports Ralvaria.Models
Imports Ralvaria.Utilities
<ServiceContract()>
Public Interface IXPEEntryAPI

    <OperationContract()>
    Function LOGIN_REQUEST_EX(ByVal username As String, ByVal password As String) As LoginResult

End Interface

Public Class LoginResult
    Private m_Ret As CONNECTION_STATUS
    Private m_sErr As String
    Private m_loggedinUser As LoggedInUserRoleData
    Private m_FromButtonPress As Boolean

    ''' <summary>
    ''' Arguments are stored exactly as given and are not checked, so a null error string or null
    ''' user data passes straight through to the properties.
    ''' </summary>
    Public Sub New(ret As CONNECTION_STATUS, err As String, fromButton As Boolean, loggedin As LoggedInUserRoleData)
        m_Ret = ret
        m_sErr = err
        m_FromButtonPress = fromButton
        m_loggedinUser = loggedin
    End Sub


    Public Property LoggedInUser As LoggedInUserRoleData
        Get
            Return m_loggedinUser
        End Get
        Set(ByVal value As LoggedInUserRoleData)
            m_loggedinUser = value
        End Set
    End Property

    Public Property ErrorString As String
        Get
            Return m_sErr
        End Get
        Set(value As String)
            m_sErr = value
        End Set
    End Property

    Public Property Ret As CONNECTION_STATUS
        Get
            Return m_Ret
        End Get
        Set(value As CONNECTION_STATUS)
            m_Ret = value
        End Set
    End Property

    Public Property FromButtonPress As Boolean
        Get
            Return m_FromButtonPress
        End Get
        Set(value As Boolean)
            m_FromButtonPress = value
        End Set
    End Property
End Class
