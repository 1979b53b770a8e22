Imports vellaLix.Data

''' <summary>Arranging rows for the Rules tests: a user whose role holds the given permissions, logged in.</summary>
Friend Module RulesArrange

    Function LogIn(uow As UnitOfWork, userID As Integer, ParamArray permissionIDs As Integer()) As Users
        Dim role As New Role(uow)
        For Each id In permissionIDs
            Dim rp As New RolePermissions(uow) With {.Role = role, .Permissions = New Permission(uow) With {.PermissionID = id}, .Permitted = True}
        Next
        Dim user As New Users(uow) With {.UserID = userID, .UserFirstName = "User", .UserLastName = CStr(userID), .UserEnabled = True}
        uow.CommitChanges()
        user.RoleID = role.RoleID
        uow.CommitChanges()
        MPLicense.Config.SetRegistryValue("UserID", CStr(userID))
        Return user
    End Function

End Module
