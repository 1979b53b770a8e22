Namespace vellaLix.Data

    ''' <summary>
    ''' Each row belongs to an appointment only through the raw AppointmentGUID value. It is not an
    ''' XPO reference, so no appointment object is loaded or checked when a consultation is saved.
    ''' </summary>
    Public Class Consultation
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ConsultationGUID As Guid
        ''' <summary>
        ''' A plain Guid: queries match it by value through Fields.AppointmentGUID, and nothing
        ''' links it to an appointment row.
        ''' </summary>
        Public Property AppointmentGUID As Guid
        ''' <summary>
        ''' Seventy generic decimal slots and ten text slots follow. Each maps to a column of the
        ''' same name, so renaming or renumbering one moves its data out of reach. As non-nullable
        ''' Decimals, they read as zero when never set.
        ''' </summary>
        Public Property CNumeric1 As Decimal
        Public Property CNumeric2 As Decimal
        Public Property CNumeric3 As Decimal
        Public Property CNumeric4 As Decimal
        Public Property CNumeric5 As Decimal
        Public Property CNumeric6 As Decimal
        Public Property CNumeric7 As Decimal
        Public Property CNumeric8 As Decimal
        Public Property CNumeric9 As Decimal
        Public Property CNumeric10 As Decimal
        Public Property CNumeric11 As Decimal
        Public Property CNumeric12 As Decimal
        Public Property CNumeric13 As Decimal
        Public Property CNumeric14 As Decimal
        Public Property CNumeric15 As Decimal
        Public Property CNumeric16 As Decimal
        Public Property CNumeric17 As Decimal
        Public Property CNumeric18 As Decimal
        Public Property CNumeric19 As Decimal
        Public Property CNumeric20 As Decimal
        Public Property CNumeric21 As Decimal
        Public Property CNumeric22 As Decimal
        Public Property CNumeric23 As Decimal
        Public Property CNumeric24 As Decimal
        Public Property CNumeric25 As Decimal
        Public Property CNumeric26 As Decimal
        Public Property CNumeric27 As Decimal
        Public Property CNumeric28 As Decimal
        Public Property CNumeric29 As Decimal
        Public Property CNumeric30 As Decimal
        Public Property CNumeric31 As Decimal
        Public Property CNumeric32 As Decimal
        Public Property CNumeric33 As Decimal
        Public Property CNumeric34 As Decimal
        Public Property CNumeric35 As Decimal
        Public Property CNumeric36 As Decimal
        Public Property CNumeric37 As Decimal
        Public Property CNumeric38 As Decimal
        Public Property CNumeric39 As Decimal
        Public Property CNumeric40 As Decimal
        Public Property CNumeric41 As Decimal
        Public Property CNumeric42 As Decimal
        Public Property CNumeric43 As Decimal
        Public Property CNumeric44 As Decimal
        Public Property CNumeric45 As Decimal
        Public Property CNumeric46 As Decimal
        Public Property CNumeric47 As Decimal
        Public Property CNumeric48 As Decimal
        Public Property CNumeric49 As Decimal
        Public Property CNumeric50 As Decimal
        Public Property CNumeric51 As Decimal
        Public Property CNumeric52 As Decimal
        Public Property CNumeric53 As Decimal
        Public Property CNumeric54 As Decimal
        Public Property CNumeric55 As Decimal
        Public Property CNumeric56 As Decimal
        Public Property CNumeric57 As Decimal
        Public Property CNumeric58 As Decimal
        Public Property CNumeric59 As Decimal
        Public Property CNumeric60 As Decimal
        Public Property CNumeric61 As Decimal
        Public Property CNumeric62 As Decimal
        Public Property CNumeric63 As Decimal
        Public Property CNumeric64 As Decimal
        Public Property CNumeric65 As Decimal
        Public Property CNumeric66 As Decimal
        Public Property CNumeric67 As Decimal
        Public Property CNumeric68 As Decimal
        Public Property CNumeric69 As Decimal
        Public Property CNumeric70 As Decimal
        ''' <summary>
        ''' Unlimited size maps the text slots to the database's large text type instead of XPO's
        ''' default string length.
        ''' </summary>
        <Size(SizeAttribute.Unlimited)> Public Property CText1 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText2 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText3 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText4 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText5 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText6 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText7 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText8 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText9 As String
        <Size(SizeAttribute.Unlimited)> Public Property CText10 As String

        ''' <summary>True when every text field (CText1 to CText10) is empty or blank.</summary>
        Public Function TextFieldsAreEmpty() As Boolean
            ' Builds an array of the ten text values and tests each with IsNullOrWhiteSpace, so
            ' Nothing, an empty string and spaces all count as empty. All stops at the first
            ' non-blank value. The decimals are not checked, so a consultation with CNumeric1 set
            ' to 5 and no text still returns True.
            Return {CText1, CText2, CText3, CText4, CText5, CText6, CText7, CText8, CText9, CText10}.All(Function(t) String.IsNullOrWhiteSpace(t))
        End Function

        ''' <summary>
        ''' Shared entry point for typed criteria. For example, Consultation.Fields.AppointmentGUID
        ''' yields an operand for finding the consultation of one appointment.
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
            Public ReadOnly Property AppointmentGUID As OperandProperty
                Get
                    ' GetNestedName with an empty parent path returns just AppointmentGUID, which
                    ' matches the property name XPO uses in criteria.
                    Return New OperandProperty(GetNestedName("AppointmentGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
