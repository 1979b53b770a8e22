Namespace vellaLix.Data

    ''' <summary>
    ''' A scheduler status, looked up by its integer Id; Fields.Inactive gives criteria a typed
    ''' operand on the Inactive column, as in Fields.Inactive = False.
    ''' </summary>
    Public Class AppointmentStatus
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Key(True) on an Integer leaves XPO to generate the value when the row is inserted.
        ''' </summary>
        <Key(True)> Public Property Id As Integer
        Public Property DisplayName As String
        Public Property Inactive As Boolean
        ''' <summary>The status colour on the scheduler, as an ARGB integer.</summary>
        Public Property Color As Integer

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Inactive As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Inactive"))
                End Get
            End Property
        End Class
    End Class

End Namespace
