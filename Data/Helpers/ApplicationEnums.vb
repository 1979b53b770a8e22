Namespace vellaLix

    ''' <summary>Enumerations shared by the program's screens.</summary>
    Public Class ApplicationEnums

        ''' <summary>Appointments.AppointmentTypeID values; All selects both.</summary>
        Public Enum AppointmentTypes
            ''' <summary>
            ''' All is a filter value, not a stored type; it selects both 1 and 2.
            ''' </summary>
            All = 0
            Appointments = 1
            Meetings = 2
        End Enum

        ''' <summary>
        ''' No explicit values, so members count from 0 in declaration order, and reordering them
        ''' changes their numbers.
        ''' </summary>
        Public Enum ClientDetailsSection
            ClientDetails
            ClientHistory
            Consultation
        End Enum

        ''' <summary>Client.ClientEntryTypeID values (see vellaLix.Data.ClientEntryType).</summary>
        Public Enum ClientType
            ''' <summary>
            ''' Only the entry types these screens use; 2 and 5 are in ClientEntryType.
            ''' </summary>
            Client = 1
            ThirdParty = 3
        End Enum

        ''' <summary>ContactTypes.ContactTypeID values.</summary>
        Public Enum ContactType
            ''' <summary>
            ''' Only two ContactTypeID values are named here; ReminderType carries 1, 2, 3 and 6.
            ''' </summary>
            Email = 2
            Letter = 4
        End Enum

        Public Enum DocumentType
            PDF
            RTF
            WordDoc
            WordDocx
        End Enum

        ''' <summary>
        ''' Values are implicit, from 0 for Account to 35 for Title; inserting a member shifts every
        ''' later value.
        ''' </summary>
        Public Enum MaintenanceTables
            Account
            AlertGroup
            AlertType
            AppointmentStatus
            BenefitType
            CancellationReason
            CategoryExpense
            CustomList
            CustomListField
            CustomListItem
            Ethnicity
            GSTCode
            HealthFund
            Holiday
            Item
            MaritalStatus
            MedicalCondition
            Medication
            MeetingType
            Occupation
            PaymentType
            PhoneType
            Postcode
            Referral
            ReferralReason
            ReferralSource
            Referrer
            Resources
            Segment
            SnippetCategory
            Snippets
            StateRegion
            Supplement
            Task
            ThirdPartyBiller
            Title
        End Enum

        ''' <summary>Permission IDs (RolePermissions.PermissionID).</summary>
        Public Enum Permissions
            ''' <summary>See every user's appointments and reports.</summary>
            CanViewAllAppointments = 1016
        End Enum

        ''' <summary>The kind of reminder; the value is the ContactTypeID of its templates (0: all kinds).</summary>
        Public Enum ReminderType
            All = 0
            Phone = 1
            EMail = 2
            ReminderSMS = 3
            ''' <summary>
            ''' The jump from 3 to 6 keeps the value equal to the ContactTypeID of confirmation
            ''' templates.
            ''' </summary>
            ConfirmationSMS = 6
        End Enum

        ''' <summary>
        ''' Implicit values 0 to 2 in declaration order.
        ''' </summary>
        Public Enum SMSProvider
            MessageMedia
            SMSCentral
            SMSGlobal
        End Enum

        ''' <summary>Referrers' secure messaging service: Argus, Medical-Objects, ReferralNet, Unknown/None.</summary>
        Public Enum SecureMessagingProvider
            ''' <summary>
            ''' Only A is set; each later member counts on from it, so M = 3, R = 4 and U = 5.
            ''' </summary>
            A = 2
            M
            R
            U
        End Enum

    End Class

End Namespace
