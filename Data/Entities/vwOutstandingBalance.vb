Namespace vellaLix.Data

    ''' <summary>A row of the view vwOutstandingBalance (SELECT * ... read by position in this member order).</summary>
    <NonPersistent>
    Public Class vwOutstandingBalance
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key> Public Property ClientGUID As Guid
        Public Property Outstanding As Decimal
    End Class

End Namespace
