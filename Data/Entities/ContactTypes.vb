Namespace vellaLix.Data

    ''' <summary>Contact kinds; the IDs are fixed (1 phone call, 2 e-mail, 3 SMS, 4 document, ...).</summary>
    Public Class ContactTypes
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' The key has no auto-generation, so the integer ID must be set before saving. The fixed
        ''' IDs in the summary rely on this.
        ''' </summary>
        <Key> Public Property ContactTypeID As Integer
        Public Property ContactType As String

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property ContactType As OperandProperty
                Get
                    ' Used to filter or sort by the kind's text rather than its ID.
                    Return New OperandProperty(GetNestedName("ContactType"))
                End Get
            End Property
            Public ReadOnly Property ContactTypeID As OperandProperty
                Get
                    ' When reached through Contacts.Fields.ContactTypes, this path becomes
                    ' ContactTypes.ContactTypeID. Criteria can then match a fixed kind, such as 3
                    ' for SMS.
                    Return New OperandProperty(GetNestedName("ContactTypeID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
