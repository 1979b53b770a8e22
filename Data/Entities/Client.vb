Namespace vellaLix.Data

    ''' <summary>
    ''' A client's record; its related rows (addresses, appointments, phones, referrals, tasks and
    ''' more) hang off it through associations whose names must match the Client property on each
    ''' other class, and each collection is loaded only when it is first read.
    ''' </summary>
    Public Class Client
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' XPO fills this key with a new GUID for a new client.
        ''' </summary>
        <Key(True)> Public Property ClientGUID As Guid
        Public Property FriendlyClientID As String
        Public Property ClientEntryTypeID As Integer
        ''' <summary>
        ''' Lookup keys such as this one are plain GUID columns, not references, so reaching the
        ''' named row takes a separate lookup by key.
        ''' </summary>
        Public Property ClientTitleGUID As Guid
        Public Property FirstName As String
        Public Property LastName As String
        Public Property PreferredName As String
        Public Property DateOfBirth As Date
        Public Property Gender As Integer
        Public Property Deceased As Boolean
        Public Property MailingList As Boolean
        Public Property SMS_Reminder As Boolean
        Public Property Email_Reminder As Boolean
        Public Property Phone_Reminder As Boolean
        Public Property RedFlag As Boolean
        <Size(SizeAttribute.Unlimited)> Public Property RedFlagNote As String
        Public Property ClientCustomCheck1 As Boolean
        Public Property CancellationQty As Integer
        Public Property ClientPractitionerID As Integer
        Public Property DefaultConsultationTypeGUID As Guid
        Public Property PreferredPaymentTypeGUID As Guid
        Public Property ThirdPartyBillableGUID As Guid
        Public Property ReferredByClient As Guid
        Public Property BenefitTypeGUID As Guid
        Public Property EthnicityGUID As Guid
        Public Property HealthFundGUID As Guid
        Public Property HealthFundMemberID As String
        Public Property MaritalStatusGUID As Guid
        Public Property OccupationGUID As Guid
        Public Property MedicareNo As String
        Public Property MedicareReferenceNumber As String
        ''' <summary>
        ''' This is a String, so it holds the text as entered rather than a Date.
        ''' </summary>
        Public Property MedicareExpiry As String
        Public Property DVANumber As String
        Public Property NDISNumber As String
        Public Property SLK As String
        Public Property ClientLastUpdatedBy As String

        ''' <summary>First and last name; stored so that criteria and sorting can use it. Setting it does nothing.</summary>
        Public Property ClientFirstLastName As String
            Get
                ' Trim drops the joining space when one part is missing: FirstName "A" with
                ' LastName Nothing gives "A", and both missing give "". On load, the empty setter
                ' ignores the stored column, so the value is always rebuilt from the two names.
                Return Trim(FirstName & " " & LastName)
            End Get
            Set(value As String)
            End Set
        End Property

        ''' <summary>
        ''' GetCollection keys the collection by the name passed, which must equal the property
        ''' name; the first read loads it and later reads reuse it.
        ''' </summary>
        <Association("Client-Addresses")> Public ReadOnly Property Addresses As XPCollection(Of Address)
            Get
                Return GetCollection(Of Address)("Addresses")
            End Get
        End Property
        ''' <summary>
        ''' Set once the sort is applied, so later reads don't assign Sorting again.
        ''' </summary>
        Private _appointmentsSorted As Boolean
        ''' <summary>The client's appointments, newest first (ClientPresenter takes a higher index as an earlier appointment).</summary>
        <Association("Client-Appointments")> Public ReadOnly Property Appointments As XPCollection(Of Appointments)
            Get
                Dim list = GetCollection(Of Appointments)("Appointments")
                If Not _appointmentsSorted Then
                    _appointmentsSorted = True
                    ' Sorts by day and then by start, both descending: two appointments on one day
                    ' at 09:00 and 15:00 come out as 15:00 then 09:00, ahead of any from earlier
                    ' days.
                    list.Sorting = New SortingCollection(New SortProperty("AppointmentDate", DevExpress.Xpo.DB.SortingDirection.Descending),
                                                         New SortProperty("AppointmentStartTime", DevExpress.Xpo.DB.SortingDirection.Descending))
                End If
                Return list
            End Get
        End Property
        <Association("Client-ClientAccess")> Public ReadOnly Property ClientAccess As XPCollection(Of ClientAccess)
            Get
                Return GetCollection(Of ClientAccess)("ClientAccess")
            End Get
        End Property
        <Association("Client-ClientHistory")> Public ReadOnly Property ClientHistory As XPCollection(Of ClientHistory)
            Get
                Return GetCollection(Of ClientHistory)("ClientHistory")
            End Get
        End Property
        <Association("Client-ClientMedicalConditions")> Public ReadOnly Property ClientMedicalConditions As XPCollection(Of ClientMedicalConditions)
            Get
                Return GetCollection(Of ClientMedicalConditions)("ClientMedicalConditions")
            End Get
        End Property
        <Association("Client-ClientMedications")> Public ReadOnly Property ClientMedications As XPCollection(Of ClientMedications)
            Get
                Return GetCollection(Of ClientMedications)("ClientMedications")
            End Get
        End Property
        <Association("Client-ClientSupplements")> Public ReadOnly Property ClientSupplements As XPCollection(Of ClientSupplements)
            Get
                Return GetCollection(Of ClientSupplements)("ClientSupplements")
            End Get
        End Property
        <Association("Client-Emails")> Public ReadOnly Property Emails As XPCollection(Of Email)
            Get
                Return GetCollection(Of Email)("Emails")
            End Get
        End Property
        <Association("Client-Phones")> Public ReadOnly Property Phones As XPCollection(Of Phone)
            Get
                Return GetCollection(Of Phone)("Phones")
            End Get
        End Property
        <Association("Client-Referrals")> Public ReadOnly Property Referrals As XPCollection(Of Referral)
            Get
                Return GetCollection(Of Referral)("Referrals")
            End Get
        End Property
        ''' <summary>The client's segment memberships (ClientSegments rows).</summary>
        <Association("Client-Segments")> Public ReadOnly Property Segments As XPCollection(Of ClientSegment)
            Get
                Return GetCollection(Of ClientSegment)("Segments")
            End Get
        End Property
        <Association("Client-Task")> Public ReadOnly Property Task As XPCollection(Of Task)
            Get
                Return GetCollection(Of Task)("Task")
            End Get
        End Property

        ''' <summary>
        ''' Walks the whole Appointments collection in memory, which loads every appointment the
        ''' client has.
        ''' </summary>
        <NonPersistent> Public ReadOnly Property AppointmentsAttendedThisYear As Integer
            Get
                ' Counts this calendar year's appointments up to today that are not cancelled;
                ' when AppointmentDate holds midnight, as the start-time setter leaves it, an
                ' appointment later today counts, while one tomorrow does not.
                Return Appointments.Where(Function(a) a.AppointmentDate.Year = Today.Year AndAlso a.AppointmentDate <= Today AndAlso Not a.AppointmentCancelled).Count()
            End Get
        End Property

        Public Function IncompleteTaskCount() As Integer
            ' Loads all the client's tasks and counts those whose Completed is False; a client
            ' with no tasks gives 0.
            Return Task.Where(Function(t) Not t.Completed).Count()
        End Function

        ''' <summary>The client's phone numbers, primary first, each as "Type: number"; one a line for a tooltip, else comma separated.</summary>
        Public Function PhoneNumbers(isTooltip As Boolean) As String
            Dim numbers As New List(Of String)
            ' OrderBy is stable, so primary numbers come first in their collection order, followed
            ' by the rest in theirs.
            For Each p As Phone In Phones.OrderBy(Function(x) If(x.PrimaryPhone, 0, 1))
                ' Empty or missing numbers are skipped, so they leave no stray separator.
                If String.IsNullOrEmpty(p.PhoneNo) Then Continue For
                ' Without a type the number stands alone: a primary typed "Mobile" with "111" and
                ' an untyped "222" give "Mobile: 111, 222", or two lines for a tooltip.
                numbers.Add(If(p.PhoneType Is Nothing, "", Trim(p.PhoneType.PhoneType_) & ": ") & p.PhoneNo)
            Next
            ' When no usable numbers remain, the result is an empty string.
            Return String.Join(If(isTooltip, vbCrLf, ", "), numbers)
        End Function

        ''' <summary>Age in whole years on today's date.</summary>
        Public Shared Function CalculateAge(dateOfBirth As Date) As Integer
            ' The difference in years alone counts one too many until this year's birthday has
            ' passed.
            Dim age As Integer = Today.Year - dateOfBirth.Year
            ' Moving today back by that many years shows whether the birthday is still ahead: for
            ' someone born 30 years ago tomorrow, the birth date falls after Today.AddYears(-30),
            ' so the age becomes 29, while someone born 30 years ago yesterday stays 30. The .Date
            ' call ignores any time of day in dateOfBirth.
            If dateOfBirth.Date > Today.AddYears(-age) Then age -= 1
            Return age
        End Function

        ''' <summary>
        ''' A shared field set with no prefix, so its operands name Client's own properties; other
        ''' classes reach the same properties through a nested Client.FieldsClass.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' The propertyName becomes the prefix that GetNestedName puts before each operand; for
            ''' example, "Client" makes ClientGUID give "Client.ClientGUID".
            ''' </summary>
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property BenefitTypeGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("BenefitTypeGUID"))
                End Get
            End Property
            Public ReadOnly Property ClientEntryTypeID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ClientEntryTypeID"))
                End Get
            End Property
            Public ReadOnly Property ClientFirstLastName As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ClientFirstLastName"))
                End Get
            End Property
            Public ReadOnly Property ClientGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ClientGUID"))
                End Get
            End Property
            Public ReadOnly Property ClientTitleGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("ClientTitleGUID"))
                End Get
            End Property
            Public ReadOnly Property EthnicityGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("EthnicityGUID"))
                End Get
            End Property
            Public ReadOnly Property FriendlyClientID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("FriendlyClientID"))
                End Get
            End Property
            Public ReadOnly Property HealthFundGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("HealthFundGUID"))
                End Get
            End Property
            Public ReadOnly Property MaritalStatusGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("MaritalStatusGUID"))
                End Get
            End Property
            Public ReadOnly Property OccupationGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("OccupationGUID"))
                End Get
            End Property
            Public ReadOnly Property PreferredPaymentTypeGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("PreferredPaymentTypeGUID"))
                End Get
            End Property
            Public ReadOnly Property Deceased As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Deceased"))
                End Get
            End Property
        End Class
    End Class

End Namespace
