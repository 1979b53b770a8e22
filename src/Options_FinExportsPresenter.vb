Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class Options_FinExportsPresenter
    Private _view As IOptions_FinExports
    Private _uOW As UnitOfWork

    ''' <summary>
    ''' Pushes the stored MYOB deposit account, the Xero key and the Xero deposit account into the
    ''' view, in that order, as soon as the presenter is created.
    ''' </summary>
    Public Sub New(view As IOptions_FinExports)
        _view = view
        _uOW = New UnitOfWork(XpoDefault.DataLayer)
        GetMYOBDepositAccNo()
        GetXeroAPIKey()
        GetXeroDepositAccNo()
    End Sub

    Private Sub GetMYOBDepositAccNo()
        _view.MYOBDepositAccNo = vellaLix.Data.Utils.GetMYOBDepositAccNo
    End Sub

    ''' <summary>
    ''' Each setter passes the value directly to the data utilities with no validation. Neither the
    ''' view nor any presenter state is refreshed.
    ''' </summary>
    Public Sub SetMYOBDepositAccNo(AccountNo As String)
        vellaLix.Data.Utils.SetMYOBDepositAccNo(AccountNo)
    End Sub

    Private Sub GetXeroAPIKey()
        _view.XeroAPIKey = vellaLix.Data.Utils.GetXeroAPIKey
    End Sub

    Public Sub SetXeroAPIKey(Key As String)
        vellaLix.Data.Utils.SetXeroAPIKey(Key)
    End Sub

    Private Sub GetXeroDepositAccNo()
        _view.XeroDepositAccNo = vellaLix.Data.Utils.GetXeroDepositAccNo
    End Sub

    Public Sub SetXeroDepositAccNo(AccountNo As String)
        vellaLix.Data.Utils.SetXeroDepositAccNo(AccountNo)
    End Sub

End Class
