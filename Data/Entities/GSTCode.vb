Namespace vellaLix.Data

    ''' <summary>Named by src only as a list bound to a view: the key (Items.GSTCodeGUID holds it) only.</summary>
    Public Class GSTCode
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property GSTCodeGUID As Guid
    End Class

End Namespace
