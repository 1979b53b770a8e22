' Defines the client record view. It carries the Client with its Guid, and related collections:
' history, contacts split into documents and others, consultations and the most previous
' appointment. It also holds lookup lists for every coded field on the form. LoadClient,
' SaveClient and DeleteClient return Booleans so callers can tell whether each step succeeded.
Imports vellaLix
Imports vellaLix.Data
Imports DevExpress.Xpo

Public Interface IClient
    Property Client() As Client
    Property ClientGUID As Guid
    Sub GetConsultationItems()

    ''' <summary>
    ''' Contacts are split into two collections of the same Contacts type, Contacts_Docs and
    ''' Contacts_Other.
    ''' </summary>
    Property ClientHistory As XPCollection(Of Data.ClientHistory)
    Property Contacts_Docs As XPCollection(Of Data.Contacts)
    Property Contacts_Other As XPCollection(Of Data.Contacts)
    Property Consultation As XPCollection(Of Data.Consultation)
    WriteOnly Property TaskTemplateLookUpList() As XPCollection(Of TaskTemplate)

    Property AppointmentGUID() As Guid

    ''' <summary>
    ''' IsAutosave and PromptUser are separate flags, so an autosave and a user prompt can be set
    ''' independently.
    ''' </summary>
    Function SaveClient(ByVal IsAutosave As Boolean, ByVal PromptUser As Boolean) As Boolean
    Function DeleteClient() As Boolean
    ''' <summary>
    ''' Takes the client Guid explicitly rather than reading the ClientGUID property.
    ''' </summary>
    Function LoadClient(ByVal ClientGUID As Guid) As Boolean

    Property MostPreviousAppointment() As XPCollection(Of Data.Consultation)

    ''' <summary>
    ''' The lookups here down to CancellationQty are write-only, so the view only receives them; the
    ''' lists from HealthFundList on can also be read back.
    ''' </summary>
    WriteOnly Property PractitionerList() As XPCollection(Of Users)
    WriteOnly Property SegmentList() As XPCollection(Of Segment)
    WriteOnly Property PhoneTypeList() As XPCollection(Of PhoneType)
    WriteOnly Property AddressTypeList() As XPCollection(Of AddressType)
    WriteOnly Property ContactTypesList() As XPCollection(Of ContactTypes)
    WriteOnly Property ThirdPartyList() As XPCollection(Of Client)
    WriteOnly Property ReferrerList() As XPCollection(Of Referrers)
    WriteOnly Property CancellationQty() As Integer
    Property HealthFundList() As XPCollection(Of HealthFund)
    Property PostcodeList() As XPCollection(Of Postcode)
    Property PaymentTypeList() As XPCollection(Of PaymentTypes)
    Property TitleList() As XPCollection(Of Titles)
    Property InsuranceTypeList() As XPCollection(Of InsuranceType)
    Property ReferralReasonList() As XPCollection(Of ReferralReason)
    Property BenefitTypeList() As XPCollection(Of BenefitType)
    Property SupplementList() As XPCollection(Of Supplements)
    Property EthnicityList() As XPCollection(Of Ethnicity)
    Property MedicalConditionList() As XPCollection(Of MedicalConditions)
    Property MedicationsList() As XPCollection(Of Medications)
    Property OccupationsList() As XPCollection(Of Occupations)
    Property MaritalStatusList() As XPCollection(Of MaritalStatus)

End Interface
