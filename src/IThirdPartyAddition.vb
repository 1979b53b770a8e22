' Requires postcode and payment-type lists that callers can only assign, plus a readable client
' list and single client record.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Interface IThirdPartyAddition
    WriteOnly Property PostcodeList() As XPCollection(Of Postcode)
    WriteOnly Property PaymentTypeList() As XPCollection(Of PaymentTypes)
    Property ClientList() As XPCollection(Of Client)
    Property ClientRecord() As Client
End Interface
