Namespace vellaLix.Data

    ''' <summary>
    ''' A reason given for a cancelled appointment; Appointments.CancellationReasonGUID holds its
    ''' key as a plain GUID, not as a reference.
    ''' </summary>
    Public Class CancellationReason
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property CancellationReasonGUID As Guid
        ''' <summary>
        ''' Stored in column CancellationReason; the underscore keeps the property's name apart from
        ''' the class's.
        ''' </summary>
        <Persistent("CancellationReason")> Public Property CancellationReason_ As String
        Public Property CancellationReasonInactive As Boolean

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
            ''' A typed operand for criteria on the inactive flag, as in
            ''' Fields.CancellationReasonInactive = False.
            ''' </summary>
            Public ReadOnly Property CancellationReasonInactive As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("CancellationReasonInactive"))
                End Get
            End Property
        End Class
    End Class

End Namespace
