Namespace vellaLix.Data

    Public Class Contacts
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ContactGUID As Guid
        ''' <summary>
        ''' A plain reference with no Association, stored as ClientGUID. Contacts are found by
        ''' querying Fields.Client rather than through a paired collection.
        ''' </summary>
        <Persistent("ClientGUID")> Public Property Client As Client
        ''' <summary>
        ''' Stored as the ContactTypes integer key in the ContactTypeID column. For example, an
        ''' e-mail contact holds 2.
        ''' </summary>
        <Persistent("ContactTypeID")> Public Property ContactTypes As ContactTypes
        Public Property ContactDate As Date
        Public Property ContactTime As Date
        ''' <summary>
        ''' Unlimited size keeps long message text from being cut to XPO's default string length.
        ''' </summary>
        <Size(SizeAttribute.Unlimited)> Public Property MessageDetail As String
        Public Property TimeElapsed As String
        Public Property DocumentLocation As String
        ''' <summary>
        ''' Along with the owner, SMS and media fields, this is a plain column with no reference to
        ''' another row.
        ''' </summary>
        Public Property CRC As String
        Public Property OwnerID As Integer
        Public Property ReminderAppointmentDate As Date
        Public Property SMSMsgID As String
        Public Property SMSSessionID As String
        Public Property SMSProvider As String
        Public Property SMSResult As SMSResultCode
        Public Property MessageMediaId As Integer

        ''' <summary>
        ''' The Fields paths below let queries filter contacts by client, date, kind, owner,
        ''' reminder date or SMS message ID.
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
                    ' This returns Client.FieldsClass, so criteria can reach the client's own
                    ' members, each under the path Client followed by a dot.
                    Return New Client.FieldsClass(GetNestedName("Client"))
                End Get
            End Property
            Public ReadOnly Property ContactDate As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ContactDate"))
                End Get
            End Property
            Public ReadOnly Property ContactTypes As ContactTypes.FieldsClass
                Get
                    ' This gives the path ContactTypes, whose members extend it as, for example,
                    ' ContactTypes.ContactTypeID.
                    Return New ContactTypes.FieldsClass(GetNestedName("ContactTypes"))
                End Get
            End Property
            Public ReadOnly Property OwnerID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("OwnerID"))
                End Get
            End Property
            Public ReadOnly Property ReminderAppointmentDate As OperandProperty
                Get
                    ' As a non-nullable Date, a contact with no reminder holds Date's default, and
                    ' criteria on this path compare against that value.
                    Return New OperandProperty(GetNestedName("ReminderAppointmentDate"))
                End Get
            End Property
            Public ReadOnly Property SMSMsgID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("SMSMsgID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
