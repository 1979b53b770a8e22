Namespace vellaLix.Data

    ''' <summary>
    ''' A medical condition lookup row whose Guid key XPO generates, with one description field.
    ''' </summary>
    Public Class MedicalConditions
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property MedicalConditionGUID As Guid
        Public Property MedicalConditionDescription As String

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
            ''' These operands build criteria on the description or the key without string literals;
            ''' given a prefix by a parent FieldsClass, each one becomes a dotted path.
            ''' </summary>
            Public ReadOnly Property MedicalConditionDescription As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("MedicalConditionDescription"))
                End Get
            End Property
            Public ReadOnly Property MedicalConditionGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("MedicalConditionGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
