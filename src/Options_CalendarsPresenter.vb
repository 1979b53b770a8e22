' Loads and edits calendar visibility records for the view's user through one lazily created unit
' of work. ModelCalendars holds the records owned by that user, ordered by CalendarOrder.
' ModelMycalendarViewers holds the records that name the user as Practitioner, and removing from
' it deletes the record. Update_MyCalendarViewers commits pending edits, while RefreshCalendarList
' drops the collections and the unit of work and reloads, leaving uncommitted edits behind.
Imports DevExpress

Public Class Options_CalendarsPresenter

#Region " Private Properties "
    Private _view As IOptions_Calendar
    Private _uOWCalVis As DevExpress.Xpo.UnitOfWork

#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Created on first access and again after RefreshCalendarList clears it, so collections loaded
    ''' afterwards bind to the new unit of work.
    ''' </summary>
    Public ReadOnly Property uOWCalVis As DevExpress.Xpo.UnitOfWork
        Get
            If IsNothing(_uOWCalVis) Then
                _uOWCalVis = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
            End If
            Return _uOWCalVis
        End Get
    End Property

#End Region

#Region " Constructors "
    Public Sub New(options_Calendars As IOptions_Calendar)
        _view = options_Calendars
        Init()
    End Sub
#End Region

#Region " Public Methods "
    Public Sub Init()
        LoadCalendars()
    End Sub

    Public Function GetUser(ByVal UserID As Integer) As Data.Users
        Return uOWCalVis.GetObjectByKey(Of Data.Users)(UserID)
    End Function

    Private _ModelCalendars As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility)
    Public Property ModelCalendars() As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility)
        Get
            Return _ModelCalendars
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility))
            _ModelCalendars = value
        End Set
    End Property


    Private Sub LoadCalendars()
        ' Both collections must share uOWCalVis so that a single commit persists edits made to
        ' either of them.
        _ModelCalendars = New Xpo.XPCollection(Of Data.CalendarVisibility)(
                uOWCalVis,
                Data.CalendarVisibility.Fields.User.UserID = _view.UserID, New Xpo.SortProperty("CalendarOrder", DevExpress.Xpo.DB.SortingDirection.Ascending))

        _ModelMycalendarViewers = New Xpo.XPCollection(Of Data.CalendarVisibility)(
                uOWCalVis,
                Data.CalendarVisibility.Fields.Practitioner = _view.UserID) With {.DeleteObjectOnRemove = True}
    End Sub

    Private _ModelMycalendarViewers As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility)
    Public Property ModelMycalendarViewers() As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility)
        Get
            Return _ModelMycalendarViewers
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.CalendarVisibility))
            _ModelMycalendarViewers = value
        End Set
    End Property

    Public Sub RefreshCalendarList()
        _ModelCalendars = Nothing
        _ModelMycalendarViewers = Nothing
        ' Clearing this makes LoadCalendars create a fresh unit of work; edits still pending in
        ' the old one are not committed.
        _uOWCalVis = Nothing
        LoadCalendars()
    End Sub

    Public Sub Update_MyCalendarViewers()
        uOWCalVis.CommitChanges()
    End Sub


    Public Sub Delete_MyCalendarViewer()
        ' The record is deleted only in the unit of work; it reaches the database when
        ' Update_MyCalendarViewers commits.
        _ModelMycalendarViewers.Remove(_view.MyCalendarViewer)
    End Sub


#End Region
End Class
