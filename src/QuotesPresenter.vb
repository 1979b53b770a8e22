' Fetches quote records from GeneralLedger for the view's date range, together with client,
' status, practitioner, location and health fund details, and hands them to the view as a DataSet.
' Users without PermissionsManager.HasPermission4000 see only clients they have demographics
' access to, and the view is told to show its flyout. Rows are copied from a data reader into a
' DataTable named Quotes, and the view gets Nothing when no row matches.
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports MPLicense

<Serializable()> _
Public Class QuotesPresenter

	Private _view As IQuotes
	Private Const sqlQuotes As String = "
SELECT
	GeneralLedger.GLGUID, GeneralLedger.GLID, GeneralLedger.ClientGUID, Client.LastName, Client.FirstName, GeneralLedger.GLTransactionDateTime, InvoiceStatus.[Status], 
	ISNULL(CONVERT(VARCHAR, (SELECT TOP(1) AppointmentDate FROM Appointments WHERE AppointmentGUID IN (SELECT InvoiceItemAppointmentGUID FROM InvoicesItems WHERE InvoicesItems.GLGUID = GeneralLedger.GLGUID) ORDER BY AppointmentDate DESC), 103), '') AS BookedDate,
    GeneralLedger.GLAmount, (SELECT SUM(InvoiceItemRebateAmount + InvoiceItemLoyaltyAmount) FROM InvoicesItems WHERE InvoicesItems.GLGUID = GeneralLedger.GLGUID) AS RebateAmount,
	(SELECT COUNT(*) FROM InvoicesItems WHERE InvoicesItems.GLGUID = GeneralLedger.GLGUID) AS NoClaimItems,
	ISNULL(Users.UserFirstName, '') + ' ' + ISNULL(Users.UserLastName, '') AS Practitioner, Locations.[Location], HealthFund.HealthFund
FROM
    GeneralLedger
	LEFT OUTER JOIN Client ON GeneralLedger.ClientGUID = Client.ClientGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN Users ON GeneralLedger.GLPractitionerID = Users.UserID
	LEFT OUTER JOIN Locations ON GeneralLedger.GLLocationID = Locations.LocationID
	LEFT OUTER JOIN HealthFund ON Client.HealthFundGUID = HealthFund.HealthFundGUID
WHERE
    GeneralLedger.GLTransactionTypeID = 5 AND GeneralLedger.InvoiceStatus <> 6 AND
    GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102) AND
    GeneralLedger.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102))
"
	''' <summary>
	''' Built once per presenter from PermissionsManager.CurrentUser at construction, and appended
	''' before the ORDER BY clause, which must stay last.
	''' </summary>
	Private ReadOnly sqlByFilteredByUser As String = String.Format(" AND GeneralLedger.ClientGUID IN (SELECT CLientGUID FROM ClientAccess WHERE UserID = {0} AND Demographics > 0)", PermissionsManager.CurrentUser.UserID)
	Private Const sqlQuotesOrderByClause As String = " ORDER BY GeneralLedger.GLTransactionDateTime DESC "

	Public Sub New(ByVal view As IQuotes)
		_view = view
	End Sub

	Public Sub FillQuoteList()

		Dim cmd As IDbCommand = Config.getDBCommand
		Dim sql As String
		sql = sqlQuotes

		If Not PermissionsManager.HasPermission4000 Then
			sql &= sqlByFilteredByUser
			_view.ShowFlyout()
		End If

		sql &= sqlQuotesOrderByClause
		Dim ds As New DataSet
		Dim dt As DataTable = Nothing

		With cmd
			.CommandType = CommandType.Text
			.CommandText = sql

			Dim fromDateParam As IDbDataParameter = .CreateParameter
			fromDateParam.ParameterName = "@FromDate"
			fromDateParam.Value = _view.FromDate
			.Parameters.Add(fromDateParam)

			Dim toDateParam As IDbDataParameter = .CreateParameter
			toDateParam.ParameterName = "@ToDate"
			toDateParam.Value = _view.ToDate
			.Parameters.Add(toDateParam)

			.Connection.Open()
			Dim rdr As IDataReader = .ExecuteReader(CommandBehavior.CloseConnection)
			Do While rdr.Read
				If dt Is Nothing Then

					dt = New DataTable("Quotes")
					Dim schema As DataTable = rdr.GetSchemaTable
					For Each col As DataRow In schema.Rows
						dt.Columns.Add(col("ColumnName").ToString, System.Type.GetType(col("DataType").ToString))
					Next
				End If
				Dim dr As DataRow = dt.NewRow
				Dim rowValues(dt.Columns.Count - 1) As Object

				rdr.GetValues(rowValues)
				dr.ItemArray = rowValues
				dt.Rows.Add(dr)
			Loop
			If .Connection.State <> ConnectionState.Closed Then .Connection.Close()

		End With

		' dt stays Nothing when the reader returned no rows, so the view receives Nothing rather
		' than an empty DataSet.
		If dt IsNot Nothing Then
			ds.Tables.Add(dt)
			_view.QuoteList = ds
		Else
			_view.QuoteList = Nothing
		End If

	End Sub
End Class
