' Drives a banking report screen through the IBankingReport view. Construction fills the view's
' lookup lists, and FillBankingReportList stores the date range and banked filter, then loads
' payments from a stored procedure. The loaded table is copied, given InvoiceID and
' InvoicePractitionerID columns, filled from a GeneralLedger join and handed to the view. Save
' later reads the view's payment table, takes the rows changed since that load, and writes each
' one's banked flag and date back to GeneralLedger.
Imports System.Data.SqlClient

<Serializable()> _
Public Class BankingReportPresenter
    Private _view As IBankingReport
    Private _paymentList As DataTable
    ''' <summary>
    ''' Copy of _paymentList with the two invoice columns added; this is what the view shows, while
    ''' _paymentList keeps only the procedure's own columns.
    ''' </summary>
    Private _paymentListClone As DataTable
    Private _startDate As Date
    Private _endDate As Date
    ''' <summary>
    ''' Report filter as used in GetBankingReport: 0 for all payments, 1 for not banked, 2 for
    ''' banked.
    ''' </summary>
    Private _bankedPayments As Integer
    Private _uow As DevExpress.Xpo.UnitOfWork

    Public Sub New(view As IBankingReport)
        ' Starts with an empty table, so PaymentList is not Nothing before the first report is
        ' loaded.
        Me.New(view, New DataTable)
    End Sub

    Private Sub New(view As IBankingReport, PaymentList As DataTable)
        _paymentList = PaymentList
        _view = view
        ' Init pushes payment types, locations, clients and invoices into the view before any
        ' report is run.
        Init()
    End Sub

    Private Property Uow As DevExpress.Xpo.UnitOfWork
        Get
            ' Created on first use over the default XPO data layer; the location and payment type
            ' collections share this one unit of work.
            If IsNothing(_uow) Then _uow = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
            Return _uow
        End Get
        Set(ByVal value As DevExpress.Xpo.UnitOfWork)
            _uow = value
        End Set
    End Property

    Private Sub Init()
        GetPaymentTypes()
        GetLocations()
        GetClients()
        GetInvoiceList()
    End Sub

    Private Sub GetInvoiceList()

        _view.InvoiceList = Data.vwInvoiceList.GetList

    End Sub

    Private Sub GetClients()

        _view.ClientList = Data.PermissionsManager.ClientList(False, False, True, False, True)

    End Sub


    Private Sub GetLocations()

        ' Only locations whose inactive and system fields both equal 0, sorted by location name
        ' ascending.
        _view.LocationsList = New DevExpress.Xpo.XPCollection(Of Data.Locations)(Uow, _
                                                                               DevExpress.Data.Filtering.CriteriaOperator.And( _
                                                                                   DevExpress.Data.Filtering.CriteriaOperator.Parse( _
                                                                                       "" & Data.Locations.Fields.LocationInactive.PropertyName & "= ?", 0), _
                                                                                   DevExpress.Data.Filtering.CriteriaOperator.Parse( _
                                                                                       "" & Data.Locations.Fields.System.PropertyName & "= ?", 0)), _
                                                                               New DevExpress.Xpo.SortProperty(Data.Locations.Fields.Location.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub

    Private Sub GetPaymentTypes()
        ' All payment types, with no filter or sort.
        _view.PaymentTypesList = New DevExpress.Xpo.XPCollection(Of Data.PaymentTypes)(Uow)

    End Sub

    Public Property PaymentList As DataTable
        Get
            Return _paymentList
        End Get
        Set(ByVal value As DataTable)
            _paymentList = value
        End Set
    End Property

    Public Sub FillBankingReportList(ByVal StartDate As Date, ByVal EndDate As Date, ByVal BankedPayments As Integer)
        _startDate = StartDate
        _endDate = EndDate
        _bankedPayments = BankedPayments
        ' The stored values are what GetBankingReport reads; it takes no arguments of its own.
        GetBankingReport()
    End Sub

    Private Sub GetBankingReport()

        ' With this permission the All procedures run; without it the ByUser procedures run with
        ' the view's UserID.
        Dim showAll = Data.PermissionsManager.HasPermission(Data.AppPermissions.UserManagement_ViewAllUserReports)

        Dim bankingReportStoredProcedureAll As String = "EXECUTE sp_BankingReportAll '{0}', '{1}'"

        Dim bankingReportStoredProcedureOneUser As String = "EXECUTE sp_BankingReportByUser '{0}', '{1}', {2}"

        ' New Procedures to filter on banked payments
        Dim bankingReportBankedStoredProcedureAll As String = "EXECUTE sp_BankingReportBankedAll '{0}', '{1}', {2}"

        Dim bankingReportBankedStoredProcedureOneUser As String = "EXECUTE sp_BankingReportBankedByUser '{0}', '{1}', {2}, {3}"
        Dim sqlCommandString As String = ""

        ' Cleared first, so if GetDataTableReport throws, _paymentList stays Nothing and Save
        ' skips ProcessChanges.
        _paymentList = Nothing

        ' The banked procedures receive _bankedPayments - 1, so filter 1 passes 0 and filter 2
        ' passes 1. A value outside 0 to 2 matches no case and leaves the command text empty.
        Select Case _bankedPayments
            Case 0 ' All Payments
                If showAll Then
                    ' The end date is sent as the following day, so an end date of the 10th is
                    ' passed as the 11th.
                    sqlCommandString = String.Format(bankingReportStoredProcedureAll, Format(_startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, _endDate), "yyyy-MM-dd"))
                Else
                    sqlCommandString = String.Format(bankingReportStoredProcedureOneUser, Format(_startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, _endDate), "yyyy-MM-dd"), _view.UserID)
                End If
            Case 1 ' Not Banked
                If showAll Then
                    sqlCommandString = String.Format(bankingReportBankedStoredProcedureAll, Format(_startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, _endDate), "yyyy-MM-dd"), _bankedPayments - 1)
                Else
                    sqlCommandString = String.Format(bankingReportBankedStoredProcedureOneUser, Format(_startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, _endDate), "yyyy-MM-dd"), _bankedPayments - 1, _view.UserID)
                End If
            Case 2 ' Banked 
                If showAll Then
                    sqlCommandString = String.Format(bankingReportBankedStoredProcedureAll, Format(_startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, _endDate), "yyyy-MM-dd"), _bankedPayments - 1)
                Else
                    sqlCommandString = String.Format(bankingReportBankedStoredProcedureOneUser, Format(_startDate, "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, _endDate), "yyyy-MM-dd"), _bankedPayments - 1, _view.UserID)
                End If
        End Select

        If Not Data.PermissionsManager.HasPermission(Data.AppPermissions.UserManagement_ViewAllUserReports) Then

            ' The flyout appears only for users who are limited to their own payments.
            _view.ShowFlyout()
        End If


        Dim db As New DataTableBuilder

        _paymentList = db.GetDataTableReport(sqlCommandString)

        If Not IsNothing(_paymentList) Then
            ' Copy keeps the added columns off _paymentList, which ProcessChanges later searches
            ' by GLGUID.
            _paymentListClone = AddColumnsToPaymentList(_paymentList.Copy)
            _paymentListClone = FillAdditionalColumns(_paymentListClone, _startDate, _endDate)
            _view.PaymentsList = _paymentListClone
        Else
            ' A failed or empty load clears the view's grid instead of leaving the previous report
            ' showing.
            _view.PaymentsList = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The new columns start as DBNull in every row, which FillAdditionalColumns relies on to tell
    ''' a first invoice match from later ones.
    ''' </summary>
    Private Function AddColumnsToPaymentList(paymentList As DataTable) As DataTable
        With paymentList.Columns
            .Add("InvoiceID", System.Type.GetType("System.String"))
            .Add("InvoicePractitionerID", System.Type.GetType("System.Int32"))
        End With

        Return paymentList
    End Function

    ''' <summary>
    ''' Builds the parameter through IDbCommand, so the code does not depend on a specific
    ''' provider's parameter type.
    ''' </summary>
    Private Shared Sub AddParameter(command As IDbCommand, name As String, value As Object)
        Dim parameter As IDbDataParameter = command.CreateParameter()
        parameter.ParameterName = name
        parameter.Value = value
        command.Parameters.Add(parameter)
    End Sub

    Private Function FillAdditionalColumns(paymentList As DataTable, startDate As Date, endDate As Date) As DataTable

        ' Pairs each payment entry (type 1) in the range with the invoice entry (type 2) it pays,
        ' through GeneralLedgerPayment. A payment linked to two invoices yields two rows. The
        ' range is at or after the start and before the day after the end, so the whole end day is
        ' included.
        Dim commandText As String = "SELECT GeneralLedger.GLGUID, GeneralLedger_1.GLID AS InvoiceID, GeneralLedger_1.GLPractitionerID FROM GeneralLedger INNER JOIN " & _
                                    "GeneralLedgerPayment ON GeneralLedger.GLGUID = GeneralLedgerPayment.GLGUID INNER JOIN GeneralLedger AS GeneralLedger_1 ON " & _
                                    "GeneralLedgerPayment.GLPaymentForGLGUID = GeneralLedger_1.GLGUID WHERE (GeneralLedger.GLTransactionTypeID = 1) " & _
                                    "AND (GeneralLedger_1.GLTransactionTypeID = 2) AND (GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @StartDate, 102) " & _
                                    "AND GeneralLedger.GLTransactionDateTime < CONVERT(DATETIME, @EndDate, 102))"

        Dim db As IDbCommand = MPLicense.Config.getDBCommand

        Dim dr As IDataReader
        Dim values As Object()
        Dim dr_row As DataRow
        Dim invoiceList As DataTable = Nothing
        Try
            db.CommandText = commandText
            AddParameter(db, "@StartDate", Format(startDate, "yyyy-MM-dd"))
            AddParameter(db, "@EndDate", Format(DateAdd(DateInterval.Day, 1, endDate), "yyyy-MM-dd"))
            With db
                .Connection.Open()
                dr = .ExecuteReader
                While dr.Read()
                    ' The table is built from the reader's schema on the first row. With no rows
                    ' it stays Nothing, and the payment table comes back with the new columns
                    ' still DBNull.
                    If invoiceList Is Nothing Then
                        invoiceList = New DataTable("Invoices")
                        Dim schema As DataTable = dr.GetSchemaTable()
                        For Each drow As DataRow In schema.Rows
                            invoiceList.Columns.Add(drow("ColumnName").ToString, System.Type.GetType(drow("DataType").ToString))
                        Next
                    End If
                    dr_row = invoiceList.NewRow()
                    ' The values array is sized to the column count so GetValues fills one whole
                    ' row.
                    ReDim values(invoiceList.Columns.Count - 1)
                    dr.GetValues(values)
                    dr_row.ItemArray = values
                    invoiceList.Rows.Add(dr_row)
                End While
            End With
        Finally
            ' Finally closes the connection even when opening, executing or reading throws.
            db.Connection.Close()
        End Try

        If Not IsNothing(invoiceList) Then
            For Each invoiceRow As DataRow In invoiceList.Rows
                For Each paymentRow As DataRow In paymentList.Rows
                    ' Every invoice row is checked against every payment row by GLGUID.
                    If Object.Equals(invoiceRow("GLGUID"), paymentRow("GLGUID")) Then
                        ' The first match writes the invoice id. A later match finds it set and
                        ' writes "Multiple" instead. For invoices A then B on one payment, the row
                        ' ends with "Multiple" and B's practitioner.
                        If IsDBNull(paymentRow("InvoiceID")) Then
                            paymentRow("InvoiceID") = invoiceRow("InvoiceID")
                            paymentRow("InvoicePractitionerID") = invoiceRow("GLPractitionerID")
                        Else
                            paymentRow("InvoiceID") = "Multiple"
                            paymentRow("InvoicePractitionerID") = invoiceRow("GLPractitionerID")
                        End If
                    End If
                Next
            Next

            ' Accepting here means the filled-in invoice values do not count as edits, so
            ' GetChanges in ProcessChanges sees only later changes.
            paymentList.AcceptChanges()
        End If

        Return paymentList

    End Function

    Private Sub ProcessChanges(paymentsList As DataTable)
        ' GetChanges returns Nothing when no row has been edited, so nothing is written.
        If Not IsNothing(paymentsList.GetChanges) Then

            Dim db As IDbCommand = MPLicense.Config.getDBCommand
            Dim commandTextSet As String = "UPDATE GeneralLedger SET GLPaymentBanked = 1, GLPaymentBankedDate = CONVERT(DATETIME, @BankedDate, 102) WHERE GLGUID = @GLGUID"
            Dim commandTextClear As String = "UPDATE GeneralLedger SET GLPaymentBanked = 0, GLPaymentBankedDate = Null WHERE GLGUID = @GLGUID"

            For Each changedRow As DataRow In paymentsList.GetChanges.Rows
                ' An update runs only for a changed row whose GLGUID is found in _paymentList,
                ' once per matching row there.
                For Each row As DataRow In _paymentList.Rows
                    If Object.Equals(changedRow("GLGUID"), row("GLGUID")) Then
                        Dim cmdText As String

                        ' The same command object is reused for every row, so the previous row's
                        ' parameters must be removed first.
                        db.Parameters.Clear()
                        ' A cleared banked date resets the flag to 0 and nulls the date. Any other
                        ' date sets the flag to 1 and stores that date as yyyy-MM-dd.
                        If IsDBNull(changedRow("GLPaymentBankedDate")) Then

                            cmdText = commandTextClear

                        Else

                            cmdText = commandTextSet
                            AddParameter(db, "@BankedDate", Format(changedRow("GLPaymentBankedDate"), "yyyy-MM-dd"))


                        End If
                        AddParameter(db, "@GLGUID", changedRow("GLGUID").ToString)

                        db.CommandText = cmdText
                        ' The connection is opened and closed around each single update.
                        db.Connection.Open()
                        db.ExecuteNonQuery()
                        db.Connection.Close()

                    End If

                Next
            Next
        End If
    End Sub

    Public Sub Save()

        Try
            If Not _paymentList Is Nothing Then
                ' The view's table is passed rather than the stored clone, so the edits made in
                ' the grid are what GetChanges finds.
                ProcessChanges(_view.PaymentsList)
            End If

        Catch ex As Exception
            ' All exceptions are caught here. The locking text gets its own notice; any other
            ' error is shown as it is, so a failed save is never taken for done.
            If ex.Message = "GeneralLedger was modified by another user." Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Payment Records have been altered since this screen was displayed.  Click ""GO"" again to refresh your data.", "Records updated by another user", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            Else
                DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "Save", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
        End Try

    End Sub

End Class
