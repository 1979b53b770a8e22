Namespace vellaLix.Data

    ''' <summary>
    ''' A referrer, with name, organisation, contact details, provider and ATAPS codes, a referral
    ''' source and secure-messaging settings; related rows are held as bare Guids rather than XPO
    ''' references.
    ''' </summary>
    Public Class Referrers
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ReferrerGUID As Guid
        ''' <summary>
        ''' This is a bare Guid, like ReferrerPostcodeGUID and ReferralSourceGUID below, so XPO does
        ''' not load the related rows.
        ''' </summary>
        Public Property ReferrerTitleGUID As Guid
        Public Property ReferrerFirstName As String
        Public Property ReferrerLastName As String
        ''' <summary>First and last name; stored so that criteria and sorting can use it. Setting it does nothing.</summary>
        Public Property ReferrerFullName As String
            Get
                ' VB concatenation treats Nothing as an empty string. So first name "Jo" with last
                ' name Nothing gives "Jo ", trimmed to "Jo", and both Nothing gives "". The column
                ' is written from the two names whenever the object is saved.
                Return Trim(ReferrerFirstName & " " & ReferrerLastName)
            End Get
            Set(value As String)
            End Set
        End Property
        Public Property ReferrerOrganisation As String
        Public Property ReferrerAddressLine1 As String
        Public Property ReferrerAddressLine2 As String
        Public Property ReferrerPostcodeGUID As Guid
        Public Property ReferrerPhone1 As String
        Public Property ReferrerPhone2 As String
        Public Property ReferrerFax As String
        Public Property ReferrerEmail As String
        Public Property ReferrerProviderID As String
        Public Property ReferrerATAPSCode As String
        Public Property ReferrerATAPSType As String
        Public Property ReferrerCreated As Date
        Public Property ReferralSourceGUID As Guid
        ''' <summary>ApplicationEnums.SecureMessagingProvider value, as text (ArgusUpdater compares it with "2").</summary>
        Public Property ReferrerSecureMessagingProvider As String
        ''' <summary>
        ''' Held separately from ReferrerEmail.
        ''' </summary>
        Public Property ArgusEmailAddress As String

        ''' <summary>
        ''' One shared instance without a prefix, so names resolve on Referrers itself.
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
            ''' <summary>
            ''' These operands let criteria filter by source, search or sort by full name, and
            ''' select by the messaging provider code.
            ''' </summary>
            Public ReadOnly Property ReferralSourceGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ReferralSourceGUID"))
                End Get
            End Property
            Public ReadOnly Property ReferrerFullName As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ReferrerFullName"))
                End Get
            End Property
            Public ReadOnly Property ReferrerSecureMessagingProvider As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ReferrerSecureMessagingProvider"))
                End Get
            End Property
        End Class
    End Class

End Namespace
