''' <summary>
''' Hash method choices; SHA1 is zero, so it is the default.
''' </summary>
Public Enum eXPEEncryptionMethod
    SHA1
    bcrypt
End Enum
