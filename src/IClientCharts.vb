' Client chart view: a chart DataTable, the client Guid and a checked list control.
Imports DevExpress.XtraEditors

Public Interface IClientCharts

    Property ChartData() As DataTable
    ReadOnly Property ClientGUID() As Guid
    Property ChartListBox() As CheckedListBoxControl
End Interface
