Imports System.ServiceModel

''' <summary>
''' The reports API: the XPressReports class implements it on a local database, and the service
''' host serves it to remote XPressReports clients.
''' </summary>
<ServiceContract()>
Public Interface IXPressReports
    ''' <summary>
    ''' Connects both databases; with bCreate a reports database without the xpr_ tables is built
    ''' from sReportsSQL and sReportsFileSQL, and create_new_db comes back True.
    ''' </summary>
    <OperationContract()>
    Function InitializeXPressReports(ByVal sConn As String, ByVal sConnType As String, ByVal sAppConn As String, ByVal sAppConnType As String,
                                     ByVal bCreate As Boolean, ByRef create_new_db As Boolean, ByVal sReportsSQL As String, ByVal sReportsFileSQL As String,
                                     ByVal sCulture As String, ByRef sErr As String) As Boolean
    <OperationContract()>
    Function ConnectionString() As String
    <OperationContract()>
    Function ReturnConnectionStringFromAppDB() As String
    ''' <summary>Runs a query on the reports database.</summary>
    <OperationContract()>
    Function GetDataTableBySQL(ByVal sSQL As String) As DataTable
    ''' <summary>Nothing when no scheduled report has the id.</summary>
    <OperationContract()>
    Function LoadScheduledReport(ByVal iID As Integer) As ScheduledReport
    ''' <summary>Inserts the report when its id is -1, else updates it.</summary>
    <OperationContract()>
    Function SaveReport(ByVal report As XPRReport, ByRef sErr As String) As Boolean
    ''' <summary>
    ''' Runs the report's query on the application database and returns the file in bReport;
    ''' with no rows bReport is empty unless bSendEmpty.
    ''' </summary>
    <OperationContract()>
    Function GenerateReport(ByVal report As XPRReport, ByVal rv As XPRReportValues, ByVal iMode As GenerationModes, ByRef bReport As Byte(),
                            ByVal sAlertData As String, ByVal bSendEmpty As Boolean, ByRef sErr As String) As Boolean
    <OperationContract()>
    Function SendEmailReport(ByVal sTo As String, ByVal sSubject As String, ByVal sBody As String, ByVal sFile As String, ByVal bHTML As Boolean, ByRef sErr As String) As Boolean
End Interface
