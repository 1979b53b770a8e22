Namespace vellaLix.Data

    Public Class WaitingList
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Key(True) lets XPO assign the Guid on first save; ClientGUID is a plain Guid, not a
        ''' loaded Client reference.
        ''' </summary>
        <Key(True)> Public Property WaitingListGUID As Guid
        Public Property ClientGUID As Guid
    End Class

End Namespace
