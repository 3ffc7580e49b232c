Imports System.Threading
Imports Ralvaria.Utilities

Public Class BaseOAuthClient
    Protected Property DiscoveryURL As String
    Protected Property ClientId As String
    Protected Property ProviderName As String
    Protected Property ProviderId As Integer
    Private ReadOnly m_iPort As Integer
    Private ReadOnly m_sServer As String

    ''' <summary>
    ''' Defaults point the backend at localhost port 30001. The provider's discovery URL, client
    ''' id, name and id are copied once here.
    ''' </summary>
    Public Sub New(ByVal provider As OAuthConfigData, Optional ByVal sServer As String = "localhost", Optional ByVal iPort As Integer = 30001)
        DiscoveryURL = provider.discovery_url
        ClientId = provider.client_id
        ProviderName = provider.Name
        ProviderId = provider.id
        m_sServer = sServer
        m_iPort = iPort
    End Sub

    Protected ReadOnly Property BackendUrl As String
        Get
            Return "https://" & m_sServer & ":" & m_iPort & "/auth"
        End Get
    End Property

    Protected Overridable ReadOnly Property Scope As String
        Get
            Return "openid profile email"
        End Get
    End Property

    ''' <summary>
    ''' Override this in derived classes to provide custom OAuthProviderClient instances (e.g., for testing)
    ''' </summary>
    Protected Overridable Function CreateProviderClient(ByVal sServer As String, ByVal iPort As Integer) As OAuthProviderClient
        Return New OAuthProviderClient(DiscoveryURL, ClientId, sServer, iPort, Scope)
    End Function

    ''' <summary>
    ''' Any failure other than cancellation comes back as an unsuccessful LoginResult instead of
    ''' an exception, so only cancellation reaches the caller as a throw.
    ''' </summary>
    Public Async Function LoginAsync(ByVal sServer As String, ByVal iPort As Integer, ByVal cancellationToken As CancellationToken) As Task(Of LoginResult)
        Try
            Dim providerClient = CreateProviderClient(sServer, iPort)
            Return Await providerClient.LoginAsync(ProviderId, cancellationToken)
        Catch ex As OperationCanceledException
            Throw  'Rethrow cancelation exception so we can detect it higher up and inform the user.
        Catch ex As Exception
            Return New LoginResult() With {.Success = False, .ErrorMessage = $"Error during {ProviderName} login: {GetExceptionText(ex, 25)}"}
        End Try
    End Function

    ' This comes from https://learn.microsoft.com/en-us/archive/msdn-magazine/2019/march/async-programming-patterns-for-asynchronous-programming
    ' A timeout is required due to reliability concerns with the oauth connector.

    Public Shared Async Function LoginAsyncWithTimeout(ByVal provider As OAuthConfigData, ByVal cancellationToken As CancellationToken, Optional ByVal sServer As String = "localhost", Optional ByVal iPort As Integer = 30001) As Task(Of LoginResult)
        ' sServer and iPort go both to the constructor and to LoginAsync, and the provider
        ' client is built from the pair passed to LoginAsync.
        Dim o As New BaseOAuthClient(provider, sServer, iPort)
        Dim iTimeoutInSeconds As Integer = 90
        Dim loginTask = o.LoginAsync(sServer, iPort, cancellationToken)
        ' The delay shares the caller's token, so cancelling ends the wait at once. 90 seconds
        ' become 90000 milliseconds here.
        Dim completedTask = Await Task.WhenAny(loginTask, Task.Delay(iTimeoutInSeconds * 1000, cancellationToken))

        Try
            ' Check if the operation completed or timed out
            If completedTask Is loginTask Then
                ' If the login task itself ended by cancellation, awaiting it rethrows and the
                ' catch below reports it as cancelled.
                Return Await loginTask
            Else
                ' A Canceled delay means the caller's token fired. A delay that ran to
                ' completion means the 90 seconds elapsed first.
                If completedTask.Status = TaskStatus.Canceled Then
                    Return New LoginResult() With {.Success = False, .IsCancelled = True, .ErrorMessage = "OAuth login cancelled."}
                Else
                    Return New LoginResult() With {.Success = False, .ErrorMessage = "OAuth login timed out after " & iTimeoutInSeconds & " seconds"}
                End If
            End If
        Catch ex As OperationCanceledException
            Return New LoginResult() With {.Success = False, .IsCancelled = True, .ErrorMessage = "OAuth login cancelled."}
        Catch ex As Exception
            Return New LoginResult() With {.Success = False, .ErrorMessage = "OAuth login failed with error: " & GetExceptionText(ex, 25)}
        End Try
    End Function


End Class
