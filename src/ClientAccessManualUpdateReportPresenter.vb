' Presenter that fills an IClientAccessReport view with clients, enabled users and client-access
' records flagged for manual update, all through one shared unit of work. The constructor fills
' the pick lists, GetUserManualUpdateClientAccess replaces and reloads the access list, and
' ApplyChanges commits edits made to those records through that same unit of work.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports vellaLix.Data

Public Class ClientAccessManualUpdateReportPresenter

    Private _view As IClientAccessReport
    Private _uow As New UnitOfWork()

    Public Sub New(ByVal clientAccessReport As IClientAccessReport)
        _view = clientAccessReport
        _view.ClientList = vellaLix.Data.PermissionsManager.ClientList(False, False, False, False, True)

        ' load list of users
        _view.UsersList = New XPCollection(Of Users)(_uow, CriteriaOperator.Parse("UserEnabled = 1"), New SortProperty("UserFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub


    Public Sub GetUserManualUpdateClientAccess()
        ' When the licence setting excludes inactive clients, records of deceased clients are
        ' filtered out; otherwise every manual-update record is kept.
        If MPLicense.Config.IncludeInactiveClientsInClientList() Then
            _view.ClientAccessList = New XPCollection(Of ClientAccess)(_uow, _
                                                                       CriteriaOperator.Parse(ClientAccess.Fields.ManualUpdate.PropertyName & " = 1"), _
                                                                       New SortProperty(ClientAccess.Fields.Client.ClientFirstLastName.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
        Else
            _view.ClientAccessList = New XPCollection(Of ClientAccess)(_uow, _
                                                                       CriteriaOperator.Parse(ClientAccess.Fields.ManualUpdate.PropertyName & " = 1 AND " & ClientAccess.Fields.Client.Deceased.PropertyName & " = 0"), _
                                                                       New SortProperty(ClientAccess.Fields.Client.ClientFirstLastName.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
        End If

        ' reload data
        _view.ClientAccessList.Session.DropIdentityMap()
        ' Dropping the identity map first makes Reload read fresh values from the database instead
        ' of reusing objects already cached in the session.
        _view.ClientAccessList.Reload()
    End Sub

    Public Function GetUserRoleName(ByVal UserID As Integer) As String
        Return ""
    End Function

    Public Sub ApplyChanges()
        _uow.CommitChanges()
    End Sub

End Class
