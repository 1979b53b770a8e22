' Holds the practitioner schedule list and the unit of work that tracks its changes. The view
' edits the list, and UpdateSchedule commits those changes.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class PractitionerSchedulePresenter
    Private _uowPractitionerSchedule As UnitOfWork
    Private _view As IPractitionerSchedule
    Private _scheduleList As DevExpress.Xpo.XPCollection(Of PractitionerSchedule)

    Public Sub New(ByVal view As IPractitionerSchedule)
        _view = view
        Init()
    End Sub

    Private Sub Init()

        GetSchedules()

    End Sub

    Public Sub UpdateSchedule()

        _uowPractitionerSchedule.CommitChanges()

    End Sub

    Public Sub GetSchedules()

        ' Each call starts a fresh unit of work, so any uncommitted edits in the previous one are
        ' dropped.
        _uowPractitionerSchedule = New UnitOfWork(XpoDefault.DataLayer)

        _scheduleList = New DevExpress.Xpo.XPCollection(Of PractitionerSchedule)(_uowPractitionerSchedule)
        ' Removing a row marks its object for deletion on the next commit.
        _scheduleList.DeleteObjectOnRemove = True

        _view.ScheduleList = _scheduleList

    End Sub

    Public ReadOnly Property PractitionerList As XPView
        Get
            Return _view.Practitioners
        End Get
    End Property

    Public ReadOnly Property Session As UnitOfWork
        Get
            Return _uowPractitionerSchedule
        End Get
    End Property

End Class
