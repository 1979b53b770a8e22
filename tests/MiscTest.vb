Imports vellaLix.Data

''' <summary>Base of the Misc tests: logs a user in with a role holding the given permissions, and logs out after the test.</summary>
Public MustInherit Class MiscTest
    Inherits DatabaseTest
    Implements IDisposable

    ''' <summary>
    ''' Logs in through RulesArrange with a role holding the given permissions, gives the user fixed
    ''' names and commits. This puts the user in the database before any presenter queries it.
    ''' </summary>
    Protected Shared Function LogIn(userID As Integer, ParamArray permissionIDs As Integer()) As Users
        Dim uow = NewUow()
        Dim user = RulesArrange.LogIn(uow, userID, permissionIDs)
        user.UserFirstName = "Pat"
        user.UserLastName = "Doe"
        uow.CommitChanges()
        Return user
    End Function

    Protected Shared Function Person(uow As UnitOfWork, first As String) As Client
        ' Creates an uncommitted client. The caller commits it with its own unit of work.
        Return New Client(uow) With {.FirstName = first, .LastName = "Lee", .ClientEntryTypeID = 1}
    End Function

    ''' <summary>
    ''' Returns the named column's values in row order, so a whole DataTable column can be compared
    ''' in one assert.
    ''' </summary>
    Protected Shared Function Column(table As DataTable, name As String) As Object()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) r(name)).ToArray()
    End Function

    ''' <summary>
    ''' Adds an access row for the client and user with the given consultation and demographics
    ''' levels. It is not committed here, so the caller must commit the unit of work.
    ''' </summary>
    Protected Shared Sub Access(uow As UnitOfWork, client As Client, userID As Integer, consultations As Integer, Optional demographics As Integer = 0)
        Dim a As New ClientAccess(uow) With {.Client = client, .User = uow.GetObjectByKey(Of Users)(userID), .Consultations = consultations, .Demographics = demographics}
    End Sub

    ''' <summary>
    ''' xUnit disposes the test class after each test, so storing UserID 0 logs the user out before
    ''' the next test starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "0")
    End Sub

End Class
