Namespace vellaLix.Data

    ''' <summary>Permission IDs (RolePermissions.PermissionID).</summary>
    Public Enum AppPermissions
        ''' <summary>See every user's reports, not only one's own.</summary>
        UserManagement_ViewAllUserReports = 1016
    End Enum

End Namespace
