' Builds and runs a referral income report. Init assembles SQL templates for client referrers,
' medical referrers and both combined. GetReferralValueReport picks one by ReportType and fills
' {0} and {1} with StartDate and EndDate after doubling quotes. It then opens the caller's command
' connection and loads the rows into a DataTable. Income is the sum of ledger amounts with
' transaction type 2 inside the date range, grouped by the referrer's full name.
Imports System.Text
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DevExpress.XtraScheduler.Outlook.Export
Imports DevExpress.XtraEditors.Filtering.Templates
Imports System.Data.Common

Public Class ReferralValueReportPresenter


    ''' <summary>
    ''' Start and end dates are held as text and placed inside CONVERT(DATETIME, '...', 102), which
    ''' expects the ANSI yyyy.mm.dd form. The end date is an exclusive bound.
    ''' </summary>
    Private _endDate As String
    Public Property StartDate() As String
        Get
            Return Me._startDate
        End Get
        Set(ByVal Value As String)
            Me._startDate = Value
        End Set
    End Property
    Private _startDate As String
    Public Property EndDate() As String
        Get
            Return Me._endDate
        End Get
        Set(ByVal Value As String)
            Me._endDate = Value
        End Set
    End Property
    ''' <summary>
    ''' SQL templates with {0} for the start date and {1} for the end date. Init rebuilds them.
    ''' </summary>
    Dim str_ReferralValueReport_Medical As New System.Text.StringBuilder
    Dim str_ReferralValueReport_Client As New System.Text.StringBuilder
    Dim str_ReferralValueReport_All As New System.Text.StringBuilder

    Private _view As IReferralValueReport

    Public Sub New(ByVal view As IReferralValueReport)
        _view = view

        ' The templates are ready before the first report runs.
        Init()
    End Sub
    Private Sub Init()
        ' Clearing each builder first lets Init run again without appending the SQL twice.
        str_ReferralValueReport_Client.Length = 0
        str_ReferralValueReport_Client.Append(" SELECT Client_Referrer.firstname + ' '")
        str_ReferralValueReport_Client.Append("       + Client_Referrer.lastname      AS ReferrerName,")
        str_ReferralValueReport_Client.Append("       'Client' AS ReferrerType,")
        str_ReferralValueReport_Client.Append("       Sum(generalledger.glamount) AS Income")
        str_ReferralValueReport_Client.Append(" FROM   client")
        str_ReferralValueReport_Client.Append("       INNER JOIN generalledger")
        str_ReferralValueReport_Client.Append("               ON client.clientguid = generalledger.clientguid")
        ' This self-join follows referredbyclient to the referring client's row. Through the inner
        ' join, clients with no referring client drop out.
        str_ReferralValueReport_Client.Append("       INNER JOIN client AS Client_Referrer")
        str_ReferralValueReport_Client.Append("               ON client.referredbyclient = Client_Referrer.clientguid")
        str_ReferralValueReport_Client.Append(" WHERE  ( generalledger.gltransactiondatetime >=")
        str_ReferralValueReport_Client.Append("                CONVERT(DATETIME, '{0}', 102) )")
        str_ReferralValueReport_Client.Append("       AND ( generalledger.gltransactiontypeid = 2 )")
        str_ReferralValueReport_Client.Append("       AND ( generalledger.gltransactiondatetime <")
        str_ReferralValueReport_Client.Append("                 CONVERT(DATETIME, '{1}', 102) )")
        str_ReferralValueReport_Client.Append(" GROUP  BY Client_Referrer.firstname + ' '")
        str_ReferralValueReport_Client.Append("          + Client_Referrer.lastname")
        str_ReferralValueReport_Medical.Length = 0
        str_ReferralValueReport_Medical.Append(" SELECT referrers.referrerfirstname + ' '")
        str_ReferralValueReport_Medical.Append("       + referrers.referrerlastname AS ReferrerName,")
        str_ReferralValueReport_Medical.Append("       'Medical' AS ReferrerType,")
        str_ReferralValueReport_Medical.Append("       Sum(generalledger.glamount)  AS Income")
        str_ReferralValueReport_Medical.Append(" FROM   client")
        ' Each client's income goes to one referral: the current one, else the latest.
        str_ReferralValueReport_Medical.Append("       INNER JOIN referral")
        ' Sorting iscurrentreferral descending puts the current referral first, then the newest
        ' referraldate. A client with no referral row drops out of the inner join.
        str_ReferralValueReport_Medical.Append("               ON referral.referralguid = (SELECT TOP 1 r.referralguid FROM referral AS r")
        str_ReferralValueReport_Medical.Append("                   WHERE r.clientguid = client.clientguid ORDER BY r.iscurrentreferral DESC, r.referraldate DESC)")
        str_ReferralValueReport_Medical.Append("       INNER JOIN generalledger")
        str_ReferralValueReport_Medical.Append("               ON client.clientguid = generalledger.clientguid")
        str_ReferralValueReport_Medical.Append("       INNER JOIN referrers")
        str_ReferralValueReport_Medical.Append("               ON referral.referrerguid = referrers.referrerguid")
        str_ReferralValueReport_Medical.Append(" WHERE  ( generalledger.gltransactiondatetime >=")
        str_ReferralValueReport_Medical.Append("                CONVERT(DATETIME, '{0}', 102) )")
        str_ReferralValueReport_Medical.Append("       AND ( generalledger.gltransactiontypeid = 2 )")
        str_ReferralValueReport_Medical.Append("       AND ( generalledger.gltransactiondatetime <")
        str_ReferralValueReport_Medical.Append("                 CONVERT(DATETIME, '{1}', 102) )")
        str_ReferralValueReport_Medical.Append(" GROUP  BY referrers.referrerfirstname + ' '")
        str_ReferralValueReport_Medical.Append("          + referrers.referrerlastname  ")
        ' The combined query is built after the other two, so it joins their finished text. UNION
        ' ALL keeps both rows when one name appears as both a client and a medical referrer.
        str_ReferralValueReport_All.Length = 0
        str_ReferralValueReport_All.Append(str_ReferralValueReport_Client.ToString)
        str_ReferralValueReport_All.Append(" UNION ALL ")
        str_ReferralValueReport_All.Append(str_ReferralValueReport_Medical.ToString)

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value stays inside one quoted literal, for example O'Neil
    ''' becomes O''Neil. Nothing is returned unchanged, and String.Format then inserts empty text.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    Public Function GetReferralValueReport(cmd As IDbCommand, ReportType As Integer) As DataTable
        Dim reportTable As New DataTable

        Try
            With cmd
                .CommandType = CommandType.Text
                ' The templates are rebuilt on every call, not only in the constructor.
                Init()
                ' 0 selects both referrer types, 1 selects medical and 2 selects client. Any other
                ' value leaves whatever CommandText the command already had.
                Select Case ReportType
                    Case 0
                        .CommandText = String.Format(str_ReferralValueReport_All.ToString, EscapeSqlText(StartDate), EscapeSqlText(EndDate))
                    Case 1
                        .CommandText = String.Format(str_ReferralValueReport_Medical.ToString, EscapeSqlText(StartDate), EscapeSqlText(EndDate))
                    Case 2
                        .CommandText = String.Format(str_ReferralValueReport_Client.ToString, EscapeSqlText(StartDate), EscapeSqlText(EndDate))
                End Select

                ' The caller's connection must be closed here. Open on an open connection throws,
                ' and the Catch below handles that.
                .Connection.Open()
                reportTable.Load(.ExecuteReader)
            End With
        Catch ex As Exception
            ' Any failure shows a message box and returns Nothing instead of a table, so callers
            ' must check for Nothing. The Finally block still closes the connection.
            XtraMessageBox.Show(ex.Message, "GetReferralValueReport")
            Return Nothing
        Finally
            cmd.Connection.Close()
        End Try
        ' A range with no matching ledger rows gives an empty table, not Nothing.
        Return reportTable
    End Function


End Class
