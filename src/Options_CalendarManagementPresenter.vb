''' <summary>
''' Gives the calendar-management view its data through one shared unit of work, created in the
''' constructor, which loads the enabled-user list, each user's calendar visibility rows and GetUser
''' lookups. Edits to objects loaded this way are written only when SaveChanges commits that unit of
''' work. AddCV instead creates and commits its record on its own.
''' </summary>
Public Class Options_CalendarManagementPresenter
    Private _uow As DevExpress.Xpo.UnitOfWork
    Private _view As IOptions_CalendarManagement
    Private _calList As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility)

    Public Sub New(ByVal view As IOptions_CalendarManagement)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        Uow = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)

        _view.UserList = New DevExpress.Xpo.XPCollection(Of Data.Users)(Uow, DevExpress.Data.Filtering.CriteriaOperator.Parse("UserEnabled = 1"), New DevExpress.Xpo.SortProperty("UserFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub

    Public Sub GetCalendars(userID As Integer)
        ' With userID 5 the criteria reads "User.UserID = 5 AND Practitioner.UserEnabled = 1", so
        ' rows whose practitioner is disabled are left out.
        _calList = New DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility)(Uow, DevExpress.Data.Filtering.CriteriaOperator.Parse("User.UserID = " & userID & " AND Practitioner.UserEnabled = 1"))
        _view.CalendarList = _calList
    End Sub

    Public Sub SaveChanges()
        Uow.CommitChanges()
    End Sub

    Public Sub AddCV(userID As Integer, PractitionerId As Integer)
        ' A separate unit of work saves the new row at once, without committing edits still
        ' pending in Uow.
        Dim newUow As New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
        Dim cv As New Data.CalendarVisibility(newUow)
        cv.Practitioner = newUow.FindObject(Of Data.Users)(DevExpress.Data.Filtering.CriteriaOperator.Parse("UserID = " & PractitionerId))
        cv.User = newUow.FindObject(Of Data.Users)(DevExpress.Data.Filtering.CriteriaOperator.Parse("UserID = " & userID))
        newUow.CommitChanges()
    End Sub

    Public Sub DeleteRecord(RecordID As Guid)

    End Sub

    ''' <summary>
    ''' Replacing Uow affects later calls only; collections already handed to the view stay bound to
    ''' the unit of work they were loaded through.
    ''' </summary>
    Public Property Uow() As DevExpress.Xpo.UnitOfWork
        Get
            Return _uow
        End Get
        Set(ByVal Value As DevExpress.Xpo.UnitOfWork)
            _uow = Value
        End Set
    End Property


    Public Function GetUser(userID As Integer) As Data.Users
        Return Uow.GetObjectByKey(Of Data.Users)(userID)
    End Function
End Class
