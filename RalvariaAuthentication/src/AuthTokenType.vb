''' <summary>
''' Authentication token kinds; Unknown is zero, the value of an unset field.
''' </summary>
Public Enum AuthTokenType
    Unknown = 0
    Internal = 1
    Okta = 2
    EntraID = 3
    External = 4
End Enum
