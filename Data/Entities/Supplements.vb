Namespace vellaLix.Data

    ''' <summary>
    ''' A supplement lookup row whose Guid key XPO generates.
    ''' </summary>
    Public Class Supplements
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property SupplementGUID As Guid
        Public Property SupplementDescription As String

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
            ''' This operand and the key operand below let criteria on supplements be built without
            ''' string literals; given a prefix, each one becomes a dotted path.
            ''' </summary>
            Public ReadOnly Property SupplementDescription As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("SupplementDescription"))
                End Get
            End Property
            Public ReadOnly Property SupplementGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("SupplementGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
