Imports System.ServiceModel
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Callbacks of the RFID reader operations (IRalvariaRFIDReaders) to a client. IXPressEntryAPICallbacks,
''' the callback contract the service calls, inherits them.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required)>
Public Interface IRalvariaRFIDCallbacks
    <OperationContract(IsOneWay:=True)>
    Sub UpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer)

    <OperationContract(IsOneWay:=True)>
    Sub UpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)

    <OperationContract(IsOneWay:=True)>
    Sub UpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentIndex As Integer)

    <OperationContract(IsOneWay:=True)>
    Sub RFIDMessage(lvl As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
End Interface
