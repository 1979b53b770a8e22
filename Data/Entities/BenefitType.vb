Namespace vellaLix.Data

    Public Class BenefitType
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property BenefitTypeGUID As Guid
        ''' <summary>
        ''' Stored in column BenefitType; the underscore keeps the property's name apart from the
        ''' class's.
        ''' </summary>
        <Persistent("BenefitType")> Public Property BenefitType_ As String

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property BenefitType_ As OperandProperty
                Get
                    ' The operand names the property BenefitType_ rather than the column, because
                    ' XPO criteria use property names and map each one to its column, here
                    ' BenefitType.
                    Return New OperandProperty(GetNestedName("BenefitType_"))
                End Get
            End Property
        End Class
    End Class

End Namespace
