''' <summary>
''' Keeps the documents options view it is given and defines no other behaviour.
''' </summary>
Public Class Options_DocumentsPresenter
    Private _view As IOptions_Documents

    Public Sub New(view As IOptions_Documents)
        _view = view
    End Sub

End Class
