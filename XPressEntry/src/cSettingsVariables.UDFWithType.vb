Imports Ralvaria.Logging
Imports Ralvaria.Models
Imports System.ServiceModel
Imports Ralvaria.Utilities
Imports System.IO.Compression
Imports System.Reflection
Imports Ralvaria

Partial Public Class cSettingsVariables

    Public Property FaceProcessorBatchSize As Integer
        Get
            Return _FaceProcessorBatchSize
        End Get
        Set(value As Integer)
            Static sPropName As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            ' SetChanged must run before the assignment below, because afterwards the stored
            ' value would already equal value and the old value would be lost. The other
            ' setters follow the same order.
            SetChanged(sPropName, value, _FaceProcessorBatchSize)
            _FaceProcessorBatchSize = value
        End Set
    End Property

    Public Property FaceProcessorMaxRetries As Integer
        Get
            Return _FaceProcessorMaxRetries
        End Get
        Set(value As Integer)
            Static sPropName As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _FaceProcessorMaxRetries)
            _FaceProcessorMaxRetries = value
        End Set
    End Property

    Public Property IncidentMediaPath As String
        Get
            Return _IncidentMediaPath
        End Get
        Set(value As String)
            ' No check is made here, so Nothing, an empty string or a path that does not exist
            ' is stored and recorded like any other value.
            Static sPropName As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _IncidentMediaPath)
            _IncidentMediaPath = value
        End Set
    End Property

    ''' <summary>
    ''' true - enable granular cache debugging;
    ''' false - diable
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This will dump out on every transaction</remarks>
    Public Property BEnableCacheDebugging As Boolean
        Get
            Return _BEnableCacheDebugging
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BEnableCacheDebugging)
            _BEnableCacheDebugging = value
        End Set
    End Property

    ''' <summary>
    ''' true - enable a checksum count at the start of the run and another at the end.
    ''' false - disable
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Although off by default, it ensures no new records were added during a cycle and aids in checking end of run stats.</remarks>
    Public Property BEnableRunChecksums As Boolean
        Get
            Return _BEnableRunChecksums
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BEnableRunChecksums)
            _BEnableRunChecksums = value
        End Set
    End Property

    ''' <summary>
    ''' true - enable
    ''' false - disable response count checking
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Although off by default, it ensures no new records were added during cycle. When enabled by default it will be a lot of requests (good for debug, not so much for production)</remarks>
    Public Property BEnableResponseCountLogging As Boolean
        Get
            Return _BEnableResponseCountLogging
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BEnableResponseCountLogging)
            _BEnableResponseCountLogging = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, and the backing field is set only by LoadUDFs, so UDF changes never go
    ''' through SetChanged and are not recorded as changed settings. Returns Nothing before
    ''' LoadUDFs has run.
    ''' </summary>
    Public ReadOnly Property UDFWithType1 As UDFWithType
        Get
            Return m_UDFWithType1
        End Get
    End Property

    Public ReadOnly Property UDFWithType2 As UDFWithType
        Get
            Return m_UDFWithType2
        End Get
    End Property

    Public ReadOnly Property UDFWithType3 As UDFWithType
        Get
            Return m_UDFWithType3
        End Get
    End Property

    Public ReadOnly Property UDFWithType4 As UDFWithType
        Get
            Return m_UDFWithType4
        End Get
    End Property

    Public ReadOnly Property UDFWithType5 As UDFWithType
        Get
            Return m_UDFWithType5
        End Get
    End Property

    Public ReadOnly Property UDFWithType6 As UDFWithType
        Get
            Return m_UDFWithType6
        End Get
    End Property

    Public ReadOnly Property UDFWithType7 As UDFWithType
        Get
            Return m_UDFWithType7
        End Get
    End Property

    Public ReadOnly Property UDFWithType8 As UDFWithType
        Get
            Return m_UDFWithType8
        End Get
    End Property

    Public ReadOnly Property UDFWithType9 As UDFWithType
        Get
            Return m_UDFWithType9
        End Get
    End Property

    Public ReadOnly Property UDFWithType10 As UDFWithType
        Get
            Return m_UDFWithType10
        End Get
    End Property

    ''' <summary>
    ''' Each call builds ten new UDFWithType objects from UDF1 through UDF10 and replaces the
    ''' previous ones. Callers holding an earlier instance keep the old definition, so call this
    ''' again after UDF1 to UDF10 change.
    ''' </summary>
    Public Sub LoadUDFs()
        m_UDFWithType1 = New UDFWithType(UDF1)
        m_UDFWithType2 = New UDFWithType(UDF2)
        m_UDFWithType3 = New UDFWithType(UDF3)
        m_UDFWithType4 = New UDFWithType(UDF4)
        m_UDFWithType5 = New UDFWithType(UDF5)
        m_UDFWithType6 = New UDFWithType(UDF6)
        m_UDFWithType7 = New UDFWithType(UDF7)
        m_UDFWithType8 = New UDFWithType(UDF8)
        m_UDFWithType9 = New UDFWithType(UDF9)
        m_UDFWithType10 = New UDFWithType(UDF10)
    End Sub

End Class
