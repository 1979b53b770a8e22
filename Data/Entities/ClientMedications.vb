Namespace vellaLix.Data

    Public Class ClientMedications
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ClientMedicationGUID As Guid
        <Persistent("ClientGUID"), Association("Client-ClientMedications")> Public Property Client As Client
        ''' <summary>
        ''' A one-way reference with no Association attribute. The medication's key is saved in the
        ''' MedicationGUID column, while the property keeps the plural name Medications.
        ''' </summary>
        <Persistent("MedicationGUID")> Public Property Medications As Medications
        Public Property MedicationCurrent As Boolean
        Public Property MedicationPast As Boolean
        ''' <summary>
        ''' This is a non-nullable Date, so an unset value holds Date's default rather than Nothing.
        ''' </summary>
        Public Property MedicationPastDate As Date

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Medications As Medications.FieldsClass
                Get
                    ' The path is the property name Medications, not the column name. Members of
                    ' the returned class become Medications followed by a dot and the member's
                    ' name.
                    Return New Medications.FieldsClass(GetNestedName("Medications"))
                End Get
            End Property
        End Class
    End Class

End Namespace
