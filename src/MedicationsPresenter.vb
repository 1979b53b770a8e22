' Loads every Medications record into one XPCollection on a new UnitOfWork and gives it to the
' view. Update commits the edits the view made to that collection.
Imports DevExpress.Xpo

Public Class MedicationsPresenter
    Dim _view As IMedications

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IMedications)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        ' The backing field is set directly here, and the same object goes to the view, so the
        ' presenter and the view share one collection.
        _MedicationsList = New XPCollection(Of Data.Medications)(uOW)
        _view.MedicationsList = _MedicationsList
    End Sub

    Private _MedicationsList As XPCollection(Of Data.Medications)
    Public Property MedicationsList() As XPCollection(Of Data.Medications)
        Get
            Return _MedicationsList
        End Get
        Set(ByVal value As XPCollection(Of Data.Medications))
            _MedicationsList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class
