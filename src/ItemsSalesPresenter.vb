' Feeds an item-sales report view. Construction loads two lists from one XPO unit of work: the
' locations whose inactive and system flags are both 0, sorted by name, and all accounts. On
' request a sales stored procedure runs, and its rows are copied into a DataTable with six extra
' computed columns for client name and line totals. The one-argument overload reads the range from
' the view and hands the table back to it.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports MPLicense
Imports System.Data

Public Class ItemsSalesPresenter
#Region "Private Vars"
    Private _uOW As UnitOfWork
    Private _view As IItemSalesReport
#End Region

#Region "Construction"
    Public Sub New(view As IItemSalesReport)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' Order matters: GetLocationList creates the unit of work that GetCategoryList then
        ' reuses.
        GetLocationList()
        GetCategoryList()
    End Sub
#End Region

#Region "Accessors"
    Private Sub GetLocationList()
        _uOW = New UnitOfWork(XpoDefault.DataLayer)
        Dim LocationList As New XPCollection(Of Locations) _
            (_uOW, CriteriaOperator.And _
            (New BinaryOperator(Locations.Fields.LocationInactive.PropertyName, 0), _
                New BinaryOperator(Locations.Fields.System.PropertyName, 0)), _
            New SortProperty(Locations.Fields.Location.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
        _view.LocationList = LocationList
    End Sub

    Function GetItemSalesList(ByVal startDate As Date, ByVal endDate As Date, ByVal showDeleted As Boolean) As DataTable
        Dim strSQL As String
        Dim showDeletedFlag As Byte = 0
        If showDeleted Then
            showDeletedFlag = 1
        End If
        ' Without the report permission, the per-user procedure runs, limited to the view's
        ' UserID, and the view's flyout is shown; otherwise the full report runs. Both procedures
        ' get the dates as yyyy-MM-dd text with the end moved one day forward, and the deleted
        ' flag as 0 or 1.
        If Not PermissionsManager.HasPermission(eFunctionTerms.DLItemsSalesReport) Then
            strSQL = String.Format("EXECUTE dbo.sp_ItemSalesReportByUser '{0}', '{1}', {2}, {3}", Format(startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, endDate), "yyyy-MM-dd"), _view.UserID, showDeletedFlag)
            _view.ShowFlyout()
        Else
            strSQL = String.Format("EXECUTE dbo.sp_ItemSalesReport '{0}', '{1}', {2}", Format(startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, endDate), "yyyy-MM-dd"), showDeletedFlag)
        End If

        Dim dbCommand As IDbCommand = Config.getDBCommand
        Dim dr As IDataReader
        Dim dt As DataTable = Nothing
        Dim dr2 As DataRow
        Dim itemArray As Object()
        Try
            With dbCommand
                .CommandText = strSQL
                .Connection.Open()
                dr = .ExecuteReader()

                While dr.Read
                    ' The schema is built from the first row read, so when there are no rows dt
                    ' stays Nothing and the function returns Nothing.
                    If dt Is Nothing Then
                        'Build our schema
                        dt = New DataTable("ItemSalesReport")

                        'Create our dataTable schema
                        Dim SchemaDataTable As DataTable = dr.GetSchemaTable
                        For Each column As DataRow In SchemaDataTable.Rows
                            dt.Columns.Add(column("ColumnName").ToString, Type.GetType(column("DataType").ToString))
                        Next
                        dt.Columns.Add("ClientFirstLastName", Type.GetType("System.String")).MaxLength = 128
                        dt.Columns.Add("ItemNettPrice", Type.GetType("System.Decimal"))
                        dt.Columns.Add("ItemTotal", Type.GetType("System.Decimal"))
                        dt.Columns.Add("InvoiceItemSellPriceTotal", Type.GetType("System.Decimal"))
                        dt.Columns.Add("ItemDiscountTotal", Type.GetType("System.Decimal"))
                        dt.Columns.Add("ItemGSTAmountTotal", Type.GetType("System.Decimal"))
                    End If

                    dr2 = dt.NewRow()

                    ' Sized for every table column, including the six added ones. GetValues fills
                    ' only as many slots as the reader has fields, so the extra slots stay Nothing
                    ' until they are computed below.
                    ReDim itemArray(dt.Columns.Count - 1)
                    dr.GetValues(itemArray)

                    'Load the data values into the datatable
                    dr2.ItemArray = itemArray
                    dr2("ClientFirstLastName") = String.Format("{0} {1}", dr2("FirstName"), dr2("LastName"))
                    ' Net per unit is sell price minus discount plus GST, and the totals multiply
                    ' by quantity. For example, price 100, discount 10, GST 9 and quantity 2 give
                    ' net 99, item total 198, sell total 200, discount total 20 and GST total 18.
                    ' A null in any source column fails the CDec conversion.
                    dr2("ItemNettPrice") = CDec(dr2("InvoiceItemSellPrice")) - CDec(dr2("ItemDiscount")) + CDec(dr2("ItemGSTAmount"))
                    dr2("ItemTotal") = CDec(dr2("ItemNettPrice")) * CDec(dr2("ItemQuantity"))
                    dr2("InvoiceItemSellPriceTotal") = CDec(dr2("InvoiceItemSellPrice")) * CDec(dr2("ItemQuantity"))
                    dr2("ItemDiscountTotal") = CDec(dr2("ItemDiscount")) * CDec(dr2("ItemQuantity"))
                    dr2("ItemGSTAmountTotal") = CDec(dr2("ItemGSTAmount")) * CDec(dr2("ItemQuantity"))
                    dt.Rows.Add(dr2)
                End While
            End With
        Finally
            ' Runs whether or not the query or the row loading throws.
            dbCommand.Connection.Close()
        End Try
        Return dt
    End Function

    Sub GetItemSalesList(showDeleted As Boolean)
        ' Moves the view's end date to 23:59:59 that day (86399 seconds after midnight). The inner
        ' function then adds a day and drops the time, so a midnight end date is sent as the
        ' following day's date.
        Dim enddate As Date = DateAdd(DateInterval.Second, 86399, _view.EndDate)
        _view.ItemsSalesList = GetItemSalesList(_view.StartDate, enddate, showDeleted)
    End Sub

    Private Sub GetCategoryList()
        Dim CategoryList As XPCollection(Of Account)
        CategoryList = New XPCollection(Of Account)(_uOW)
        _view.CategoryList = CategoryList
    End Sub
#End Region

End Class
