' Builds the audit log report. It reads HIServiceAuditLog rows joined to client and user names,
' optionally limited to a recent number of months, and returns them newest first. The rows are
' copied into a DataTable, and the view receives a DataSet, or Nothing when no row matches.
Imports MPLicense
Imports System.Data

Public Class HIServiceAuditReportPresenter
#Region "Variables"
	Private Const strSQL As String = "" & _
"SELECT al.* " & _
"     , c.FirstName + ' ' + c.LastName AS ClientName " & _
"     , u.UserFirstName + ' ' + u.UserLastName AS UserName " & _
" FROM HIServiceAuditLog AS al  " & _
" LEFT OUTER JOIN Client AS c ON al.ClientGUID = c.ClientGUID " & _
" INNER JOIN Users u ON u.UserID = al.Operator"
#End Region

	Private _view As IClientReports

#Region "Constructor"

	Public Sub New(ByVal view As IClientReports)
		_view = view
	End Sub

#End Region

#Region "Methods"

	Public Sub GetReportData()
		Dim rdr As IDataReader
		Dim cmd As IDbCommand = Config.getDBCommand

		Dim sql As String
		cmd.CommandType = CommandType.Text
		' The filter value is a month count: 1, 3, 6 or 12 keeps entries from that many months
		' back up to now, while 0 or any other value returns the whole log. For example, 3 appends
		' WHERE Timestamp >= DATEADD(month, - 3, GETDATE()).
		Select Case _view.filtervalue
			Case 0
				sql = strSQL
			Case 1
				sql = String.Format("{0} WHERE Timestamp >= DATEADD(month, - 1, GETDATE())", strSQL)
			Case 3
				sql = String.Format("{0} WHERE Timestamp >= DATEADD(month, - 3, GETDATE())", strSQL)
			Case 6
				sql = String.Format("{0} WHERE Timestamp >= DATEADD(month, - 6, GETDATE())", strSQL)
			Case 12
				sql = String.Format("{0} WHERE Timestamp >= DATEADD(month, - 12, GETDATE())", strSQL)
			Case Else
				sql = strSQL
		End Select

		sql = String.Format("{0} ORDER BY Timestamp DESC", sql)


		cmd.CommandText = sql
		cmd.Connection.Open()
		Try
			rdr = cmd.ExecuteReader

			Dim ds As New DataSet
			Dim dt As DataTable = Nothing

			Do While rdr.Read
				' Columns are built from the reader's schema on the first row only, so an empty
				' result leaves dt as Nothing.
				If dt Is Nothing Then

					dt = New DataTable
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
			If Not dt Is Nothing Then
				ds.Tables.Add(dt)
				_view.reportdata = ds
			Else
				_view.reportdata = Nothing
			End If

		Finally
			cmd.Connection.Close()
		End Try
		cmd = Nothing
	End Sub


#End Region

End Class
