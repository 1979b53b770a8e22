Namespace vellaLix.Data

    ''' <summary>
    ''' GeneralLedger.InvoiceStatus values and their names. Statuses below 5 are live: 1 unpaid (payment due),
    ''' 2 part paid, 3 paid, 4 quote issued; 5 deleted (or voided), 6 voided. The SQL in src/ leaves 5 and 6 out of balances.
    ''' </summary>
    Public Class InvoiceStatus
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Const Unpaid As Integer = 1
        Public Const [Partial] As Integer = 2
        Public Const Paid As Integer = 3
        ''' <summary>Fully settled by a credit: the same status as Paid.</summary>
        Public Const Finalised As Integer = 3
        Public Const Deleted As Integer = 5

        <Key> Public Property ID As Integer
        Public Property Status As String
        Public Property Enabled As Boolean

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Enabled As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Enabled"))
                End Get
            End Property
        End Class
    End Class

End Namespace
