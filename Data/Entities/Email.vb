Namespace vellaLix.Data

    Public Class Email
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property EmailGUID As Guid
        ''' <summary>
        ''' The client's key is stored as ClientGUID, and this end of the association must match the
        ''' name on Client's e-mail collection.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-Emails")> Public Property Client As Client
        Public Property EmailAddress As String
        ''' <summary>
        ''' Nothing in this class limits the flag to one address per client.
        ''' </summary>
        Public Property PrimaryEmail As Boolean

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Client As OperandProperty
                Get
                    ' An OperandProperty, so criteria compare the client reference itself, for
                    ' example against one client object, but cannot reach its members.
                    Return New OperandProperty(GetNestedName("Client"))
                End Get
            End Property
        End Class
    End Class

End Namespace
