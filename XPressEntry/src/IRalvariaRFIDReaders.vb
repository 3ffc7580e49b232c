Imports System.ServiceModel
Imports Ralvaria.Models
Imports Ralvaria.Utilities

''' <summary>
''' Connects to the RFID and deals with actuating relays
''' </summary>
''' <remarks></remarks>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=Net.Security.ProtectionLevel.EncryptAndSign, CallbackContract:=GetType(IRalvariaRFIDCallbacks))>
Public Interface IRalvariaRFIDReaders

    ''' <summary>
    ''' Notify reader threads to update badge data
    ''' </summary>
    <OperationContract>
    Sub RFID_NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing)


    ''' <summary>
    ''' The reader is named only by its id. No result comes back to the caller.
    ''' </summary>
    <OperationContract>
    Sub RFID_NotifyReadersToDeleteActivities(iReaderId As Integer)

    ''' <summary>
    ''' Notify that a reader was disconnected by the server
    ''' </summary>
    <OperationContract>
    Sub RFID_NotifyReadersDisconnect(iReaderID As Integer)


    <OperationContract>
    Sub RFID_NotifyReadersRemoval(iReaderID As Integer)

    <OperationContract>
    Sub RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID As Integer)

    ''' <summary>
    ''' Gets the current state of a reader
    ''' </summary>
    <OperationContract>
    Function RFID_GetReaderState(iReaderID As Integer, ByRef sIPAddress As String) As Integer

    ''' <summary>
    ''' Notifies the readers to activate the relays
    ''' </summary>
    <OperationContract>
    Sub RFID_NotifyReaderActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaId As Integer, iSeconds As Integer)

    ''' <summary>
    ''' The default of -1 is filled in by the VB compiler at the call site. Clients using a
    ''' generated proxy get no default and must pass it themselves.
    ''' </summary>
    <OperationContract>
    Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1)


End Interface
