' Finds the records that still refer to one maintenance-table entry and hands them to a view as a
' DataTable. Init loads the client list, then picks a query by the view's TableToProcess. The
' query is keyed on RecordID, or for two tables on the integer IntRecordID; Init stores it in
' _strSQL and runs FillList. Because the query lives in that field, calling the public FillList
' again reruns the last query Init chose. An empty result reaches the view as Nothing rather than
' as an empty table.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports vellaLix.Data
Imports MPLicense

Public Class RelatedRecordsPresenter
    ''' <summary>
    ''' Holds the result of the latest FillList; reset to Nothing at the start of each run.
    ''' </summary>
    Private _dt As DataTable
    ''' <summary>
    ''' Query chosen by Init and read by FillList. It stays Nothing when TableToProcess matches no
    ''' case.
    ''' </summary>
    Private _strSQL As String
    Private _view As IRelatedRecords
    ''' <summary>
    ''' Construction does all the work. The view must already expose TableToProcess, RecordID or
    ''' IntRecordID, and SecondTableToCheck, because Init reads them at once.
    ''' </summary>
    Public Sub New(view As IRelatedRecords)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' Runs before any query, so the view gets its client list even when the table type has no
        ' configured query.
        FillClientList()
        ' Exactly one case matches, and every configured case ends by calling FillList, so
        ' RelatedRecords is set once per construction.
        Select Case _view.TableToProcess
            ' Each case names the child table and foreign-key column that refer to the chosen
            ' record. The GUID is embedded as quoted text, so the database compares against
            ' RecordID's ToString form.
            Case ApplicationEnums.MaintenanceTables.Account
                _strSQL = String.Format("SELECT * FROM Items WHERE (AccountGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.BenefitType
                _strSQL = String.Format("SELECT * FROM Client WHERE (BenefitTypeGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.CancellationReason
                _strSQL = String.Format("SELECT * FROM Appointments WHERE (CancellationReasonGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Ethnicity
                _strSQL = String.Format("SELECT * FROM Client WHERE (EthnicityGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.HealthFund
                _strSQL = String.Format("SELECT * FROM Client WHERE (HealthFundGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Item
                _strSQL = String.Format("SELECT * FROM InvoicesItems WHERE (ItemGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.MaritalStatus
                _strSQL = String.Format("SELECT * FROM Client WHERE (MaritalStatusGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.MedicalCondition
                _strSQL = String.Format("SELECT * FROM ClientMedicalConditions WHERE (MedicalConditionGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Medication
                _strSQL = String.Format("SELECT * FROM ClientMedications WHERE (MedicationGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.MeetingType
                _strSQL = String.Format("SELECT * FROM Appointments WHERE (ClientGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Occupation
                _strSQL = String.Format("SELECT * FROM Client WHERE (OccupationGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.PaymentType
                ' Payment types are referenced from two tables. The view's SecondTableToCheck flag
                ' picks which one this run queries: ledger entries when False, clients' preferred
                ' payment type when True.
                If Not _view.SecondTableToCheck Then
                    _strSQL = String.Format("SELECT * FROM GeneralLedger WHERE (GLPaymentTypeGUID = '{0}')", _view.RecordID.ToString)
                    FillList()
                ElseIf _view.SecondTableToCheck Then
                    _strSQL = String.Format("SELECT * FROM Client WHERE (PreferredPaymentTypeGUID = '{0}')", _view.RecordID.ToString)
                    FillList()
                End If
            Case ApplicationEnums.MaintenanceTables.PhoneType
                _strSQL = String.Format("SELECT * FROM Phone WHERE (PhoneTypeGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Postcode
                _strSQL = String.Format("SELECT * FROM Address WHERE (PostcodeGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.ReferralSource
                _strSQL = String.Format("SELECT * FROM Referrers WHERE (ReferralSourceGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.ReferralReason
                _strSQL = String.Format("SELECT * FROM Referral WHERE (ReferralReasonGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Referrer
                ' Unlike most cases, this returns a display-ready list: referrer and client full
                ' names plus referral details under readable aliases. The inner joins drop
                ' referrals whose client or referrer row is missing, while the outer join keeps
                ' referrals that have no reason.
                _strSQL = String.Format("SELECT Referrers.ReferrerGUID, Referrers.ReferrerFirstName + ' ' + Referrers.ReferrerLastName AS Referrer, " & _
                                        "Client.FirstName + ' ' + Client.LastName AS Client, Referral.ReferralDate AS [Referral Date], Referral.ClientGUID, " & _
                                        "Referral.ReferralDetails AS Details, ReferralReason.ReferralReason AS [Referral Reason], " & _
                                        "Referral.IsCurrentReferral AS [Current Referral], Referral.ReferralATAPSNo AS [ATAPS No.], " & _
                                        "Referral.EAPReferralQtyUsed AS [Referral Qty Used], Referral.EAPReferralNumber AS [Referral No.], " & _
                                        "Referral.ReferralDurationNoOfVisits AS [No of Visits], Referral.ReferralDurationMonths AS Duration " & _
                                        "FROM   Referrers INNER JOIN  Referral ON Referrers.ReferrerGUID = Referral.ReferrerGUID INNER JOIN  Client ON " & _
                                        "Referral.ClientGUID = Client.ClientGUID LEFT OUTER JOIN ReferralReason ON Referral.ReferralReasonGUID = " & _
                                        "ReferralReason.ReferralReasonGUID WHERE (Referrers.ReferrerGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Supplement
                _strSQL = String.Format("SELECT * FROM ClientSupplements WHERE (SupplementGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.ThirdPartyBiller
                _strSQL = String.Format("SELECT * FROM GeneralLedger WHERE (ClientGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Title
                _strSQL = String.Format("SELECT * FROM Client WHERE (ClientTitleGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.AlertType
                _strSQL = String.Format("SELECT * FROM AlertType WHERE (AlertTypeGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.AlertGroup
                ' Alert groups are looked up in the AlertType table through its AlertGroupGUID
                ' column.
                _strSQL = String.Format("SELECT * FROM AlertType WHERE (AlertGroupGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Resources
                _strSQL = String.Format("SELECT ClientGUID, ResourceDueDate FROM ClientResources WHERE (ResourceGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.CustomList
                _strSQL = String.Format("SELECT * FROM CustomListItem WHERE (CustomListGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.CustomListField
                ' Custom list fields and items are both checked against CustomListValue, each by
                ' its own key column.
                _strSQL = String.Format("SELECT * FROM CustomListValue WHERE (CustomListFieldGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.CustomListItem
                _strSQL = String.Format("SELECT * FROM CustomListValue WHERE (CustomListItemGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.StateRegion
                ' State regions and appointment statuses are keyed by integer, so IntRecordID is
                ' inserted unquoted instead of RecordID.
                _strSQL = String.Format("SELECT * FROM Postcode WHERE (StateID = {0})", _view.IntRecordID)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Task
                _strSQL = String.Format("SELECT * FROM Task WHERE (TaskTemplate = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Segment
                _strSQL = String.Format("SELECT * FROM ClientSegments WHERE (SegmentGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.AppointmentStatus
                ' Lists the client name as "Last, First" with the appointment date. The left join
                ' keeps appointments with no matching client, and their name comes back null.
                _strSQL = String.Format("SELECT C.LastName + ', ' + C.FirstName AS [ClientName], [AppointmentDate] FROM Appointments A LEFT OUTER JOIN Client C ON A.ClientGUID = C.ClientGUID WHERE (StatusID = {0})", _view.IntRecordID)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Snippets
                _strSQL = String.Format("SELECT * FROM Snippets WHERE (SnippetCategory = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.CategoryExpense
                _strSQL = String.Format("SELECT * FROM Expenses WHERE (CategoryExpenseGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.GSTCode
                _strSQL = String.Format("SELECT * FROM Items WHERE (GSTCodeGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case ApplicationEnums.MaintenanceTables.Referral
                _strSQL = String.Format("SELECT * FROM Appointments WHERE (AppointmentReferralGUID = '{0}')", _view.RecordID.ToString)
                FillList()
            Case Else
                ' An unmatched table type only shows a message. _strSQL is not set and FillList is
                ' not called, so RelatedRecords is left as the view had it.
                MsgBox(_view.TableToProcess & " - not configured")
        End Select
    End Sub

    Private Sub FillClientList()
        _view.ClientList = PermissionsManager.ClientList(False, False, True, False, False)
    End Sub
    Private Sub LoadDataTable(ds As DataSet)
        Try
            If ds.Tables(0).Rows.Count = 0 Then
                _view.RelatedRecords = Nothing
            Else
                _view.RelatedRecords = ds.Tables(0)
            End If
        Catch
            _view.RelatedRecords = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs _strSQL as plain text and copies every row into a new DataTable whose columns match the
    ''' reader's schema, then assigns that table to the view. The table is created on the first row,
    ''' so zero rows leave _dt Nothing and the view receives Nothing.
    ''' </summary>
    Public Sub FillList()
        Dim strSQL As String = String.Empty
        Dim _reader As IDataReader
        Dim dbCommand As IDbCommand = Config.getDBCommand
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = _strSQL
        dbCommand.Connection.Open()
        _reader = dbCommand.ExecuteReader()
        ' Cleared so a rerun never appends to or shows rows from a previous query.
        _dt = Nothing

        While _reader.Read = True
            If _dt Is Nothing Then
                'Build our schema
                _dt = New DataTable("dt1")

                'Create our dataTable schema
                Dim _SchemaDataTable As DataTable = _reader.GetSchemaTable()
                ' Each column takes the name and .NET type the reader reports for that field.
                For Each column As DataRow In _SchemaDataTable.Rows
                    _dt.Columns.Add(column("ColumnName").ToString, Type.GetType(column("DataType").ToString))
                Next
            End If

            Dim _dr As DataRow = _dt.NewRow
            ' Sized to the column count so GetValues fills the whole row in field order.
            Dim itemArray As Object() = New Object(_dt.Columns.Count - 1) {}
            _reader.GetValues(itemArray)
            'Load the data values into the datatable
            _dr.ItemArray = itemArray
            _dt.Rows.Add(_dr)
        End While

        If Not IsNothing(_dt) Then
            _view.RelatedRecords = _dt
        Else
            _view.RelatedRecords = Nothing
        End If

        ' The connection is closed only after the table has been handed to the view.
        If dbCommand.Connection.State <> ConnectionState.Closed Then
            dbCommand.Connection.Close()
        End If
        dbCommand = Nothing
    End Sub
End Class
