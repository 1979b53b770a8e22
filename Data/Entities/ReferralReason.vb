Namespace vellaLix.Data

    ''' <summary>
    ''' A referral reason lookup row with a full text and an abbreviation.
    ''' </summary>
    Public Class ReferralReason
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ReferralReasonGUID As Guid
        ''' <summary>
        ''' The column is ReferralReason, but criteria use the property name ReferralReason_.
        ''' </summary>
        <Persistent("ReferralReason")> Public Property ReferralReason_ As String
        Public Property ReferralReasonAbbreviation As String

        ''' <summary>
        ''' One shared instance with no prefix, for criteria on this class.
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
            ''' The operand carries the property name ReferralReason_, which is what XPO expects in
            ''' criteria, not the column name.
            ''' </summary>
            Public ReadOnly Property ReferralReason_ As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ReferralReason_"))
                End Get
            End Property
        End Class
    End Class

End Namespace
