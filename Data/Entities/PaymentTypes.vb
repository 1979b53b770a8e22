Namespace vellaLix.Data

    ''' <summary>
    ''' A payment method row with Enabled and Refundable flags and a Guid key that XPO generates.
    ''' </summary>
    Public Class PaymentTypes
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property PaymentTypeGUID As Guid
        Public Property PaymentType As String
        Public Property Enabled As Boolean
        Public Property Refundable As Boolean

        ''' <summary>
        ''' One shared instance with no prefix, so its operands name properties of this class
        ''' directly.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Criteria such as enabled-only or refundable-only lists can be built from these
            ''' operands rather than from the strings "Enabled" and "Refundable".
            ''' </summary>
            Public ReadOnly Property Enabled As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Enabled"))
                End Get
            End Property
            Public ReadOnly Property PaymentType As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("PaymentType"))
                End Get
            End Property
            Public ReadOnly Property Refundable As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Refundable"))
                End Get
            End Property
        End Class
    End Class

End Namespace
