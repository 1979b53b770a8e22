''' <summary>
''' Presenter that builds a document saver from the view's log path, fills the view's client list,
''' and passes the view's document to that saver on save.
''' </summary>
Public Class ClientDocumentAddPresenter
    Private _clientDocSave As ClientDocumentSave
    Private _view As IClientDocumentAdd

    Public Sub New(view As IClientDocumentAdd, UserID As Integer)
        _view = view
        ' Init reads the view, so it must run after _view is set.
        Init()
    End Sub

    Private Sub Init()
        _clientDocSave = New ClientDocumentSave(_view.DocumentLogPath, False)
        _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, False, False)
    End Sub

    Public Function SaveDocument() As String
        Return _clientDocSave.SaveDocumentProcess(_view.Document)

    End Function

End Class
