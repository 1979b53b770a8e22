' Presenter that shows, in an IClientAccessReport view, the client-access records of one user
' sorted by client name, loaded through a unit of work that ApplyChanges later commits. The
' constructor fills the client list; GetUserClientAccess swaps in a new access list for the given
' user ID, and edits to it are saved only when ApplyChanges runs.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports vellaLix.Data

Public Class ClientAccessReportPresenter

    Private _view As IClientAccessReport
    Private _uow As New UnitOfWork()

    Public Sub New(ByVal clientAccessReport As IClientAccessReport)
        _view = clientAccessReport
        _view.ClientList = vellaLix.Data.PermissionsManager.ClientList(False, False, False, False, True)
    End Sub


    Public Sub GetUserClientAccess(ByVal UserID As Integer)
        ' UserID is bound to the ? placeholder as a parameter; deceased clients are dropped unless
        ' the licence setting includes inactive ones.
        If MPLicense.Config.IncludeInactiveClientsInClientList() Then
            _view.ClientAccessList = New XPCollection(Of ClientAccess)(_uow, _
                                                                       CriteriaOperator.Parse(ClientAccess.Fields.User.UserID.PropertyName & " = ?", UserID), _
                                                                       New SortProperty(ClientAccess.Fields.Client.ClientFirstLastName.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
        Else
            _view.ClientAccessList = New XPCollection(Of ClientAccess)(_uow, _
                                                                       CriteriaOperator.Parse(ClientAccess.Fields.User.UserID.PropertyName & " = ? AND " & ClientAccess.Fields.Client.Deceased.PropertyName & " = 0", UserID), _
                                                                       New SortProperty(ClientAccess.Fields.Client.ClientFirstLastName.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
        End If


    End Sub

    Public Function GetUserRoleName(ByVal UserID As Integer) As String
        Return ""
    End Function


    Public Sub ApplyChanges()
        _uow.CommitChanges()
    End Sub

End Class
