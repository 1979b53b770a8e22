''' <summary>
''' Loads, saves and voids a refund general-ledger entry shown by the view, working through the unit
''' of work the view supplies. The constructor takes that unit of work and the refund's GLGUID,
''' fills the view's payment type and location lists, and asks the view to set its user list.
''' GetRefund loads a refund by key and finds the payment it belongs to. SaveRefund and DeleteRefund
''' commit the shared unit of work, so every pending change in it is saved, not only the refund.
''' </summary>
Public Class RefundPresenter

    Private _view As IRefundView

    Private _PaymentGUID As Guid
    Public Property PaymentGUID As Guid
        Get
            Return _PaymentGUID
        End Get
        Set(ByVal value As Guid)
            _PaymentGUID = value
        End Set
    End Property

    Private uow As Data.UOWBPA
    Private _RefundGUID As Guid
    Public Property RefundGUID() As Guid
        Get
            Return _RefundGUID
        End Get
        Set(ByVal value As Guid)
            _RefundGUID = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before DeleteRefund, which writes its UserFirstLastName into the history of both
    ''' the refund and the payment.
    ''' </summary>
    Public LoggedInUser As Data.Users

    Sub New(view As IRefundView)
        _view = view
        uow = _view.uow
        If IsNothing(_view.Refund) Then
            RefundGUID = Nothing
        Else
            RefundGUID = view.Refund.GLGUID
        End If
        Init()
    End Sub

    Private Sub Init()
        GetPaymentTypes()
        GetLocations()
        _view.SetUserList()
    End Sub

    Public Sub GetRefund(ByVal newRefundGUID As Guid)
        RefundGUID = newRefundGUID
        _view.Refund = uow.GetObjectByKey(Of Data.GeneralLedger)(RefundGUID)

        ' The payment is the GeneralLedgerPayment row whose GLPaymentForGLGUID equals the refund's
        ' key. With no such row, PaymentGUID becomes an empty Guid.
        Dim pguid = uow.ExecuteScalar(String.Format("SELECT GLGUID FROM GeneralLedgerPayment WHERE GLPaymentForGLGUID = '{0}'", newRefundGUID.ToString))
        If IsNothing(pguid) Then
            PaymentGUID = Nothing
        Else
            PaymentGUID = pguid
        End If

    End Sub

    Private Sub GetPaymentTypes()
        _view.PaymentTypesList = New DevExpress.Xpo.XPCollection(Of Data.PaymentTypes)(uow, Nothing, New DevExpress.Xpo.SortProperty(Data.PaymentTypes.Fields.PaymentType, DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub

    Private Sub GetLocations()
        ' Keeps only locations that are active and not flagged System.
        Dim activeLocations As DevExpress.Data.Filtering.CriteriaOperator = Data.Locations.Fields.LocationInactive = False And Data.Locations.Fields.System = False

        _view.LocationList = New DevExpress.Xpo.XPCollection(Of Data.Locations)(uow, activeLocations, New DevExpress.Xpo.SortProperty(Data.Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub

    Public Sub SaveRefund()
        Update()
        If Not IsNothing(_view.Refund) Then
            RefundGUID = _view.Refund.GLGUID
        End If
    End Sub

    Private Sub Update()
        uow.CommitChanges()
    End Sub


    Public Function CheckIfExportedToXero(ByVal glGuid As Guid) As Boolean
        Dim storedUow As New Data.UOWBPA(DevExpress.Xpo.XpoDefault.DataLayer)
        ' Reads through a fresh unit of work, so the check sees the stored row for the view's
        ' refund rather than uncommitted edits in the shared one. A non-Nothing XeroGUID counts as
        ' exported.
        Dim gl As Data.GeneralLedger = storedUow.FindObject(Of Data.GeneralLedger)(Data.GeneralLedger.Fields.GLGUID = _view.Refund.GLGUID)
        Return (gl.XeroGUID <> Nothing)
    End Function

    Public Sub DeleteRefund()
        If Not IsNothing(_view.Refund) Then
            Dim PaymentGL As Data.GeneralLedger = uow.FindObject(Of Data.GeneralLedger)(Data.GeneralLedger.Fields.GLGUID = PaymentGUID)
            RefundGUID = _view.Refund.GLGUID
            ' The refund is voided by status, not removed. A history line such as "Voided Refund
            ' <amount as currency> from Payment <payment GLID>" is appended and committed, then a
            ' matching line on the payment is committed.
            _view.Refund.InvoiceStatus = Data.RowStatus.Void_RowStatus
            _view.Refund.GLHistory = TransactionHistoryFormatter.TransactionMessageAdded(_view.Refund.GLHistory, LoggedInUser.UserFirstLastName, "Voided Refund " & String.Format("{0:c} from Payment {1}", _view.Refund.GLAmount, PaymentGL.GLID.ToString)).Trim
            Update()
            PaymentGL.GLHistory = TransactionHistoryFormatter.TransactionMessageAdded(PaymentGL.GLHistory, LoggedInUser.UserFirstLastName, "Refund " & _view.Refund.GLID.ToString & " Voided " & String.Format("{0:c}", _view.Refund.GLAmount)).Trim
            Update()
        End If
    End Sub


End Class
