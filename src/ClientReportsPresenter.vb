' Builds a SQL Server query over client records with their referral reasons, supplements,
' medications, medical conditions and ethnicity, runs it, and copies the rows into a DataSet that
' it hands to the view. The view supplies the filter choice and the user id, and receives the
' result. For users without the checked permission it also receives a ShowFlyout call. A filter of
' 0 runs the ungrouped query. Filters 1, 3, 6 and 12 run a grouped query that keeps only clients
' whose latest appointment falls within that many months. Either query can be narrowed to the
' clients listed in ClientAccess for the view's user.
Imports vellaLix.Data
Imports MPLicense

Public Class ClientReportsPresenter
    ''' <summary>
    ''' Only clients with ClientEntryTypeID 1 are returned, and Gender codes '1', '2', '3' and '9'
    ''' become 'M', 'F', 'I' and 'U', with anything else giving an empty string. The outer joins
    ''' keep clients that have no supplement, medication, referral or condition, leaving NULLs in
    ''' those columns. They also multiply rows: a client with one supplement, one referral, 2
    ''' medications and 3 conditions yields 6 rows.
    ''' </summary>
    Const strSQL As String = "SELECT Client.ClientGUID, Client.FirstName, Client.LastName, " & _
    "Gender = CASE WHEN Client.Gender = '1' THEN 'M' WHEN Client.Gender = '2' THEN 'F' WHEN Client.Gender = '3' THEN 'I' WHEN Client.Gender = '9' THEN 'U' ELSE '' END, " & _
    "Client.DateOfBirth, ReferralReason.ReferralReason, " & _
    "Supplements.SupplementDescription, Medications.Medication, MedicalConditions.MedicalConditionDescription, " & _
    " Ethnicity.Ethnicity,  Client.MailingList, " & _
    "ClientMedications.MedicationCurrent, ClientMedications.MedicationPast, ClientMedications.MedicationPastDate, " & _
    "ClientMedicalConditions.MedicalConditionCurrent, ClientMedicalConditions.MedicalConditionPast, ClientMedicalConditions.MedicalConditionPastDate " & _
    "FROM Supplements " & _
    "INNER JOIN ClientSupplements ON Supplements.SupplementGUID = ClientSupplements.SupplementGUID " & _
    "RIGHT OUTER JOIN Ethnicity RIGHT OUTER JOIN " & _
    "Client ON Ethnicity.EthnicityGUID = Client.EthnicityGUID ON ClientSupplements.ClientGUID = Client.ClientGUID " & _
    "LEFT OUTER JOIN Medications INNER JOIN ClientMedications ON Medications.MedicationGUID = ClientMedications.MedicationGUID ON " & _
    " Client.ClientGUID = ClientMedications.ClientGUID " & _
    "LEFT OUTER JOIN ReferralReason INNER JOIN Referral ON ReferralReason.ReferralReasonGUID = Referral.ReferralReasonGUID ON Client.ClientGUID = Referral.ClientGUID " & _
    "LEFT OUTER JOIN MedicalConditions INNER JOIN " & _
    "ClientMedicalConditions ON MedicalConditions.MedicalConditionGUID = ClientMedicalConditions.MedicalConditionGUID ON " & _
    " Client.ClientGUID = ClientMedicalConditions.ClientGUID " & _
    "WHERE     (Client.ClientEntryTypeID = 1)"

    ''' <summary>
    ''' Returns the same columns plus LastApptDate, the latest appointment date for each row group.
    ''' GROUP BY is left off here so that GetReportData can first append the user restriction to the
    ''' WHERE clause, which SQL requires to come before GROUP BY.
    ''' </summary>
    Const strSQLFiltered As String = "SELECT     Client.ClientGUID, Client.FirstName, Client.LastName, " & _
            "Gender = CASE WHEN Client.Gender = '1' THEN 'M' WHEN Client.Gender = '2' THEN 'F' WHEN Client.Gender = '3' THEN 'I' WHEN Client.Gender = '9' THEN 'U' ELSE '' END, " & _
            "Client.DateOfBirth, ReferralReason.ReferralReason, " & _
            "                      Supplements.SupplementDescription, Medications.Medication, MedicalConditions.MedicalConditionDescription, Ethnicity.Ethnicity, " & _
            "                       Client.MailingList, MAX(Appointments.AppointmentDate) AS LastApptDate, ClientMedications.MedicationCurrent, ClientMedications.MedicationPast, ClientMedications.MedicationPastDate, ClientMedicalConditions.MedicalConditionCurrent, " & _
            "ClientMedicalConditions.MedicalConditionPast, ClientMedicalConditions.MedicalConditionPastDate " & _
            "                      FROM         Ethnicity RIGHT OUTER JOIN " & _
            "                      Appointments RIGHT OUTER JOIN " & _
            "                      Client ON Appointments.ClientGUID = Client.ClientGUID ON Ethnicity.EthnicityGUID = Client.EthnicityGUID LEFT OUTER JOIN " & _
            "                      Supplements INNER JOIN " & _
            "                      ClientSupplements ON Supplements.SupplementGUID = ClientSupplements.SupplementGUID ON " & _
            "                       Client.ClientGUID = ClientSupplements.ClientGUID LEFT OUTER JOIN " & _
            "                      Medications INNER JOIN " & _
            "                      ClientMedications ON Medications.MedicationGUID = ClientMedications.MedicationGUID ON " & _
            "                       Client.ClientGUID = ClientMedications.ClientGUID LEFT OUTER JOIN " & _
            "                      ReferralReason INNER JOIN " & _
            "                      Referral ON ReferralReason.ReferralReasonGUID = Referral.ReferralReasonGUID ON Client.ClientGUID = Referral.ClientGUID LEFT OUTER JOIN " & _
            "                      MedicalConditions INNER JOIN " & _
            "                      ClientMedicalConditions ON MedicalConditions.MedicalConditionGUID = ClientMedicalConditions.MedicalConditionGUID ON " & _
            "                      Client.ClientGUID = ClientMedicalConditions.ClientGUID " & _
            "WHERE     (Client.ClientEntryTypeID = 1) "
    ''' <summary>
    ''' Supplies filtervalue and UserID, and receives reportdata.
    ''' </summary>
    Private _view As IClientReports
    Public Sub New(ByVal view As IClientReports)
        _view = view
    End Sub
    ''' <summary>
    ''' Builds the command text, runs it on a connection from Config and replaces the view's
    ''' reportdata with the result.
    ''' </summary>
    Public Sub GetReportData()
        Dim rdr As IDataReader
        Dim strMainSQL As String = strSQL
        Dim strFilteredSQL As String = strSQLFiltered
        Dim restrictToUser As Boolean = False

        ' Without this permission, both queries are limited to clients linked to the view's user,
        ' and the flag makes the command carry @UserID. The text is appended here, before GROUP
        ' BY, so that it stays inside the WHERE clause.
        If Not PermissionsManager.HasPermission4000 Then
            strMainSQL &= " AND Client.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = @UserID)"
            strFilteredSQL &= " AND Client.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = @UserID)"
            restrictToUser = True
            _view.ShowFlyout()
        End If

        ' Every non-aggregate column is grouped so that MAX(AppointmentDate) can be selected.
        ' Grouping on the raw Client.Gender keeps the CASE expression over it valid.
        strFilteredSQL &= "GROUP BY Client.ClientGUID, Client.FirstName, Client.LastName, Client.Gender, Client.DateOfBirth, ReferralReason.ReferralReason, " & _
        " Supplements.SupplementDescription, Medications.Medication, MedicalConditions.MedicalConditionDescription, Ethnicity.Ethnicity, " & _
        " Client.MailingList, ClientMedications.MedicationCurrent, ClientMedications.MedicationPast, ClientMedications.MedicationPastDate, " & _
        "ClientMedicalConditions.MedicalConditionCurrent, ClientMedicalConditions.MedicalConditionPast, ClientMedicalConditions.MedicalConditionPastDate "

        Dim cmd As IDbCommand = Config.getDBCommand
        cmd.CommandType = CommandType.Text
        If restrictToUser Then
            Dim userParam As IDbDataParameter = cmd.CreateParameter()
            userParam.ParameterName = "@UserID"
            ' A Nothing UserID is sent as DBNull. This matches no ClientAccess row, so the report
            ' comes back empty.
            userParam.Value = If(CObj(_view.UserID), CObj(DBNull.Value))
            cmd.Parameters.Add(userParam)
        End If
        ' filtervalue is the look-back period in months. A value of 0 means no appointment filter
        ' and uses the ungrouped query, which has no LastApptDate column.
        Select Case _view.filtervalue
            Case 0
                cmd.CommandText = strMainSQL
            Case 1
                ' HAVING tests the grouped maximum. With filter 1, a client whose latest
                ' appointment is more than one month before now is dropped, and a client with no
                ' appointments has a NULL maximum and is dropped too.
                cmd.CommandText = String.Format("{0} HAVING      (MAX(Appointments.AppointmentDate) >= DATEADD(month, - 1, GETDATE()))", strFilteredSQL)
            Case 3
                cmd.CommandText = String.Format("{0} HAVING      (MAX(Appointments.AppointmentDate) >= DATEADD(month, - 3, GETDATE()))", strFilteredSQL)
            Case 6
                cmd.CommandText = String.Format("{0} HAVING      (MAX(Appointments.AppointmentDate) >= DATEADD(month, - 6, GETDATE()))", strFilteredSQL)
            Case 12
                cmd.CommandText = String.Format("{0} HAVING      (MAX(Appointments.AppointmentDate) >= DATEADD(month, - 12, GETDATE()))", strFilteredSQL)
            Case 2

            Case 4

            Case 5

        End Select

        ' The connection belongs to the command; it is opened here and closed at the end of this
        ' method.
        cmd.Connection.Open()
        rdr = cmd.ExecuteReader

        Dim ds As New DataSet
        Dim table As DataTable = Nothing
        While rdr.Read()
            ' The table is built from the reader's schema only when the first row arrives, so a
            ' query with no rows leaves table as Nothing.
            If table Is Nothing Then
                table = New DataTable
                Dim schemaTable As DataTable = rdr.GetSchemaTable()
                For Each row As DataRow In schemaTable.Rows
                    ' Column names and .NET types come from the schema's ColumnName and DataType
                    ' entries, so the table matches whichever query ran, including LastApptDate
                    ' only for filtered queries.
                    table.Columns.Add(row.Item("ColumnName").ToString, Type.GetType(row("DataType").ToString))
                Next
            End If

            Dim aRow As DataRow = table.NewRow
            ' The array is sized to the column count, so GetValues fills one value per column in
            ' schema order, matching the columns added above.
            Dim values(table.Columns.Count - 1) As Object
            rdr.GetValues(values)

            aRow.ItemArray = values
            table.Rows.Add(aRow)
        End While

        ' The view receives Nothing rather than an empty DataSet when the query found no rows.
        If Not table Is Nothing Then
            ds.Tables.Add(table)
            _view.reportdata = ds
        Else
            _view.reportdata = Nothing
        End If

        cmd.Connection.Close()

        cmd = Nothing
    End Sub
End Class
