Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

''' <summary>
''' Adds the JwtMessageInspector to a client endpoint. MessageInspectors is the collection that both .NET Framework
''' and Mono implement (Mono's ClientMessageInspectors throws NotImplementedException).
''' </summary>
Public Class JwtEndpointBehavior
    Implements IEndpointBehavior
    Private ReadOnly m_tokenProvider As Func(Of String)

    Public Sub New(tokenProvider As Func(Of String))
        m_tokenProvider = tokenProvider
    End Sub

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
        clientRuntime.MessageInspectors.Add(New JwtMessageInspector(m_tokenProvider))
    End Sub

    Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
    End Sub

    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
    End Sub
End Class
