''' <summary>
''' OAuth session states; NotFound sits below zero, so a default value reads Waiting.
''' </summary>
Public Enum OAuthSessionStatus
    NotFound = -1
    Waiting = 0
    CodeReceived = 1
    Approved = 2
    Rejected = 3
    Expired = 4
End Enum
