Namespace vellaLix.Data

    Public Class ClientMedicalConditions
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ClientMedicalConditionGUID As Guid
        <Persistent("ClientGUID"), Association("Client-ClientMedicalConditions")> Public Property Client As Client
        ''' <summary>
        ''' A one-way reference with no Association attribute. The condition's key is stored in the
        ''' MedicalConditionGUID column.
        ''' </summary>
        <Persistent("MedicalConditionGUID")> Public Property MedicalCondition As MedicalConditions
        Public Property MedicalConditionCurrent As Boolean
        Public Property MedicalConditionPast As Boolean
        ''' <summary>
        ''' This is a non-nullable Date, so it cannot hold Nothing. A row with no past date keeps
        ''' Date's default value.
        ''' </summary>
        Public Property MedicalConditionPastDate As Date

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property MedicalCondition As MedicalConditions.FieldsClass
                Get
                    ' GetNestedName prefixes the current path. From the shared Fields this yields
                    ' the path MedicalCondition, and each member of the returned class extends it
                    ' with a dot, so criteria can reach into the linked condition.
                    Return New MedicalConditions.FieldsClass(GetNestedName("MedicalCondition"))
                End Get
            End Property
        End Class
    End Class

End Namespace
