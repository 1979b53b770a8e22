' Recipient picker: it exchanges the recipient, provider, messaging ID and referrer list, supplies
' the recipient GUID, and takes sources, postcodes, titles and the provider table write-only.
Imports DevExpress.Xpo
Public Interface ISelectRecipient

    Property Recipient() As Data.Referrers
    Property SecureMessagingProvider() As ApplicationEnums.SecureMessagingProvider
    Property MessagingID() As String
    Property ReferrerList() As XPCollection(Of Data.Referrers)
    ''' <summary>
    ''' Read-only and separate from the writable Recipient record, so callers can read the GUID but
    ''' cannot set it here.
    ''' </summary>
    ReadOnly Property RecipientGUID() As Guid
    WriteOnly Property ReferralSources() As XPCollection(Of Data.ReferralSource)
    WriteOnly Property Postcodes() As XPCollection(Of Data.Postcode)
    WriteOnly Property Titles() As XPCollection(Of Data.Titles)
    WriteOnly Property SecureMessagingProviderList() As DataTable
End Interface
