Imports vellaLix.Data

''' <summary>Base of the ReportsA tests: logs a user in with a role holding the given permissions, and logs out after the test.</summary>
Public MustInherit Class ReportsATest
    Inherits DatabaseTest
    Implements IDisposable

    Protected Shared Sub LogIn(userID As Integer, ParamArray permissionIDs As Integer())
        RulesArrange.LogIn(NewUow(), userID, permissionIDs)
    End Sub

    Protected Shared Function NewClient(uow As UnitOfWork, first As String, last As String) As Client
        Return New Client(uow) With {.FirstName = first, .LastName = last, .ClientEntryTypeID = 1}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "0")
    End Sub

End Class
