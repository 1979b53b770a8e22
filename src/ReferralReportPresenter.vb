' Runs one of four referral stored procedures, chosen by date criterion and by whether a single
' user is wanted. It reads the result into a DataTable named "Referrals" and assigns it to the
' view property that matches the criterion.
Imports System
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports MPLicense.Config
Imports System.Data


Public Class ReferralReportPresenter

    Private _view As IReferralReport

    Private Const referralByReferralDate As String = "EXEC dbo.sp_ReferralsByReferralDate '{0}', '{1}'"
    Private Const referralByReferralDateByUser As String = "EXEC dbo.sp_ReferralsByReferralDateByUser '{0}', '{1}', {2}"
    Private Const referralByFirstAppt As String = "EXEC dbo.sp_ReferralsByFirstAppt '{0}', '{1}'"
    Private Const referralByFirstApptByUser As String = "EXEC dbo.sp_ReferralsByFirstApptByUser '{0}', '{1}', {2}"

    Public Sub New(ByVal view As IReferralReport)
        _view = view
        Init()
    End Sub

    Private Sub Init()

    End Sub

''' <summary>
''' UserID -1 selects the procedure without a user argument, and any other value is passed as its
''' third argument. Dates are sent quoted as "yyyy-MM-dd".
''' </summary>
Public Sub GetReferralList(DateToUse As Integer, UserID As Integer)
Dim cmd As IDbCommand = getDBCommand()
Dim rdr As IDataReader
Dim dt As DataTable = Nothing
Try
With cmd
	' A DateToUse matching neither criterion leaves CommandText unset, and neither view property
	' is assigned afterwards.
	Select Case DateToUse
		Case ReferralCriteria.ReferralDate
			Select Case UserID
				Case -1
					.CommandText = String.Format(referralByReferralDate, Format(_view.StartDate, "yyyy-MM-dd"), Format(_view.EndDate, "yyyy-MM-dd"))
				Case Else
					.CommandText = String.Format(referralByReferralDateByUser, Format(_view.StartDate, "yyyy-MM-dd"), Format(_view.EndDate, "yyyy-MM-dd"), UserID)
			End Select
		Case ReferralCriteria.FirstAppt
			Select Case UserID
				Case -1
					.CommandText = String.Format(referralByFirstAppt, Format(_view.StartDate, "yyyy-MM-dd"), Format(_view.EndDate, "yyyy-MM-dd"))
				Case Else
					.CommandText = String.Format(referralByFirstApptByUser, Format(_view.StartDate, "yyyy-MM-dd"), Format(_view.EndDate, "yyyy-MM-dd"), UserID)
			End Select
	End Select
	.Connection.Open()
	Dim schemaTable As DataTable
	Dim row As DataRow
	Dim values() As Object

	rdr = .ExecuteReader

	' Unlike the NDIS report, columns keep the types reported by the reader schema. With no rows,
	' dt stays Nothing and the view receives Nothing.
	While rdr.Read
		If dt Is Nothing Then
			dt = New DataTable("Referrals")
			schemaTable = rdr.GetSchemaTable
			For Each resultRow As DataRow In schemaTable.Rows
				dt.Columns.Add(resultRow("ColumnName").ToString, Type.GetType(resultRow("DataType").ToString))
			Next
		End If
		row = dt.NewRow
		ReDim values(dt.Columns.Count - 1)

		rdr.GetValues(values)
		row.ItemArray = values
		dt.Rows.Add(row)
	End While
End With
Finally
' Finally closes the connection even when building or running the command throws.
cmd.Connection.Close()
End Try

Select Case DateToUse
Case ReferralCriteria.ReferralDate
	_view.ReferralList = dt
Case ReferralCriteria.FirstAppt
	_view.ReferralList1 = dt
End Select
End Sub

End Class
