''' <summary>
''' Login contract: it exchanges the password and authenticated flag, supplies a security key, and
''' changes or resets passwords.
''' </summary>
Public Interface ILogin

    Property Password() As String
    Property Authenticated() As Boolean
    ReadOnly Property SecurityKey() As String
    Function ChangePassword() As String
    Enum ResetType
        System
        User
    End Enum
    ''' <summary>
    ''' Reset is driven by the nested ResetType, System or User, for a given Data.Users record; the
    ''' password argument is optional.
    ''' </summary>
    Sub ResetPassword(ByVal _ResetType As ResetType, ByVal User As Data.Users, Optional ByVal _strPassword As String = "")
End Interface
