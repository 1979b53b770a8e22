Imports vellaLix.Data
Imports DevExpress.Xpo

Public Class SnippetsPresenter

	Private _view As ISnippets
	Private _uOW As UnitOfWork

	Public Property uOW() As UnitOfWork
		Get
			Return _uOW
		End Get
		Set(value As UnitOfWork)
			_uOW = value
		End Set
	End Property

	Public Sub New(view As ISnippets)

		_view = view
		Init()

	End Sub

	''' <summary>
	''' Both collections share one unit, so Update commits them together.
	''' </summary>
	Private Sub Init()

		uOW = New UnitOfWork(XpoDefault.DataLayer)
		_view.SnippetsList() = New XPCollection(Of Snippets)(uOW)
		_view.SnippetCategoryList = New XPCollection(Of SnippetCategory)(uOW)

		For Each Snippet As Snippets In _view.SnippetsList
			' A snippet that has only plain text gets it copied into SnippetRichText, and the copy
			' stays pending until Update commits it.
			If Snippet.SnippetRichText Is Nothing AndAlso Snippet.SnippetText IsNot Nothing Then
				Snippet.SnippetRichText = Snippet.SnippetText
			End If
		Next

	End Sub
	Public Sub Update()
		uOW.CommitChanges()
	End Sub
End Class
