' Report contract, extending IReport, that carries a contact-detail DataTable, the address and
' phone type collections, and a DevExpress GridView.
Imports DevExpress.Xpo
Imports DevExpress.XtraGrid.Views.Grid
Public Interface IContactDetailExport
    Inherits IReport

    Property ContactDetailList() As DataTable
    Property AddressTypeList() As XPCollection(Of Data.AddressType)
    Property PhoneTypeList() As XPCollection(Of Data.PhoneType)

    ''' <summary>
    ''' Exposes the grid view itself, so callers can work on the displayed grid and not only on the
    ''' underlying table.
    ''' </summary>
    Property gView As DevExpress.XtraGrid.Views.Grid.GridView
End Interface
