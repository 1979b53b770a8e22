' Produces the NDIS claim report. The constructor fills the view's third-party list. GetNDISReport
' copies the start date, end date and third-party GUID from the view into fields, then
' GetReportData runs the NDISReport procedure, keeps each row as text, drops four columns and
' gives the table to the view. PostProcess is called separately with a table and folds adjacent
' rows for the same participant, location, support and claim reference into one row with a
' recalculated unit price. The fields are only filled by GetNDISReport, so GetReportData must run
' through it.
Imports System.Data
Imports System.Globalization
Imports vellaLix.DataTableBuilder
Imports MPLicense.Config
Imports vellaLix.Data.DocumentManagement.Common

Public Class NDISReportPresenter

    Private StartDate As Date
    Private EndDate As Date
    Private ThirdPartyGUID As Guid
    Private NDISView As INDISReport

    Public Sub New(ByVal view As INDISReport)

        NDISView = view
        view.ThirdPartyList = Data.vwClientList.GetThirdPartyList(New Data.UOWBPA(DevExpress.Xpo.XpoDefault.DataLayer))
    End Sub

    Public Sub GetNDISReport()
        StartDate = NDISView.StartDate
        EndDate = NDISView.EndDate
        ThirdPartyGUID = NDISView.ThirdPartyGUID
        GetReportData()
    End Sub

    Private Sub GetReportData()

        ' {0} and {1} become ODBC timestamp escapes such as {ts 'yyyy-MM-dd HH:mm:ss'}, built with
        ' the invariant culture so the text does not depend on locale. {2} is the quoted
        ' third-party GUID.
        Dim strSQL As String = "EXEC NDISReport {0}, {1}, '{2}'"
        Dim sDate As String = StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

        Dim dtsDate As String = $"{{ts '{sDate}'}}"
        ' The end is moved one day later, so an EndDate at midnight becomes midnight of the
        ' following day.
        Dim eDate As String = $"{{ts '{DateAdd(DateInterval.Day, 1, EndDate).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}'}}"
        strSQL = String.Format(strSQL, dtsDate, eDate, ThirdPartyGUID.ToString)
        Dim cmd As IDbCommand
        cmd = getDBCommand()
        cmd.CommandType = CommandType.Text
        cmd.CommandText = strSQL
        cmd.Connection.Open()
        Dim dr As IDataReader
        dr = cmd.ExecuteReader
        Dim dt As DataTable = Nothing
        ' The table is built on the first row. Every column is typed String, so PostProcess later
        ' reads text values and parses them with CDec. With no rows, dt stays Nothing.
        While dr.Read
            Dim schemaTable As DataTable
            Dim row As DataRow
            Dim values() As Object
            If dt Is Nothing Then
                dt = New DataTable
                schemaTable = dr.GetSchemaTable
                For Each resultRow As DataRow In schemaTable.Rows
                    dt.Columns.Add(resultRow("ColumnName").ToString, Type.GetType("System.String"))
                Next
            End If
            row = dt.NewRow
            ReDim values(dt.Columns.Count - 1)
            dr.GetValues(values)
            row.ItemArray = values
            dt.Rows.Add(row)
        End While

        ' Cleared first, so a run with no rows leaves the view with Nothing rather than the
        ' previous result.
        NDISView.NDISData = Nothing
        If dt IsNot Nothing Then
            ProcessResultSet(dt)
            NDISView.NDISData = dt
        End If

        cmd.Connection.Close()
        cmd = Nothing

    End Sub


    ''' <summary>
    ''' DataColumnCollection.Remove throws ArgumentException for a missing name, so the procedure's
    ''' result must contain all four of these columns.
    ''' </summary>
    Private Sub ProcessResultSet(dt As DataTable)
        dt.AcceptChanges()
        dt.Columns.Remove("ItemQuantity")
        dt.Columns.Remove("AppointmentStartTime")
        dt.Columns.Remove("AppointmentEndTime")
        dt.Columns.Remove("Duration")
    End Sub


    ''' <summary>
    ''' Compares each row with the next one. On a match it folds the second row into the first,
    ''' deletes it and keeps l where it is, so a third matching row is folded in on the next pass.
    ''' Otherwise l moves on. Only neighbouring rows are merged, so matching lines must arrive next
    ''' to each other.
    ''' </summary>
    Public Sub PostProcess(ndisData As DataTable)
        Dim l As Integer = 0
        Dim quantity As Decimal = 0
        Dim totalMinutes As Decimal = 0
        Dim hours1 As String = ""
        Dim hours2 As String = ""
        Dim adjustedPrice As Decimal = 0
        While ndisData.Rows.Count > l + 1
            quantity = 0
            totalMinutes = 0
            hours1 = ""
            hours2 = ""
            adjustedPrice = 0
            ' Object Equals treats two DBNull values as equal, so two rows that are both empty in
            ' a key column still match.
            If (ndisData.Rows(l).Item("NDISNumber").Equals(ndisData.Rows(l + 1).Item("NDISNumber")) AndAlso
                ndisData.Rows(l).Item("SupportsDeliveredFrom").Equals(ndisData.Rows(l + 1).Item("SupportsDeliveredFrom")) AndAlso
                ndisData.Rows(l).Item("SupportNumber").Equals(ndisData.Rows(l + 1).Item("SupportNumber")) AndAlso
                ndisData.Rows(l).Item("ClaimReference").Equals(ndisData.Rows(l + 1).Item("ClaimReference"))) Then
                If (Not IsDBNull(ndisData.Rows(l).Item("Quantity"))) AndAlso
                        Not (ndisData.Rows(l).Item("Quantity").ToString = "") AndAlso
                        (Not IsDBNull(ndisData.Rows(l + 1).Item("Quantity"))) AndAlso
                        Not (ndisData.Rows(l + 1).Item("Quantity").ToString = "") Then
                    ' Example: quantities 2 and 3 with UnitPrice 10 give adjustedPrice 20.
                    ' With a second Price of 30, UnitPrice becomes (20 + 30) / 5 = 10.
                    quantity = CDec(ndisData.Rows(l).Item("Quantity")) + CDec(ndisData.Rows(l + 1).Item("Quantity"))
                    ' A first line with quantity above 1 contributes UnitPrice times Quantity.
                    ' Otherwise its Price is used as it stands.
                    If CDec(ndisData.Rows(l).Item("Quantity")) > 1 Then
                        adjustedPrice = CDec(ndisData.Rows(l).Item("UnitPrice")) * CDec(ndisData.Rows(l).Item("Quantity"))
                    Else
                        adjustedPrice = CDec(ndisData.Rows(l).Item("Price"))
                    End If
                    ' The combined price is divided by the rounded total quantity. A total of 0
                    ' makes the Decimal division throw DivideByZeroException.
                    ndisData.Rows(l).Item("UnitPrice") = Math.Round((adjustedPrice + CDec(ndisData.Rows(l + 1).Item("Price").ToString)) / Math.Round(quantity, 2), 2).ToString
                End If
                ' Runs only when both rows have hours text. Hours without a colon make IndexOf
                ' return -1, and Substring then throws.
                If (Not IsDBNull(ndisData.Rows(l).Item("Hours"))) AndAlso
                        Not (ndisData.Rows(l).Item("Hours").ToString = "") AndAlso
                        (Not IsDBNull(ndisData.Rows(l + 1).Item("Hours"))) AndAlso
                        Not (ndisData.Rows(l + 1).Item("Hours").ToString = "") Then
                    hours1 = ndisData.Rows(l).Item("Hours").ToString
                    hours2 = ndisData.Rows(l + 1).Item("Hours").ToString
                    ' Hours hold "h:mm" text, and the minutes come from the last two
                    ' characters. Above 60 minutes, the first line's price is its hourly
                    ' UnitPrice times its hours.
                    If CDec(hours1.Substring(0, hours1.IndexOf(":"))) * 60 + CDec(Right(hours1, 2)) > 60 Then
                        totalMinutes = CDec(hours1.Substring(0, hours1.IndexOf(":"))) * 60 + CDec(Right(hours1, 2))
                        'use 1st line's price for adjusting price
                        adjustedPrice = Math.Round(CDec(ndisData.Rows(l).Item("UnitPrice")) * (totalMinutes / 60), 2)
                    Else
                        adjustedPrice = CDec(ndisData.Rows(l).Item("Price"))
                    End If
                    ' Example: 1:00 and 0:30 give 90 minutes. The first line is not over 60,
                    ' so adjustedPrice is its Price, say 50. With a second Price of 25,
                    ' UnitPrice = 75 / 1.5 hours = 50.
                    totalMinutes = (CDec(hours1.Substring(0, hours1.IndexOf(":"))) * 60 + CDec(Right(hours1, 2))) + (CDec(hours2.Substring(0, hours2.IndexOf(":"))) * 60 + CDec(Right(hours2, 2)))
                    ' recalculate  unit price
                    ndisData.Rows(l).Item("UnitPrice") = Math.Round((Math.Round(adjustedPrice, 2) + CDec(ndisData.Rows(l + 1).Item("Price").ToString)) / (totalMinutes / 60), 2).ToString
                End If

                ' Rows with quantities keep the summed Quantity, and Hours becomes 1 only if hours
                ' were merged too. Rows without quantities get Hours as "h:mm" text from the
                ' total. For example, 65 minutes gives "1:05" through PadLeft, and no hours at all
                ' gives "0:00".
                If quantity > 0 Then
                    ndisData.Rows(l).Item("Quantity") = quantity
                    If totalMinutes > 0 Then
                        ndisData.Rows(l).Item("Hours") = 1
                    Else
                        ndisData.Rows(l).Item("Hours") = ""
                    End If
                Else
                    ndisData.Rows(l).Item("Quantity") = ""
                    ndisData.Rows(l).Item("Hours") = CInt(Fix(totalMinutes / 60)).ToString + ":" + (totalMinutes Mod 60).ToString.PadLeft(2, "0"c)
                End If

                ' Names accumulate across repeated merges. For example, three merged rows give
                ' "A-B-C".
                ndisData.Rows(l).Item("Remove Column - PractitionerFullName") = ndisData.Rows(l).Item("Remove Column - PractitionerFullName") & "-" & ndisData.Rows(l + 1).Item("Remove Column - PractitionerFullName")

                ' AcceptChanges removes the deleted row from Rows, so Count and the l + 1 index
                ' move down. Without it, the deleted row would stay in place and reading it would
                ' throw DeletedRowInaccessibleException.
                ndisData.Rows(l + 1).Delete()
                ndisData.AcceptChanges()

            Else
                l = l + 1
            End If

        End While

        ' The view receives the same table instance that was changed in place.
        NDISView.NDISData = ndisData
    End Sub

End Class
