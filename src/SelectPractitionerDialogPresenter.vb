' Has no state or behaviour: the constructor accepts a dialog view and ignores it.
Imports vellaLix.Data
Public Class SelectPractitionerDialogPresenter

#Region "Construction"
    Public Sub New(_view As ISelectPractitionerDialog)

    End Sub
#End Region

End Class
