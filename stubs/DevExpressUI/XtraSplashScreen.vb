' Stand-in for DevExpress.XtraSplashScreen.SplashScreenManager: our own plain code, not the library.

Namespace DevExpress.XtraSplashScreen

    ''' <summary>
    ''' Manager of the splash form being shown. Nothing in this library shows a splash form, so
    ''' there is never a current manager: Default is Nothing.
    ''' </summary>
    Public NotInheritable Class SplashScreenManager

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property [Default] As SplashScreenManager
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property IsSplashFormVisible As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Closes the splash form; with none open, throws only when asked to.</summary>
        Public Shared Sub CloseForm(throwExceptionIfAlreadyClosed As Boolean)
            If throwExceptionIfAlreadyClosed Then
                Throw New InvalidOperationException("No splash form is open.")
            End If
        End Sub

    End Class

End Namespace
