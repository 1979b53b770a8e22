Imports DevExpress.Xpo
''' <summary>
''' Inherits IReport; the presenter writes the sales rows and reads back the date range.
''' </summary>
Public Interface IItemSalesReport
    Inherits IReport

    WriteOnly Property ItemsSalesList() As DataTable
    Property StartDate() As Date
    Property EndDate() As Date
    WriteOnly Property CategoryList() As XPCollection(Of Data.Account)
    WriteOnly Property LocationList() As XPCollection(Of Data.Locations)
End Interface
