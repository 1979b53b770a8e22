''' <summary>
''' Loads the account items data once, at construction, and hands it to the view.
''' </summary>
Public Class AccountItemPresenter

    Private _view As IAccountItems

    Public Sub New(ByVal view As IAccountItems)
        _view = view

        Init()
    End Sub


    Private Sub Init()
        _view.AccountItemsList = Data.vwAccountItems.GetData()
    End Sub

End Class
