Namespace vellaLix.Data

    ''' <summary>Named by src only as a list bound to a view: the key only.</summary>
    Public Class CustomListField
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property CustomListFieldGUID As Guid
    End Class

End Namespace
