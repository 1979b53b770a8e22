' Quotes report extending IReport that exchanges a quote DataSet and from and to dates held as
' strings.
Imports DevExpress.Xpo
Public Interface IQuotes
    Inherits IReport

    Property QuoteList() As DataSet
    Property FromDate() As String
    Property ToDate() As String

End Interface
