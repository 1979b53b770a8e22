Namespace vellaLix.Data

    Public Class ClientHistory
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ClientHistoryGUID As Guid
        ''' <summary>
        ''' Stored in the ClientGUID column. The association name must match the one on Client's
        ''' collection of history rows, or XPO cannot pair the two ends.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-ClientHistory")> Public Property Client As Client
    End Class

End Namespace
