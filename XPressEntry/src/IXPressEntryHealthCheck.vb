' Defines a duplex WCF service for health-check data: clients query history and form fields, and
' the service can push new-activity notices back over the same required, encrypted and signed
' session.
Imports System.ServiceModel

<ServiceContract(CallbackContract:=GetType(IXPressEntryHealthCheckCallbacks), _
                SessionMode:=SessionMode.Required, _
                ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)> _
Public Interface IXPressEntryHealthCheck
    Inherits IXPressEntryCommonAPI

    ''' <summary>
    ''' Note that dtTo comes before dtFrom; errors are reported through sErr.
    ''' </summary>
    <OperationContract()> _
    Function GetHealthCheckHistory(ByVal lstActFormID As List(Of Integer), ByRef sErr As String, ByVal dtTo As Date, ByVal dtFrom As Date, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable

    <OperationContract()> _
    Function GetActivityFormFields(ByVal bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable

End Interface

<ServiceContract(SessionMode:=SessionMode.Required, _
    ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)> _
Public Interface IXPressEntryHealthCheckCallbacks

    ''' <summary>
    ''' One-way, so the service does not wait on the client when notifying it.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Overloads _
    Sub NewHealthCheckActivity()

End Interface
