''' <summary>
''' Keeps a reference to its maintenance view and does nothing else.
''' </summary>
Public Class BaseMaintenancePresenter
    Private _view As IBaseMaintenance

    Public Sub New(ByVal view As IBaseMaintenance)
        _view = view
    End Sub
End Class
