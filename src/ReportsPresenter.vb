' Loads every report definition into one XPO collection for the view. The unit of work is created
' in the constructor before Init, so edits made through the view and objects passed to Delete stay
' pending until Update commits them together.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class ReportsPresenter

#Region "Private Vars"
    Private _view As IReportDefinition
    Private _uOW As UnitOfWork
    Private _ReportList As XPCollection(Of ReportDefinition)
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property
#End Region

#Region "Construction"
    Public Sub New(view As IReportDefinition)
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        Init()
    End Sub
    Private Sub Init()
        ReportList = New XPCollection(Of ReportDefinition)(uOW)
        _view.ReportList = ReportList
    End Sub
#End Region

#Region "Accessors"
    Public Property ReportList() As XPCollection(Of ReportDefinition)
        Get
            Return _ReportList
        End Get
        Set(ByVal value As XPCollection(Of ReportDefinition))
            _ReportList = value
        End Set
    End Property

    Public Sub Delete(ByVal deletedRecord As ReportDefinition)
        ' Marks the definition for deletion; it stays in the database until Update.
        uOW.Delete(deletedRecord)
    End Sub

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
#End Region

End Class
