' Builds chart data for one client: each consultation's seventy numeric fields joined to its
' appointment in start-time order, with rows dropped when none of the fields ticked in the view's
' chart list holds a positive value. GetChartData runs the query, then RemoveEmptyAppointments
' swaps blank and zero values and asks HasNumericValues, which uses IsFieldSelectedInList, whether
' each row is worth keeping. Because the filter reads the view's check states, the list box must
' be filled and ticked before GetChartData is called.
Imports System.Windows.Forms

Public Class ClientChartsPresenter

    Private ReadOnly _view As IClientCharts

    Public Sub New(ByVal view As IClientCharts)
        _view = view
    End Sub

    Private Sub New()
        'Prevent creating instances of this
        'this object requires a view to bind to
    End Sub

    ''' <summary>
    ''' The client Guid is written into the quoted literal of the WHERE clause in its default
    ''' hyphenated form.
    ''' </summary>
    Public Function GetChartData(ClientGUID As Guid) As DataTable
        Dim daChartData As New DataTableBuilder
        Dim strSQL As String = "SELECT Appointments.AppointmentDate, Appointments.ClientGUID, Appointments.AppointmentGUID, Appointments.AppointmentStartTime, Consultation.CNumeric1, Consultation.CNumeric2, " & _
                                  " Consultation.CNumeric3, Consultation.CNumeric4, Consultation.CNumeric5, Consultation.CNumeric6, Consultation.CNumeric7, Consultation.CNumeric8, " & _
                                  "  Consultation.CNumeric9, Consultation.CNumeric10, Consultation.CNumeric11, Consultation.CNumeric12, Consultation.CNumeric13, Consultation.CNumeric14, " & _
                                  "  Consultation.CNumeric15, Consultation.CNumeric16, Consultation.CNumeric17, Consultation.CNumeric18, Consultation.CNumeric19, Consultation.CNumeric20, " & _
                                  "  Consultation.CNumeric21, Consultation.CNumeric22, Consultation.CNumeric23, Consultation.CNumeric24, Consultation.CNumeric25, Consultation.CNumeric26, " & _
                                  "  Consultation.CNumeric27, Consultation.CNumeric28, Consultation.CNumeric29, Consultation.CNumeric30, Consultation.CNumeric31, Consultation.CNumeric32, " & _
                                  "  Consultation.CNumeric33, Consultation.CNumeric34, Consultation.CNumeric35, Consultation.CNumeric36, Consultation.CNumeric37, Consultation.CNumeric38, " & _
                                  "  Consultation.CNumeric39, Consultation.CNumeric40, Consultation.CNumeric41, Consultation.CNumeric42, Consultation.CNumeric43, Consultation.CNumeric44, " & _
                                  "  Consultation.CNumeric45, Consultation.CNumeric46, Consultation.CNumeric47, Consultation.CNumeric48, Consultation.CNumeric49, Consultation.CNumeric50, " & _
                                  "  Consultation.CNumeric51, Consultation.CNumeric52, Consultation.CNumeric53, Consultation.CNumeric54, Consultation.CNumeric55, Consultation.CNumeric56, " & _
                                  "  Consultation.CNumeric57, Consultation.CNumeric58, Consultation.CNumeric59, Consultation.CNumeric60, Consultation.CNumeric61, Consultation.CNumeric62, " & _
                                  "  Consultation.CNumeric63, Consultation.CNumeric64, Consultation.CNumeric65, Consultation.CNumeric66, Consultation.CNumeric67, Consultation.CNumeric68, " & _
                                  "  Consultation.CNumeric69, Consultation.CNumeric70 " & _
                                  " FROM Appointments INNER JOIN " & _
                                  "     Consultation ON Appointments.AppointmentGUID = Consultation.AppointmentGUID  " & _
                                  " WHERE Appointments.ClientGUID = '{0}'  " & _
                                  " ORDER BY Appointments.AppointmentStartTime "
        Dim dtChartData As DataTable = daChartData.GetDataTableReport(String.Format(strSQL, ClientGUID))
        RemoveEmptyAppointments(dtChartData)
        Return dtChartData
    End Function

    ''' <summary>
    ''' Works on the table in place. Rows to drop are collected first and removed after the loop,
    ''' since removing rows from a DataRowCollection while enumerating it would break the For Each.
    ''' </summary>
    Private Sub RemoveEmptyAppointments(ByVal daChartData As DataTable)
        Dim numberOfRows As Integer = 0
        Dim rowsToDelete As List(Of DataRow) = New List(Of DataRow)

        'go through each row, fix null values and flag row to delete
        For Each nRow As DataRow In daChartData.Rows
            numberOfRows = numberOfRows + 1

            'Set null values to zero
            For Each dc As DataColumn In daChartData.Columns
                If dc.ColumnName.StartsWith("CNumeric") Then
                    'Sometimes db returns null, other times it is DBNull.Value
                    If Not nRow(dc.ColumnName) Is DBNull.Value Then
                        ' Zero values become DBNull and DBNull becomes 0, so a zero reads as
                        ' blank; Convert.ToInt32 rounds, so 0.4 also counts as zero and is
                        ' blanked.
                        If (Convert.ToInt32(nRow(dc.ColumnName)) = 0) Or (nRow(dc.ColumnName) Is Nothing) Then
                            nRow(dc.ColumnName) = DBNull.Value
                        End If
                    Else
                        nRow(dc.ColumnName) = 0
                    End If
                End If
            Next

            If Not HasNumericValues(daChartData, nRow) Then
                rowsToDelete.Add(nRow)
            End If
        Next

        For Each rw As DataRow In rowsToDelete
            daChartData.Rows.Remove(rw)
        Next

        ' AcceptChanges marks the edited cells as unchanged, so the table handed back carries no
        ' pending edits.
        daChartData.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Compares each list item's value to the column name ignoring case and returns True only for a
    ''' checked match; a name with no item, or only unchecked ones, gives False.
    ''' </summary>
    Private Function IsFieldSelectedInList(ByVal fieldName As String) As Boolean
        For i As Integer = 0 To _view.ChartListBox.Items.Count - 1
            If _view.ChartListBox.Items.Item(i).Value.ToString.ToLower.Equals(fieldName.ToLower) Then
                If _view.ChartListBox.Items.Item(i).CheckState = CheckState.Checked Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Any column counts, not only CNumeric ones, if its name matches a checked item. CInt rounds,
    ''' so 0.4 gives 0 and does not count, nor does the 0 written for a former null; e.g. ticked
    ''' CNumeric1 = 0 and CNumeric2 = null both fail, so the row is removed.
    ''' </summary>
    Private Function HasNumericValues(ByVal daChartData As DataTable, ByVal theRow As DataRow) As Boolean
        For Each dc As DataColumn In daChartData.Columns

            If IsFieldSelectedInList(dc.ColumnName) = True Then
                If theRow.Item(dc.ColumnName) Is DBNull.Value = False Then
                    If CInt(theRow.Item(dc.ColumnName)) > 0 Then
                        Return True
                    End If
                End If
            End If

        Next

        Return False
    End Function

End Class
