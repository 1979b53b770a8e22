Namespace vellaLix.Data

    ''' <summary>
    ''' One user's access to one client: the row links a Client to a Users record and holds four
    ''' integer values (Consultations, History, Demographics and Documents) plus the
    ''' PrimaryPractitioner and ManualUpdate flags.
    ''' </summary>
    Public Class ClientAccess
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ClientAccessGUID As Guid
        ''' <summary>
        ''' Pairs with Client.ClientAccess, so XPO keeps that collection in step when Client is set;
        ''' the client's key is saved in column ClientGUID.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-ClientAccess")> Public Property Client As Client
        ''' <summary>
        ''' A plain reference without an association, saved as the user's key in column UserID.
        ''' </summary>
        <Persistent("UserID")> Public Property User As Users
        Public Property PrimaryPractitioner As Boolean
        Public Property ManualUpdate As Boolean
        Public Property Consultations As Integer
        Public Property History As Integer
        Public Property Demographics As Integer
        Public Property Documents As Integer

        ''' <summary>
        ''' A shared field set for criteria on these rows; Client and User return nested sets, so
        ''' Fields.Client.ClientGUID gives the path "Client.ClientGUID" and Fields.User builds paths
        ''' under "User.".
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
            Public ReadOnly Property Client As Client.FieldsClass
                Get
                    Return New Client.FieldsClass(GetNestedName("Client"))
                End Get
            End Property
            ''' <summary>
            ''' These are Integer operands, so criteria can compare the values numerically, as in
            ''' Fields.Consultations &gt; 0.
            ''' </summary>
            Public ReadOnly Property Consultations As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Consultations"))
                End Get
            End Property
            Public ReadOnly Property Demographics As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Demographics"))
                End Get
            End Property
            Public ReadOnly Property Documents As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Documents"))
                End Get
            End Property
            Public ReadOnly Property History As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("History"))
                End Get
            End Property
            Public ReadOnly Property ManualUpdate As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ManualUpdate"))
                End Get
            End Property
            Public ReadOnly Property PrimaryPractitioner As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("PrimaryPractitioner"))
                End Get
            End Property
            Public ReadOnly Property User As Users.FieldsClass
                Get
                    Return New Users.FieldsClass(GetNestedName("User"))
                End Get
            End Property
        End Class
    End Class

End Namespace
