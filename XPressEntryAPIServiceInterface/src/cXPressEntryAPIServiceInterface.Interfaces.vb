Imports BDSUtilities
Imports Transit.Encryption
Imports Ralvaria.SmartReaderNet
Imports System.IO.Ports
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Security.Cryptography

Imports XPressEntry
Imports Ralvaria.Authentication
Imports XPressEntry.Resources.Shared


Partial Public Class cXPressEntryAPIServiceInterface
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryEventsCallbacks
    Implements IRalvariaRFIDCallbacks
    Implements IDisposable

#Region "Public variables and IXPressEntryAPI fields"

#End Region

#Region "Public IXPressEntryEvents fields"

#End Region

End Class
