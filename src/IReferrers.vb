' Referrer contract: it exchanges the referrer list and chosen secure messaging provider, and
' takes titles, postcodes, referral sources and the provider table write-only.
Imports DevExpress.Xpo
Public Interface IReferrers


    Property SecureMessagingProvider() As ApplicationEnums.SecureMessagingProvider
    Property ReferrersList() As XPCollection(Of Data.Referrers)
    WriteOnly Property TitlesList() As XPCollection(Of Data.Titles)
    WriteOnly Property PostcodeList() As XPCollection(Of Data.Postcode)
    WriteOnly Property ReferralSource() As XPCollection(Of Data.ReferralSource)
    WriteOnly Property SecureMessagingProviderList() As DataTable

End Interface
