''' <summary>
''' LoginResult.Status values outside the session states: Okay for an accepted request,
''' Re_Authenticate when the client must start the login again. Both end the client's polling.
''' </summary>
Public Enum ResponseStatus
    Okay = 200
    Re_Authenticate = 401
End Enum
