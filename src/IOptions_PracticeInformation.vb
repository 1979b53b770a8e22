' Exchanges the division of general practice text and takes postcodes write-only.
Imports DevExpress.Xpo

Public Interface IOptions_PracticeInformation
    Property DivisionOfGeneralPractice() As String
    WriteOnly Property PostcodeList() As XPCollection(Of Data.Postcode)
End Interface
