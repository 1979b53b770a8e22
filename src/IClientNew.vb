' Defines the new-client form. It holds the new client's Guid and write-only lookup lists for
' postcode, marital status, title, occupation, ethnicity, health fund, payment type and third
' parties. PossibleMatchesList receives a DataTable of existing clients that may match.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IClientNew

    Property ClientGUID() As Guid
    WriteOnly Property PostalCodeList() As XPCollection(Of Postcode)
    WriteOnly Property MaritalStatusList() As XPCollection(Of MaritalStatus)
    WriteOnly Property ClientTitleList() As XPCollection(Of Titles)
    WriteOnly Property OccupationList() As XPCollection(Of Occupations)
    WriteOnly Property EthnicityList() As XPCollection(Of Ethnicity)
    WriteOnly Property HealthFundList() As XPCollection(Of HealthFund)
    WriteOnly Property PreferredPaymentTypeList() As XPCollection(Of PaymentTypes)
    WriteOnly Property ThirdPartyList() As XPCollection(Of Client)
    ''' <summary>
    ''' PhoneTypes is the only lookup here that can also be read back.
    ''' </summary>
    Property PhoneTypes() As XPCollection(Of Data.PhoneType)
    WriteOnly Property PossibleMatchesList() As DataTable
End Interface
