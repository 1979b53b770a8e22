Namespace vellaLix.Data

    ''' <summary>
    ''' A medication lookup row whose Guid key XPO generates.
    ''' </summary>
    Public Class Medications
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property MedicationGUID As Guid
        Public Property Medication As String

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
            ''' This operand and the key operand below let criteria on medications be built without
            ''' string literals; given a prefix, each one becomes a dotted path.
            ''' </summary>
            Public ReadOnly Property Medication As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Medication"))
                End Get
            End Property
            Public ReadOnly Property MedicationGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("MedicationGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
