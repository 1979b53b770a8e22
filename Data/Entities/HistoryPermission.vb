Namespace vellaLix.Data

    ''' <summary>Access levels of ClientAccess (the integer stored there is the key); bound by the main view.</summary>
    Public Class HistoryPermission
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key> Public Property HistoryPermissionID As Integer
    End Class

End Namespace
