Namespace vellaLix.Data

    ''' <summary>Permission IDs (RolePermissions.PermissionID).</summary>
    Public Enum Permissions
        ''' <summary>Every client's details, whatever the user's client access.</summary>
        SeeAll = 4000
    End Enum

End Namespace
