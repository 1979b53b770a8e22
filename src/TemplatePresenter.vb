Imports System
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class TemplatePresenter

	Private _view As ITemplates
	Private _templateList As XPCollection(Of Templates)
	Private _contactTypesList As XPCollection(Of ContactTypes)
	''' <summary>
	''' One unit is created in the constructor and shared by both lists, so SaveTemplates commits
	''' edits made to either.
	''' </summary>
	Private Property UOW As UnitOfWork

	Public Sub New(view As ITemplates)

		_view = view
		UOW = New UnitOfWork(XpoDefault.DataLayer)
		Init()

	End Sub

	Private Sub Init()
		GetTemplates()
		GetContactTypes()
	End Sub

	Private Sub GetTemplates()

		' Loads only templates of the view's message type; the first one becomes the current
		' template, or Nothing when none exist.
		_templateList = New XPCollection(Of Templates)(UOW, CriteriaOperator.Parse("ContactTypeID = " & CInt(_view.MessageType)))
		_view.TemplateList() = _templateList
		_view.Template() = If(_templateList.Count > 0, _templateList(0), Nothing)

	End Sub
	Private Sub GetContactTypes()

		_contactTypesList = New XPCollection(Of ContactTypes)(UOW)
		_view.ContactTypeList() = _contactTypesList

	End Sub


	Public Sub SaveTemplates()
		UOW.CommitChanges()
	End Sub

	''' <summary>
	''' When the current template is marked as default, clears the default flag on the other loaded
	''' templates of the same contact type. This leaves ReminderPresenter.GetTemplate, which takes
	''' the first default, with a single candidate. Changes stay pending until SaveTemplates, and
	''' the view's Template must not be Nothing.
	''' </summary>
	Public Sub CheckDefaults()
		If (_view.Template.DefaultTemplate) Then
			For Each template As Templates In _templateList
				If template IsNot _view.Template AndAlso template.ContactTypeID = _view.Template.ContactTypeID Then
					template.DefaultTemplate = False
				End If
			Next
		End If
	End Sub

	Public Property TemplateList() As XPCollection(Of Templates)
		Get
			Return _templateList
		End Get
		Set(value As XPCollection(Of Templates))
			_templateList = value
		End Set
	End Property


End Class
