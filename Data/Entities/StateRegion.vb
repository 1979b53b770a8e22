Namespace vellaLix.Data

    ''' <summary>
    ''' A state or region keyed by an integer the store generates; its name is in the StateRegion
    ''' column.
    ''' </summary>
    Public Class StateRegion
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property StateID As Integer
        <Persistent("StateRegion")> Public Property StateRegion_ As String
    End Class

End Namespace
