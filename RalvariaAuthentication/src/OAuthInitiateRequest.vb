Imports System.Runtime.Serialization

#Region "DTO Classes"
''' <summary>
''' General request structure for unified token endpoint (similar to Microsoft's /token endpoint)
''' Supports different grant types: password, refresh_token, authorization_code
''' </summary>
<DataContract>
Public Class OAuthInitiateRequest
    ''' <summary>
    ''' One request shape serves every grant type; members absent from the payload keep their
    ''' defaults, Nothing for strings and 0 for provider_id.
    ''' </summary>
    <DataMember> Public Property state As String
    <DataMember> Public Property provider_id As Integer
    <DataMember> Public Property code_verifier As String

    ' Unified token endpoint fields (Microsoft-style)
    ''' <summary>
    ''' The grant type for the token request
    ''' Supported values: "password", "refresh_token", "authorization_code"
    ''' </summary>
    <DataMember> Public Property grant_type As String          ' "password", "refresh_token", "authorization_code"
    <DataMember> Public Property username As String            ' For password grant
    <DataMember> Public Property password As String            ' For password grant
    <DataMember> Public Property client_id As String           ' Optional client ID override
    <DataMember> Public Property client_secret As String       ' Optional
    <DataMember> Public Property refresh_token As String       ' For refresh_token grant
    <DataMember> Public Property redirect_uri As String        ' The callback the client sent to the provider

End Class


#End Region
