' Role permissions view: a selected RoleID, write-only roles and their RolePermissions.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IClientPermissionManagement

    Property RoleID() As Integer
    WriteOnly Property Roles() As XPCollection(Of Role)
    Property RolePermissions() As XPCollection(Of RolePermissions)
End Interface
