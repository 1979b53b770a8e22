' Exposes a readable and writable collection of Data.PhoneType records.
Imports DevExpress.Xpo

Public Interface IPhoneTypes

    Property PhoneTypesList() As XPCollection(Of Data.PhoneType)
End Interface
