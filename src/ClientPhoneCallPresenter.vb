' Records a new phone-call contact for the client chosen in the view. The client list is loaded at
' construction, and SaveCall creates a Contacts record stamped with today's date and the current
' time, fills in notes and elapsed time, and commits it in one unit of work.
Imports vellaLix.Data
Imports DevExpress.Xpo
Public Class ClientPhoneCallPresenter

    Private _view As IClientPhoneCall

    Public Sub New(view As IClientPhoneCall)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _view.ClientList = PermissionsManager.ClientList(False, False, False, False, False)
    End Sub


    Public Sub SaveCall()
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim contact As Contacts = New Contacts(uow)
            contact.Client = uow.GetObjectByKey(Of Client)(_view.PhoneCall.ClientGUID)
            contact.ContactDate = Today()
            contact.ContactTime = System.DateTime.Now
            contact.ContactTypes = uow.GetObjectByKey(Of ContactTypes)(1)
            If _view.PhoneCall.CallNotes Is Nothing Then
                contact.MessageDetail = "Phone Call"
            Else
                contact.MessageDetail = _view.PhoneCall.CallNotes
            End If
            Dim myElapsed As TimeSpan = TimeSpan.FromSeconds(_view.PhoneCall.TimeElapsed)
            ' The result is H:M:S without zero padding, so 3725 seconds gives "1:2:5"; whole days
            ' are dropped because only Hours is read.
            contact.TimeElapsed = myElapsed.Hours.ToString + ":" + myElapsed.Minutes.ToString + ":" + myElapsed.Seconds.ToString
            contact = Nothing
            uow.CommitChanges()
        End Using
    End Sub

End Class
