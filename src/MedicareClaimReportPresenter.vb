' Loads the Medicare claim report for a date range chosen on the view and carries out claim-level
' actions. GetReportData turns the view's filter choice into a start and end date and puts the
' matching rows into the view's ReportData. The other methods look up invoice items and ledger
' records, check an invoice's refund payments, and void a claim. The ledger lookups and the void
' all go through the one uOW session, so objects they load and the changes they commit share that
' session.
Imports System
Imports System.Collections.Generic
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports MPClaiming
Public Class MedicareClaimReportPresenter

    Private _view As IMedicareClaimReport
    Private _uOW As UnitOfWork

    Public Sub New(ByVal view As IMedicareClaimReport)
        _view = view
    End Sub

#Region " Models "

    ''' <summary>
    ''' Created on first read from XpoDefault.DataLayer unless a session was set beforehand. Later
    ''' reads return the same instance.
    ''' </summary>
    Public Property uOW() As UnitOfWork
        Get
            If IsNothing(_uOW) Then
                _uOW = New UnitOfWork(XpoDefault.DataLayer)
            End If
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

#End Region

#Region "Invoice Claim List"

    ''' <summary>
    ''' For every preset range, EndDate is one day past today. Today gives today to tomorrow,
    ''' Yesterday gives yesterday to today, and Other gives FromDate to ToDate plus one day.
    ''' </summary>
    Public Sub GetReportData()
        Dim StartDate As Date = Nothing
        Dim EndDate As Date = Nothing

        Select Case _view.FilterValue
            Case ReportDateRange.LastMonth
                StartDate = DateAdd(DateInterval.Month, -1, Today)
                EndDate = DateAdd(DateInterval.Day, 1, Today)
            Case ReportDateRange.Last3Months
                StartDate = DateAdd(DateInterval.Month, -3, Today)
                EndDate = DateAdd(DateInterval.Day, 1, Today)
            Case ReportDateRange.LastSixMonths
                StartDate = DateAdd(DateInterval.Month, -6, Today)
                EndDate = DateAdd(DateInterval.Day, 1, Today)
            Case ReportDateRange.LastTwelveMonths
                StartDate = DateAdd(DateInterval.Month, -12, Today)
                EndDate = DateAdd(DateInterval.Day, 1, Today)
            Case ReportDateRange.Today
                StartDate = Today()
                EndDate = DateAdd(DateInterval.Day, 1, Today)
            Case ReportDateRange.Yesterday
                StartDate = DateAdd(DateInterval.Day, -1, Today)
                EndDate = Today()
            Case ReportDateRange.Other
                StartDate = _view.FromDate
                EndDate = DateAdd(DateInterval.Day, 1, _view.ToDate)
            Case Else

        End Select

        ' An unmatched filter leaves StartDate at its default, so the query gets two empty strings
        ' and no date bounds.
        If StartDate = Nothing Then
            _view.ReportData = vwMedicareClaims.GetMedicareClaims("", "")
        Else
            ' The time part is dropped here. For example, LastMonth passes the date one month back
            ' and tomorrow's date, both as "yyyy-MM-dd".
            _view.ReportData = vwMedicareClaims.GetMedicareClaims(Format(StartDate, "yyyy-MM-dd"), Format(EndDate, "yyyy-MM-dd"))
        End If


    End Sub

    ''' <summary>
    ''' Hands all three values on unchanged and returns the resulting string as is.
    ''' </summary>
    Public Function CheckStatus(ClaimID As Object, ClaimHistoryGUID As Object, AuthGroupID As Object) As String
        Return Main.CheckStatus(ClaimID, ClaimHistoryGUID, AuthGroupID)
    End Function

    Public Function GetClaimItems(ByVal InvoiceGUID As Guid) As XPView
        Return vwMedicareClaims.GetInvoiceItems(InvoiceGUID)
    End Function

    Public Function GetGLRecord(guid As Guid) As GeneralLedger
        Return uOW.GetObjectByKey(Of GeneralLedger)(guid)
    End Function

    ''' <summary>
    ''' Returns False as soon as any payment's linked ledger record has InvoiceStatus of 0 or more
    ''' and one of the two listed payment types. An invoice with no such payment, including one with
    ''' no payments at all, returns True.
    ''' </summary>
    Public Function AlreadyPreparedForResubmission(guid As Guid) As Boolean
        'get gl record
        Dim item As GeneralLedger = uOW.GetObjectByKey(Of GeneralLedger)(guid)
        'get payments
        For Each payment As GeneralLedgerPayment In item.GeneralLedgerPayments
            ' Only linked records with InvoiceStatus -1 or lower are skipped here.
            If payment.GLGUID.InvoiceStatus > -1 Then
                Select Case payment.GLGUID.GLPaymentTypeGUID.ToString
                    Case "22222222-2222-2222-2222-222222222226", "22222222-2222-2222-2222-222222222223"    'credit card refund, direct debit refund
                        Return False

                End Select
            End If
        Next
        'must be full refund - proceed with void routine
        Return True
    End Function


    ''' <summary>
    ''' Sets the claim status and appends the same note to both the payment's and the invoice's
    ''' history. A single CommitChanges then saves all three edits together, and without it none of
    ''' them would persist.
    ''' </summary>
    Public Sub VoidClaim(medicareClaimHistoryGUID As Guid, userFirstLastName As String)
        Dim claimHistory As MedicareClaimHistory = uOW.GetObjectByKey(Of MedicareClaimHistory)(medicareClaimHistoryGUID)
        claimHistory.ClaimStatus = "MANUALLY DECLINED"
        claimHistory.Payment.GLHistory = TransactionHistoryFormatter.TransactionMessageAdded(claimHistory.Payment.GLHistory, userFirstLastName, "Claim manually declined.")
        claimHistory.Invoice.GLHistory = TransactionHistoryFormatter.TransactionMessageAdded(claimHistory.Invoice.GLHistory, userFirstLastName, "Claim manually declined.")
        uOW.CommitChanges()
    End Sub

#End Region

End Class
