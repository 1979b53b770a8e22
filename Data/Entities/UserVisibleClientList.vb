Namespace vellaLix.Data

    ''' <summary>A client the current user may see (PermissionsManager.ClientList), read by position in this member order.</summary>
    <NonPersistent>
    Public Class UserVisibleClientList
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key> Public Property ClientGUID As Guid
        Public Property ClientFirstLastName As String
    End Class

End Namespace
