''' <summary>
''' Checks a login by comparing the user's stored UserPassword with the result of
''' MPLicense.Config.Encrypt on the typed password. On a match for a user flagged
''' MustChangePasswordAtLogin, it asks the view for a new password until a non-empty string is
''' returned, then reports success.
''' </summary>
<Serializable()> _
Public Class LoginPresenter

Private _view As ILogin
    Public Sub New(ByVal view As ILogin)
        _view = view
    End Sub

    Public Function Authenticate(ByVal User As Data.Users, ByVal Password As String) As Boolean
        Return IsAuthenticated(User, Password)
    End Function

    Private Function IsAuthenticated(ByVal User As Data.Users, ByVal Password As String) As Boolean

        If User.UserPassword = MPLicense.Config.Encrypt(Password, True) Then

            If User.MustChangePasswordAtLogin Then
                Dim NewPassword As String = String.Empty

                While NewPassword = String.Empty
                    NewPassword = GetUserPassword()
                End While

            End If
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetUserPassword() As String
        Return _view.ChangePassword()
    End Function


End Class
