' Backs a tasks report. It fills the view's task, client, practitioner and task-template lists
' from one unit of work created in the constructor, and deletes or saves tasks through it. The
' permission to view all users' reports is read once at construction; it widens the task query and
' is passed on to the client list. SaveChanges commits and then reloads the task list, so the view
' is rebound after each delete or save.
Imports System.Globalization
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class TasksMasterReportPresenter

#Region " Constructors "

    Private _canViewAllUserReports As Boolean
    Private _uow As UnitOfWork

    Private _view As ITasksMasterReport

    Public Property uow() As UnitOfWork
        Get
            Return _uow
        End Get

        Set(ByVal value As UnitOfWork)
            _uow = value
        End Set
    End Property

    Public Sub New(ByVal view As ITasksMasterReport)
        _uow = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        _canViewAllUserReports = Data.PermissionsManager.HasPermission(Data.AppPermissions.UserManagement_ViewAllUserReports)
    End Sub

#End Region


#Region " Getter Methods "

    Public Sub GetTaskList()

        Dim strStartDate As String = String.Format("{0}", _view.StartDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        ' Both dates are formatted invariantly and parsed back with CDate, dropping any time part.
        ' The end bound is the day after EndDate and is used with Less, so tasks due at any time
        ' on EndDate are included.
        Dim strEndDate As String = String.Format("{0}", DateAdd(DateInterval.Day, 1, _view.EndDate).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        Dim l As XPCollection(Of vellaLix.Data.Task)

        'Need to check if a user has permission to view other users tasks

        If _canViewAllUserReports Then
            ' Tasks with no due date are always listed; dated ones must fall in the range, and
            ' only tasks with IsSMSReply equal to 0 appear.
            l = New XPCollection(Of vellaLix.Data.Task)(_uow, ((New NullOperator("DateDue") Or (New BinaryOperator("DateDue", CDate(strStartDate), BinaryOperatorType.GreaterOrEqual) And New BinaryOperator("DateDue", CDate(strEndDate), BinaryOperatorType.Less))) And New BinaryOperator("IsSMSReply", 0, BinaryOperatorType.Equal)), New SortProperty("DateDue", DevExpress.Xpo.DB.SortingDirection.Ascending))
        Else

            ' Without the permission, a task also needs its client to have a ClientAccess entry
            ' for the current user with Demographics greater than 0.
            l = New XPCollection(Of vellaLix.Data.Task)(_uow, ((New NullOperator("DateDue") Or (New BinaryOperator("DateDue", CDate(strStartDate), BinaryOperatorType.GreaterOrEqual) And New BinaryOperator("DateDue", CDate(strEndDate), BinaryOperatorType.Less))) And New BinaryOperator("IsSMSReply", 0, BinaryOperatorType.Equal) And New ContainsOperator("Client.ClientAccess", New BinaryOperator("User.UserID", vellaLix.Data.PermissionsManager.CurrentUser.UserID) And New BinaryOperator("Demographics", 0, BinaryOperatorType.Greater))), New SortProperty("DateDue", DevExpress.Xpo.DB.SortingDirection.Ascending))
        End If
        _view.TaskList = l
    End Sub

    Public Sub GetClientList()
        _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, False, _canViewAllUserReports)
    End Sub

    Public Sub GetPractitionerList()
        _view.PractitionerList = New XPCollection(Of Data.Users)(_uow, Nothing, New SortProperty("UserFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub


    Public Sub GetTaskTemplateList()

        _view.TaskTemplateList = New XPCollection(Of Data.TaskTemplate)(_uow, Nothing, New SortProperty("Name", DevExpress.Xpo.DB.SortingDirection.Ascending))

    End Sub

#End Region


#Region "Setter Methods"

    Public Sub DeleteTask(ByVal theObject As Object)
        _uow.Delete(theObject)
        ' The delete is committed at once, together with any other pending edits, and the list is
        ' reloaded.
        SaveChanges()
    End Sub
#End Region


#Region " Helper Methods "

    Public Function HasChanges() As Boolean
        ' True when anything is pending to save or delete; Or evaluates both counts.
        Return (_uow.GetObjectsToSave.Count > 0 Or _uow.GetObjectsToDelete.Count > 0)
    End Function

    Public Sub SaveChanges()
        _uow.CommitChanges()
        GetTaskList()
    End Sub


#End Region


End Class
