Namespace vellaLix.Data

    ''' <summary>Permission IDs of program functions (RolePermissions.PermissionID).</summary>
    Public Enum eFunctionTerms
        ''' <summary>The item sales report over every user.</summary>
        DLItemsSalesReport = 1016
    End Enum

End Namespace
