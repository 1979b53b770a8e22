Namespace vellaLix.Data

    Public Class Users
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>Given by the caller (UsersPresenter.GetNextUserID), not generated.</summary>
        <Key> Public Property UserID As Integer
        Public Property UserTitleGUID As Guid
        Public Property UserFirstName As String
        Public Property UserLastName As String
        ''' <summary>First and last name; stored so that criteria and sorting can use it. Setting it does nothing.</summary>
        Public Property UserFirstLastName As String
            Get
                ' Worked out from the two name fields: & treats a Nothing name as empty, and Trim
                ' drops the joining space, so first name "Ann" with no last name gives "Ann", not
                ' "Ann ". The empty setter lets XPO load and write the column without changing
                ' this value.
                Return Trim(UserFirstName & " " & UserLastName)
            End Get
            Set(value As String)
            End Set
        End Property
        Public Property UserEnabled As Boolean
        Public Property RoleID As Integer
        Public Property UserPassword As String
        Public Property MustChangePasswordAtLogin As Boolean
        Public Property UserEmailAddress As String
        Public Property SendEmailOnAppointmentChanges As Boolean
        Public Property UserEmailTemplate As Integer
        Public Property UserSMSTemplate As Integer
        Public Property iCalID As Guid
        Public Property PractitionerQualifications1 As String
        Public Property PractitionerQualifications2 As String
        Public Property UserABN As String
        Public Property UserArgusEmailAddress As String
        Public Property UserMedicalObjectsID As String
        Public Property UserBankBSB As String
        Public Property UserBankBranch As String
        Public Property UserBankAccountNumber As String
        Public Property UserBankAccountName As String
        ''' <summary>
        ''' GetCollection loads the ProviderDetails rows linked to this user through the
        ''' "Users-ProviderDetails" association the first time it is read; the string must match
        ''' this property's name.
        ''' </summary>
        <Association("Users-ProviderDetails")> Public ReadOnly Property ProviderDetails As XPCollection(Of ProviderDetails)
            Get
                Return GetCollection(Of ProviderDetails)("ProviderDetails")
            End Get
        End Property

        ''' <summary>
        ''' Shared operands for criteria on Users; UserID is the only one added to the base class
        ''' fields.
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
            Public ReadOnly Property UserID As OperandProperty
                Get
                    ' Builds the UserID operand with any nesting path passed to the constructor in
                    ' front of it.
                    Return New OperandProperty(GetNestedName("UserID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
