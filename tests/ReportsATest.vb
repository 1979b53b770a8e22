Imports vellaLix.Data

''' <summary>Base of the ReportsA tests: logs a user in with a role holding the given permissions, and logs out after the test.</summary>
Public MustInherit Class ReportsATest
    Inherits DatabaseTest
    Implements IDisposable

    Protected Shared Sub LogIn(userID As Integer, ParamArray permissionIDs As Integer())
        Dim uow = NewUow()
        Dim role As New Role(uow)
        For Each id In permissionIDs
            Dim granted As New RolePermissions(uow) With {.Role = role, .Permissions = New Permission(uow) With {.PermissionID = id}, .Permitted = True}
        Next
        uow.CommitChanges()
        Dim user As New Users(uow) With {.UserID = userID, .RoleID = role.RoleID}
        uow.CommitChanges()
        MPLicense.Config.SetRegistryValue("UserID", CStr(userID))
    End Sub

    Protected Shared Function NewClient(uow As UnitOfWork, first As String, last As String) As Client
        Return New Client(uow) With {.FirstName = first, .LastName = last, .ClientEntryTypeID = 1}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "0")
    End Sub

End Class
