' Writes edited call notes onto an existing contact record, looked up by the call's GUID, and
' commits that change in one unit of work.
Imports vellaLix.Data
Imports DevExpress.Xpo
Public Class ClientPhoneCallEditPresenter

    Private _view As IClientPhoneCallEdit

    Public Sub New(view As IClientPhoneCallEdit)
        _view = view
    End Sub

    Public Sub SaveCall()
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim contact As Contacts = uow.GetObjectByKey(Of vellaLix.Data.Contacts)(_view.PhoneCall.PhoneCallGUID)
            contact.MessageDetail = _view.PhoneCall.CallNotes
            uow.CommitChanges()
        End Using
    End Sub

End Class
