Namespace vellaLix.Data

    ''' <summary>
    ''' A client's referral from one referrer for one reason, with its date, free-text details,
    ''' limits in months and visits, and external reference numbers; appointments made under it are
    ''' linked back through an association.
    ''' </summary>
    Public Class Referral
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ReferralGUID As Guid
        ''' <summary>
        ''' Stored in the ClientGUID column; this pairs with the Client-Referrals collection on
        ''' Client.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-Referrals")> Public Property Client As Client
        ''' <summary>
        ''' The property named Referrers (plural, like its class) holds one referrer, stored in the
        ''' ReferrerGUID column.
        ''' </summary>
        <Persistent("ReferrerGUID")> Public Property Referrers As Referrers
        <Persistent("ReferralReasonGUID")> Public Property ReferralReason As ReferralReason
        Public Property ReferralDate As Date
        ''' <summary>
        ''' Unlimited size maps to a large text column, so details are not cut to XPO's default
        ''' string length.
        ''' </summary>
        <Size(SizeAttribute.Unlimited)> Public Property ReferralDetails As String
        Public Property ReferralDurationMonths As Integer
        Public Property ReferralDurationNoOfVisits As Integer
        Public Property IsCurrentReferral As Boolean
        Public Property EAPReferralNumber As String
        Public Property EAPReferralQtyUsed As Integer
        Public Property ReferralATAPSNo As String
        Public Property ReferralOrderNo As String
        ''' <summary>
        ''' This is the other side of the Referral-Appointments association; the string must equal
        ''' the property name for GetCollection to find it.
        ''' </summary>
        <Association("Referral-Appointments")> Public ReadOnly Property Appointments As XPCollection(Of Appointments)
            Get
                Return GetCollection(Of Appointments)("Appointments")
            End Get
        End Property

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
            ''' These are operands for the three references; for example, a client's referrals can
            ''' be filtered by Fields.Client.
            ''' </summary>
            Public ReadOnly Property Client As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Client"))
                End Get
            End Property
            Public ReadOnly Property ReferralReason As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ReferralReason"))
                End Get
            End Property
            Public ReadOnly Property Referrers As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Referrers"))
                End Get
            End Property
        End Class
    End Class

End Namespace
