' Counts clients per medical condition, medication, supplement or referral reason and hands the
' counts to the view as a one-table DataSet. GetReportData reads the view's filtertype to pick a
' SQL template. It reads the view's filtervalue to fill the template's {0} slot with a lower bound
' on appointment date. It then runs the query through the command from getDBCommand and copies the
' reader's rows into a DataTable built from the reader's schema. A filter type or month value
' outside the handled cases returns before any query runs, so the view's reportdata stays as it
' was.
Option Strict Off
Option Explicit On

Imports DevExpress.Xpo
Imports MPLicense.Config
Imports System.Data

Public Class ClientStatsPresenter

    Private _view As IClientStats
    Public Sub New(view As IClientStats)
        _view = view
    End Sub

    ''' <summary>
    ''' getDBCommand must give a command whose Connection is set and not yet open, because it is
    ''' opened below and closed in the Finally.
    ''' </summary>
    Public Sub GetReportData()
        Dim cmd As IDbCommand = getDBCommand()
        cmd.CommandType = CommandType.Text

        ' Each template has a {0} slot that String.Format fills below, so any literal brace added
        ' to this SQL would have to be doubled.
        Dim Sqlstr As String = ""

        Dim filtertype As String = _view.filtertype

        ' Every query counts distinct clients. The inner SELECT DISTINCT with GROUP BY leaves one
        ' row per item and client, however many appointments join in, and the outer GROUP BY
        ' counts those rows. A client with condition X and five past appointments adds 1 to X, not
        ' 5.
        Select Case filtertype
            Case "Medical Condition"
                ' The INNER JOIN on Appointments drops clients with no appointment, and
                ' AppointmentDate <= GETDATE() keeps only appointments up to now. The {0} text
                ' follows that condition, so whatever fills it must begin with AND.
                Sqlstr = "SELECT a.MedicalConditionDescription AS [Medical Condition], " & _
                         "COUNT(a.ClientGUID) AS [Quantity] FROM (SELECT DISTINCT MedicalConditions.MedicalConditionDescription, " & _
                         "ClientMedicalConditions.ClientGUID FROM ClientMedicalConditions INNER JOIN MedicalConditions ON " & _
                         "ClientMedicalConditions.MedicalConditionGUID = MedicalConditions.MedicalConditionGUID INNER JOIN " & _
                         "Appointments ON ClientMedicalConditions.ClientGUID = Appointments.ClientGUID WHERE " & _
                         "Appointments.AppointmentDate <= GETDATE() {0} " & _
                         "GROUP BY MedicalConditions.MedicalConditionDescription , ClientMedicalConditions.ClientGUID) a " & _
                         "GROUP BY a.MedicalConditionDescription"
            Case "Medication"
                ' The count column is aliased Quantity, but the item column keeps its own name,
                ' Medication.
                Sqlstr = "SELECT a.Medication, " & _
                         "                                        " & _
                         " COUNT(a.ClientGUID) AS [Quantity]" & _
                         " " & _
                         "" & _
                         "FROM (SELECT DISTINCT Medications.Medication, " & _
                         "                       " & _
                         " ClientMedications.ClientGUID      " & _
                         " FROM ClientMedications      " & _
                         " INNER JOIN Medications      " & _
                         " ON ClientMedications.MedicationGUID = Medications.MedicationGUID " & _
                         "" & _
                         "                        INNER JOIN Appointments ON ClientMedications.ClientGUID  = " & _
                         "Appointments.ClientGUID     " & _
                         " WHERE Appointments.AppointmentDate <= GETDATE()" & _
                         " {0} " & _
                         "GROUP BY Medications.Medication, " & _
                         "ClientMedications.ClientGUID)" & _
                         "" & _
                         "" & _
                         "" & _
                         "                              " & _
                         "  a GROUP BY a.Medication"
            Case "Supplement"
                Sqlstr = "SELECT a.SupplementDescription AS [Supplement], " & _
                         "             " & _
                         " COUNT(a.ClientGUID) AS [Quantity]" & _
                         " " & _
                         "" & _
                         "FROM (SELECT DISTINCT Supplements.SupplementDescription, " & _
                         "            " & _
                         " ClientSupplements.ClientGUID      " & _
                         " FROM ClientSupplements      " & _
                         " INNER JOIN Supplements      " & _
                         " ON ClientSupplements.SupplementGUID = Supplements.SupplementGUID " & _
                         "" & _
                         "                        INNER JOIN Appointments ON ClientSupplements.ClientGUID = Appointments.ClientGUID      " & _
                         " WHERE Appointments.AppointmentDate <= GETDATE() {0} " & _
                         "GROUP BY Supplements.SupplementDescription, ClientSupplements.ClientGUID)  " & _
                         "" & _
                         "" & _
                         "" & _
                         "                 " & _
                         "   a GROUP BY a.SupplementDescription"
            Case "Referral Reason"
                Sqlstr = "SELECT a.ReferralReason AS [Referral Reason], " & _
                         "               " & _
                         " COUNT(a.ClientGUID) AS [Quantity]" & _
                         " " & _
                         "" & _
                         "FROM (SELECT DISTINCT ReferralReason.ReferralReason, " & _
                         "                " & _
                         " Referral.ClientGUID                " & _
                         " FROM Referral                " & _
                         " INNER JOIN ReferralReason    " & _
                         " ON ReferralReason.ReferralReasonGUID = Referral.ReferralReasonGUID " & _
                         "" & _
                         "                      INNER JOIN Appointments ON Referral.ClientGUID = Appointments.ClientGUID                " & _
                         " WHERE Appointments.AppointmentDate <= GETDATE() {0}" & _
                         " GROUP BY ReferralReason.ReferralReason, Referral.ClientGUID)" & _
                         "" & _
                         "" & _
                         "" & _
                         "                                " & _
                         "  a GROUP BY a.ReferralReason"
            Case Else
                Exit Sub
        End Select
        ' filtervalue is a look-back in months. 0 adds no lower bound, so all past appointments
        ' count, while 1, 3, 6 or 12 keep appointments from that many months ago up to now. For 3,
        ' a client counts only with an appointment between DATEADD(month, -3, GETDATE()) and
        ' GETDATE(). Any other value, including 2, 4 and 5, returns without running the query.
        Select Case _view.filtervalue
            Case 0
                cmd.CommandText = String.Format(Sqlstr, "")
            Case 1
                cmd.CommandText = String.Format(Sqlstr, " AND Appointments.AppointmentDate >= DATEADD(month, - 1, GETDATE())")
            Case 3
                cmd.CommandText = String.Format(Sqlstr, " AND Appointments.AppointmentDate >= DATEADD(month, - 3, GETDATE())")
            Case 6
                cmd.CommandText = String.Format(Sqlstr, " AND Appointments.AppointmentDate >= DATEADD(month, - 6, GETDATE())")
            Case 12
                cmd.CommandText = String.Format(Sqlstr, " AND Appointments.AppointmentDate >= DATEADD(month, - 12, GETDATE())")
            Case 2
                Exit Sub
            Case 4
                Exit Sub
            Case 5
                Exit Sub
            Case Else
                Exit Sub
        End Select

        ' The connection is opened before the Try, so a failed open skips the Finally and throws
        ' straight to the caller.
        cmd.Connection.Open()
        Try
            Dim rdr As IDataReader = cmd.ExecuteReader()
            Dim ds As New DataSet
            ' dt stays Nothing until the first row arrives, so a query with no rows sets
            ' reportdata to Nothing rather than to an empty table.
            Dim dt As DataTable = Nothing

            Do While rdr.Read

                If IsNothing(dt) Then
                    dt = New DataTable
                    Dim schemaTable As DataTable = rdr.GetSchemaTable()
                    For Each row As DataRow In schemaTable.Rows
                        ' Column types come from the schema's DataType names through Type.GetType,
                        ' which resolves core framework types such as System.String and
                        ' System.Int32 by name.
                        dt.Columns.Add(row("ColumnName").ToString(), System.Type.[GetType](row("DataType").ToString()))
                    Next
                End If

                Dim dr As DataRow = dt.NewRow()
                Dim values(dt.Columns.Count - 1) As Object
                rdr.GetValues(values)
                dr.ItemArray = values
                dt.Rows.Add(dr)
            Loop
            If Not IsNothing(dt) Then
                ds.Tables.Add(dt)
                _view.reportdata = ds
            Else
                _view.reportdata = Nothing
            End If

        Finally
            ' Runs whether reading succeeded or threw, so the connection is closed on every path
            ' after a successful open.
            cmd.Connection.Close()
        End Try
        cmd = Nothing

    End Sub
End Class
