Namespace vellaLix.Data

    ''' <summary>Permission IDs (RolePermissions.PermissionID).</summary>
    Public Enum PermissionCodes
        ''' <summary>Every client's details, whatever the user's client access.</summary>
        AllClients = 4000
    End Enum

End Namespace
