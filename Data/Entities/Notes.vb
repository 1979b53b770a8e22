Namespace vellaLix.Data

    ''' <summary>
    ''' A note row with a date, a public flag and the integer id of the user it is sent to.
    ''' </summary>
    Public Class Notes
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property NoteGUID As Guid
        Public Property NoteDate As Date
        Public Property IsPublic As Boolean
        Public Property SendToUserID As Integer
    End Class

End Namespace
