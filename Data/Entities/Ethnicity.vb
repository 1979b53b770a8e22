Namespace vellaLix.Data

    Public Class Ethnicity
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property EthnicityGUID As Guid
        ''' <summary>
        ''' The property carries a trailing underscore, while Persistent keeps the database column
        ''' named Ethnicity.
        ''' </summary>
        <Persistent("Ethnicity")> Public Property Ethnicity_ As String

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Ethnicity_ As OperandProperty
                Get
                    ' The criteria path uses the property name Ethnicity_, not the column name.
                    ' XPO maps it to the Ethnicity column.
                    Return New OperandProperty(GetNestedName("Ethnicity_"))
                End Get
            End Property
        End Class
    End Class

End Namespace
