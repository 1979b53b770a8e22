' Presenter that loads the roles and, for the view's RoleID, the role permissions with IDs 4000 to
' 4022 inclusive, and lets the view commit, drop or check pending edits on them.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports vellaLix.Data

Public Class ClientPermissionManagementPresenter

    Private uow As UnitOfWork
    Private view As IClientPermissionManagement

    Public Sub New(ByVal _view As IClientPermissionManagement)
        view = _view
        Init()
    End Sub

    Private Sub Init()
        Dim uow As New UnitOfWork
        view.Roles = New XPCollection(Of Role)(uow)
        LoadRolePermissions()
    End Sub

    ''' <summary>
    ''' Each call makes a new unit of work, so edits pending in the previous one are left behind and
    ''' Update, DiscardChanges and HasChanges act only on the latest.
    ''' </summary>
    Public Sub LoadRolePermissions()
        uow = New UnitOfWork
        view.RolePermissions = New XPCollection(Of RolePermissions)(uow, CriteriaOperator.Parse(RolePermissions.Fields.Role.RoleID.PropertyName & " = ? AND " & RolePermissions.Fields.Permissions.PermissionID.PropertyName & " >= ? AND " & RolePermissions.Fields.Permissions.PermissionID.PropertyName & " <= ?", view.RoleID, 4000, 4022))
    End Sub

    Public Sub Update()
        uow.CommitChanges()
    End Sub

    Public Sub DiscardChanges()
        uow.DropChanges()
    End Sub

    Public Function HasChanges() As Boolean
        Return uow.GetObjectsToSave.Count > 0
    End Function


End Class
