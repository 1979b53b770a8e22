' Builds a per-client outstanding-balance table from GeneralLedger and can split each balance into
' age buckets. GetOutstandingBalance runs the overall balance query on the caller's command.
' Depending on the report type, it then passes the result to a monthly or a 30/60/90-day aging
' step. Each aging step first calls GenerateQueries to rebuild the window query strings, then runs
' one query per window on the same command. It copies each window's balance into new columns of
' the overall table by matching ClientGUID. Windows are measured from _baseDate, except the
' current-month window, which uses Today.
Imports vellaLix.DTO
Imports vellaLix.Data
Imports System.Linq
Imports System.Data
Imports DevExpress.XtraEditors

Public Class OutstandingBalancePresenter
    Private _view As IOutstandingBalance

    ''' <summary>
    ''' Working copies of the window queries. GenerateQueries resets them from the templates and may
    ''' append a client filter, so each aging call starts again from the unfiltered text.
    ''' </summary>
    Private sqlTab As String = STR_SQLTAB
    Private sqlRemainder As String = STR_SQLRemainder
    ''' <summary>
    ''' Reference day for the 30/60/90 windows and the DateMinus properties. It is set once when the
    ''' presenter is constructed and never moves after that.
    ''' </summary>
    Private _baseDate As Date = Today
    ''' <summary>
    ''' Template for one date window, where {0} is the inclusive start and {1} is the exclusive end.
    ''' Balance is invoices (type 2) minus payments (type 1) plus refunds (type 3), each summed and
    ''' rounded to two places, ignoring InvoiceStatus 5 and 6. Payments and refunds are left-joined
    ''' onto invoices, so only clients with an invoice in the window appear. For example, invoices
    ''' of 100.00 and payments of 40.00 with no refunds give 60.00.
    ''' </summary>
    Private STR_SQLTAB As String = "SELECT x.ClientGUID, x.Balance FROM " _
                & "(SELECT a.ClientGUID, ROUND(a.Invoices,2) - ROUND(COALESCE (b.Payments, 0),2) + ROUND(COALESCE (c.Refunds, 0),2) AS Balance " _
                & "FROM (SELECT ClientGUID, SUM(GLAmount) AS Invoices FROM GeneralLedger WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 AND " _
                & " (GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, '{0}', 102)) AND " _
                & " (GeneralLedger.GLTransactionDateTime < CONVERT(DATETIME, '{1}', 102)) GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 2) ) " _
                & "AS a LEFT OUTER JOIN (Select ClientGUID, SUM(GLAmount) As Payments " _
                & "FROM GeneralLedger As GeneralLedger_1 WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 And " _
                & " (GeneralLedger_1.GLTransactionDateTime >= CONVERT(DATETIME, '{0}', 102)) AND " _
                & " (GeneralLedger_1.GLTransactionDateTime < CONVERT(DATETIME, '{1}', 102)) " _
                & "GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 1)) " _
                & "AS b ON a.ClientGUID = b.ClientGUID  Left OUTER JOIN " _
                & "(SELECT ClientGUID, SUM(GLAmount) AS Refunds FROM GeneralLedger AS GeneralLedger_2 " _
                & "WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 AND " _
                & " (GeneralLedger_2.GLTransactionDateTime >= CONVERT(DATETIME, '{0}', 102)) AND " _
                & " (GeneralLedger_2.GLTransactionDateTime < CONVERT(DATETIME, '{1}', 102)) GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 3) )" _
                & " AS c ON a.ClientGUID = c.ClientGUID ) AS x "

    ''' <summary>
    ''' Uses the same balance formula but with only an upper bound: {0} is the exclusive end, so
    ''' this covers everything older than the oldest dated window.
    ''' </summary>
    Private STR_SQLRemainder As String = "SELECT x.ClientGUID, x.Balance FROM (Select a.ClientGUID, ROUND(a.Invoices,2) - ROUND(COALESCE (b.Payments, 0),2) + ROUND(COALESCE (c.Refunds, 0),2) As Balance " _
        & "FROM (SELECT ClientGUID, SUM(GLAmount) AS Invoices FROM GeneralLedger WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 And " _
        & " (GeneralLedger.GLTransactionDateTime < CONVERT(DATETIME, '{0}', 102)) GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 2) ) AS a " _
        & " LEFT OUTER JOIN (Select ClientGUID, SUM(GLAmount) As Payments FROM GeneralLedger As GeneralLedger_1 " _
        & "WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 And " _
        & " (GeneralLedger_1.GLTransactionDateTime < CONVERT(DATETIME, '{0}', 102)) GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 1)) AS b ON a.ClientGUID = b.ClientGUID " _
        & " Left OUTER JOIN (Select ClientGUID, SUM(GLAmount) As Refunds FROM GeneralLedger As GeneralLedger_2 " _
        & "WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 And " _
        & " (GeneralLedger_2.GLTransactionDateTime < CONVERT(DATETIME, '{0}', 102)) GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 3) ) AS c ON a.ClientGUID = c.ClientGUID ) AS x"

    Public Sub New(ByVal view As IOutstandingBalance)
        _view = view

        Init()
    End Sub

    Private Sub Init()
        GetClientList()
    End Sub

    Private Sub GetClientList()
        _view.ClientList = PermissionsManager.ClientList(False, False, True, False, True)
    End Sub


    ''' <summary>
    ''' Returns one row per client whose all-time balance is non-zero, with ClientGUID and
    ''' Outstanding. Aging columns are added when ReportType is 0 (monthly) or 1 (30/60/90); any
    ''' other value returns the base table alone. If the query fails, the message is shown and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetOutstandingBalance(ByVal cmd As IDbCommand, ByVal ReportType As Integer) As DataTable
        ' Uses the invoice-minus-payments-plus-refunds formula with no date bounds. The final
        ' WHERE drops zero balances, so settled clients get no row and therefore no aging values.
        Dim balanceSQL As String = "SELECT x.ClientGUID, x.Outstanding FROM " _
                & "(SELECT a.ClientGUID, ROUND(a.Invoices,2) - ROUND(COALESCE (b.Payments, 0),2) + ROUND(COALESCE (c.Refunds, 0),2) AS Outstanding " _
                & "FROM (SELECT ClientGUID, SUM(GLAmount) AS Invoices FROM GeneralLedger WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 2)) " _
                & "AS a LEFT OUTER JOIN (SELECT ClientGUID, SUM(GLAmount) AS Payments FROM GeneralLedger AS GeneralLedger_1 WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 GROUP BY ClientGUID, GLTransactionTypeID " _
                & "HAVING (GLTransactionTypeID = 1)) AS b ON a.ClientGUID = " _
                & "b.ClientGUID  Left OUTER JOIN (SELECT ClientGUID, SUM(GLAmount) AS Refunds FROM GeneralLedger AS GeneralLedger_2 " _
                & "WHERE InvoiceStatus <> 5 AND InvoiceStatus <> 6 GROUP BY ClientGUID, GLTransactionTypeID HAVING (GLTransactionTypeID = 3)) AS " _
                & "c ON a.ClientGUID = c.ClientGUID ) AS x WHERE x.Outstanding <> 0 "

        ' Without the all-clients permission, rows are limited to clients the view's user can
        ' access with Demographics above zero. Single quotes in the user ID are doubled because it
        ' sits inside a quoted SQL literal.
        If Not PermissionsManager.HasPermission(PermissionCodes.AllClients) Then
            balanceSQL += String.Format(" AND x.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}' AND Demographics > 0)", Convert.ToString(_view.UserID).Replace("'", "''"))
            _view.ShowFlyout()
        End If

        Dim outstandingBalanceTable As New DataTable

        Try
            With cmd
                .CommandType = CommandType.Text
                .CommandText = balanceSQL
                ' The caller's command must already carry a connection. The Finally closes it on
                ' both paths, including before Nothing is returned from the Catch.
                .Connection.Open()
                outstandingBalanceTable.Load(.ExecuteReader)
            End With
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message, "GetOutstandingBalance")
            Return Nothing
        Finally
            cmd.Connection.Close()
        End Try

        ' Each aging step opens the command's connection again itself, after the Finally above has
        ' closed it.
        Select Case ReportType
            Case 0
                outstandingBalanceTable = ProcessAgedBalanceMonthly(cmd, outstandingBalanceTable)
            Case 1
                outstandingBalanceTable = ProcessAgedBalance306090(cmd, outstandingBalanceTable)
        End Select
        Return outstandingBalanceTable
    End Function

    ''' <summary>
    ''' Windows count back from _baseDate: 0_30 is [-30, 1) days, so it includes _baseDate, 31_60 is
    ''' [-60, -30), 61_90 is [-90, -60), and Over90 is everything before -90.
    ''' A cell stays DBNull when the client has no invoices in that window.
    ''' </summary>
    Private Function ProcessAgedBalance306090(ByVal cmd As IDbCommand, ByRef dt As DataTable) As DataTable
        Dim Table1 As New DataTable
        Dim Table2 As New DataTable
        Dim Table3 As New DataTable
        Dim Table4 As New DataTable

        ' Rebuilds sqlTab and sqlRemainder, adding the user filter when needed, before any window
        ' query is formatted.
        GenerateQueries()

        With cmd
            .Connection.Open()

            ' The upper bound is the day after _baseDate, so the whole base day falls in 0_30.
            ' Counting _baseDate as day 100, 0_30 spans day 70 up to day 101, 31_60 spans days 40
            ' to 70, 61_90 spans days 10 to 40, and Over90 is everything before day 10.
            .CommandText = String.Format(sqlTab, Format(DateMinus30, "yyyy-MM-dd"), Format(_baseDate.AddDays(1), "yyyy-MM-dd"))
            Table1.Load(.ExecuteReader)

            .CommandText = String.Format(sqlTab, Format(DateMinus60, "yyyy-MM-dd"), Format(DateMinus30, "yyyy-MM-dd"))
            Table2.Load(.ExecuteReader)

            .CommandText = String.Format(sqlTab, Format(DateMinus90, "yyyy-MM-dd"), Format(DateMinus60, "yyyy-MM-dd"))
            Table3.Load(.ExecuteReader)

            ' sqlRemainder takes only an upper bound, so Over90 has no lower limit on history.
            .CommandText = String.Format(sqlRemainder, Format(DateMinus90, "yyyy-MM-dd"))
            Table4.Load(.ExecuteReader)

            .Connection.Close()

        End With


        ' The columns are added to the passed table itself. That table must not already contain
        ' these names, since adding a duplicate column name throws.
        dt.Columns.Add("0_30", Type.GetType("System.Double"))
        dt.Columns.Add("31_60", Type.GetType("System.Double"))
        dt.Columns.Add("61_90", Type.GetType("System.Double"))
        dt.Columns.Add("Over90", Type.GetType("System.Double"))

        ' Each window row is matched to base rows by ClientGUID. A client missing from the base
        ' table is dropped, and a client with no row in a window keeps DBNull in that column. A
        ' window balance may be zero or negative because the window query has no condition on
        ' Balance.
        For Each row1 As DataRow In Table1.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("0_30") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table2.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("31_60") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table3.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("61_90") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table4.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("Over90") = row1("Balance")
                End If
            Next
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Resets both working strings from the templates on every call, so filters never pile up
    ''' across reports. Users without the checked permission get a ClientAccess filter on UserID
    ''' only, and the flyout is shown.
    ''' </summary>
    Private Sub GenerateQueries()

        sqlTab = STR_SQLTAB
        sqlRemainder = STR_SQLRemainder

        If Not PermissionsManager.HasPermission4000() Then
            ' Each template ends with the outer x alias, so the WHERE can simply be appended and
            ' applies to the final rows.
            sqlTab += String.Format(" WHERE ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", Convert.ToString(_view.UserID).Replace("'", "''"))
            sqlRemainder += String.Format(" WHERE ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", Convert.ToString(_view.UserID).Replace("'", "''"))
            _view.ShowFlyout()
        End If

    End Sub

    ''' <summary>
    ''' Splits balances by calendar month: Current runs from the first of this month through today,
    ''' then come the three previous whole months, then everything earlier. For a day in May,
    ''' Current covers May 1 through that day, LastMonth is April, 2MonthsAgo is March, 3MonthsAgo
    ''' is February, and Over3MonthsAgo is everything before February 1.
    ''' </summary>
    Private Function ProcessAgedBalanceMonthly(ByVal cmd As IDbCommand, ByVal dt As DataTable) As DataTable
        Dim Table0 As New DataTable
        Dim Table1 As New DataTable
        Dim Table2 As New DataTable
        Dim Table3 As New DataTable
        Dim Table4 As New DataTable

        GenerateQueries()

        With cmd
            .Connection.Open()
            ' The current-month window uses Today, with the next day as its exclusive end so that
            ' today's entries are included.
            .CommandText = String.Format(sqlTab, Format(New Date(Today.Year, Today.Month, 1), "yyyy-MM-dd"), Format(DateAdd(DateInterval.Day, 1, Today), "yyyy-MM-dd"))
            Table0.Load(.ExecuteReader)

            Dim prevDate As Date = DateAdd(DateInterval.Month, -1, _baseDate)
            ' Each past month runs from its first day up to the first day of the following month.
            ' Only prevDate's year and month are used, so it does not matter when DateAdd clamps a
            ' 31st to a shorter month.
            .CommandText = String.Format(sqlTab, Format(New Date(prevDate.Year, prevDate.Month, 1), "yyyy-MM-dd"), Format(DateAdd(DateInterval.Month, 1, New Date(prevDate.Year, prevDate.Month, 1)), "yyyy-MM-dd"))
            Table1.Load(.ExecuteReader)

            prevDate = DateAdd(DateInterval.Month, -2, _baseDate)
            .CommandText = String.Format(sqlTab, Format(New Date(prevDate.Year, prevDate.Month, 1), "yyyy-MM-dd"), Format(DateAdd(DateInterval.Month, 1, New Date(prevDate.Year, prevDate.Month, 1)), "yyyy-MM-dd"))
            Table2.Load(.ExecuteReader)

            prevDate = DateAdd(DateInterval.Month, -3, _baseDate)
            .CommandText = String.Format(sqlTab, Format(New Date(prevDate.Year, prevDate.Month, 1), "yyyy-MM-dd"), Format(DateAdd(DateInterval.Month, 1, New Date(prevDate.Year, prevDate.Month, 1)), "yyyy-MM-dd"))
            Table3.Load(.ExecuteReader)

            ' prevDate still holds the month three back, so the remainder covers everything before
            ' that month's first day.
            .CommandText = String.Format(sqlRemainder, Format(New Date(prevDate.Year, prevDate.Month, 1), "yyyy-MM-dd"))
            Table4.Load(.ExecuteReader)
            .Connection.Close()
        End With


        dt.Columns.Add("Current", Type.GetType("System.Double"))
        dt.Columns.Add("LastMonth", Type.GetType("System.Double"))
        dt.Columns.Add("2MonthsAgo", Type.GetType("System.Double"))
        dt.Columns.Add("3MonthsAgo", Type.GetType("System.Double"))
        dt.Columns.Add("Over3MonthsAgo", Type.GetType("System.Double"))

        ' Uses the same ClientGUID matching as the 30/60/90 step. A client with no activity in a
        ' month keeps DBNull in that month's column.
        For Each row1 As DataRow In Table0.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("Current") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table1.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("LastMonth") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table2.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("2MonthsAgo") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table3.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("3MonthsAgo") = row1("Balance")
                End If
            Next
        Next

        For Each row1 As DataRow In Table4.Rows
            For Each row2 As DataRow In dt.Rows
                If row1("ClientGUID").Equals(row2("ClientGUID")) Then
                    row2("Over3MonthsAgo") = row1("Balance")
                End If
            Next
        Next

        Return dt


    End Function

    ''' <summary>
    ''' Start of 0_30 and end of 31_60. All three DateMinus properties count calendar days back from
    ''' _baseDate, not months.
    ''' </summary>
    Public ReadOnly Property DateMinus30 As Date
        Get
            Return _
                DateAdd(DateInterval.Day, -30, _baseDate)
        End Get
    End Property

    Public ReadOnly Property DateMinus60 As Date
        Get
            Return _
                DateAdd(DateInterval.Day, -60, _baseDate)
        End Get
    End Property

    Public ReadOnly Property DateMinus90 As Date
        Get
            Return _
                DateAdd(DateInterval.Day, -90, _baseDate)
        End Get
    End Property


End Class
