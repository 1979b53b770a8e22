' Backs the practitioner schedule edit form. The base controller works on the view's scheduler and
' appointment, and the practitioner list comes from vwAvailableCalendars for the view's UserID.
Imports DevExpress.XtraScheduler.UI
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class PractitionerScheduleEditPresenter
    Inherits AppointmentFormController

    Private _view As IPractitionerScheduleEditView

    Public Sub New(ByVal view As IPractitionerScheduleEditView)
        MyBase.New(view.schedular, view.apt)
        _view = view
    End Sub

    Public Function GetPractitioners() As XPView
        Return vwAvailableCalendars.GetList(_view.UserID)
    End Function
End Class
