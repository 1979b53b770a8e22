Namespace vellaLix.Data

    Public Class Audit
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' An Integer key that XPO generates when the row is inserted.
        ''' </summary>
        <Key(True)> Public Property AuditID As Integer
        Public Property UserID As Integer
        Public Property AuditDate As Date
        Public Property Action As Action
        Public Property AuditedRecord As String
        Public Property RecordKey As String
        Public Property Client As Client
        ''' <summary>The client's key, stored from Client for the archive query. Setting it does nothing.</summary>
        Public Property AuditClientGUID As Guid
            Get
                ' The getter alone decides the value: XPO saves it from Client, and on load the
                ' empty setter drops the stored column, so a row with no client stores Guid.Empty.
                Return If(Client Is Nothing, Guid.Empty, Client.ClientGUID)
            End Get
            Set(value As Guid)
            End Set
        End Property
    End Class

End Namespace
