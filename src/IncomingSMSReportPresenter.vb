' Fills an incoming SMS report view. The constructor gives the view its client list. GetSMSList
' reads contacts with SMSResult 100 in the view's date range, with their task completion flag, and
' hands the rows to the view as an XPDataView shaped by the nested SMSResults class. One
' UnitOfWork serves every query for the presenter's lifetime and is released by Dispose.
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports System
Imports System.ComponentModel

Public Class IncomingSMSReportPresenter
    Implements IDisposable


    Private _uow As New UnitOfWork(XpoDefault.DataLayer)
    ReadOnly _view As IIncomingSMSReport

    Public Sub New(ByVal view As IIncomingSMSReport)
        _view = view
        _view.ClientList = PermissionsManager.ClientList(True, False, True, False, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            If _uow IsNot Nothing Then
                _uow.Dispose()
                _uow = Nothing
            End If
        End If
    End Sub

    Public Sub GetSMSList()

        ' An unset StartDate (DateTime.MinValue) sets the range to the last 30 days up to today.
        ' EndDate is replaced only in this case.
        If _view.StartDate.Equals(DateTime.MinValue) Then
            _view.StartDate = DateTime.Today.AddDays(-30)
            _view.EndDate = DateTime.Today
        End If

        ' The upper bound is EndDate plus one day, compared with <, so a midnight EndDate still
        ' includes every contact on that day. The ODBC {ts '...'} literals use invariant
        ' formatting, so the date text does not depend on the current culture.
        Dim cql As String = String.Format("SELECT     Contacts.ContactGUID, Contacts.ClientGUID, Contacts.SMSResult, Contacts.ContactDate, Contacts.ContactTime, Contacts.MessageDetail, Contacts.SMSMsgID, Contacts.SMSSessionID, Contacts.ReminderAppointmentDate, Task.Completed FROM Contacts LEFT OUTER JOIN Task ON Contacts.ContactGUID = Task.ContactGUID WHERE [ContactDate] >= {0} AND [ContactDate] < {1} AND (Contacts.SMSResult = 100)",
                             "{ts '" & _view.StartDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'}",
                             "{ts '" & DateAdd(DateInterval.Day, 1, _view.EndDate).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'}")


        Dim res As DevExpress.Xpo.DB.SelectedData = _uow.ExecuteQuery(cql)
        Dim result As New XPDataView(_uow.Dictionary)
        ' The view's columns come from SMSResults, and LoadData fills them from the query result.
        ' Keep the SELECT list and the class fields in the same order and with matching types.
        result.PopulateProperties(_uow.GetClassInfo(Of SMSResults)())
        result.LoadData(res)

        _view.SMSList = result
    End Sub

    ''' <summary>
    ''' Marked non-persistent, so it only describes query rows and maps to no table.
    ''' </summary>
    <NonPersistent()>
    Public Class SMSResults
        Inherits XPLiteObject

        <Key()>
        Public ContactGUID As Guid
        Public ClientGUID As Guid
        Public SMSResult As Integer
        Public ContactDate As DateTime
        Public ContactTime As DateTime
        Public MessageDetail As String
        Public SMSMsgID As String
        Public SMSSessionID As String
        Public ReminderAppointmentDate As DateTime
        Public Completed As Boolean

        Public Sub New(ByVal session As Session)
            MyBase.New(session)
        End Sub
    End Class
End Class
