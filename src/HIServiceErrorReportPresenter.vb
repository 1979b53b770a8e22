' Reads every HIServiceErrorLog row, optionally limited to recent months, newest first. The rows
' are copied into a DataTable, and the view receives a DataSet, or Nothing when no row matches.
Imports MPLicense
Imports System.Data

Public Class HIServiceErrorReportPresenter
#Region "Variables"
	Private Const strSQL As String = "SELECT * FROM HIServiceErrorLog"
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
		' A value of 0 or any unlisted value means no date limit; 1, 3, 6 or 12 keeps rows whose
		' Timestamp falls within that many months of now.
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
		rdr = cmd.ExecuteReader

		Dim ds As New DataSet
		Dim dt As DataTable = Nothing

		Do While rdr.Read
			If dt Is Nothing Then

				dt = New DataTable
				Dim schema As DataTable = rdr.GetSchemaTable
				For Each col As DataRow In schema.Rows
					' Column types come from the schema's DataType names, so each DataRow can take
					' the reader's values directly through ItemArray.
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

		cmd.Connection.Close()
		cmd = Nothing
	End Sub


#End Region

End Class
