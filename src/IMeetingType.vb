Imports DevExpress.Xpo

Public Interface IMeetingType

    ''' <summary>
    ''' Typed as a collection of Data.Client, not as a dedicated meeting-type class.
    ''' </summary>
    Property MeetingTypeList() As XPCollection(Of Data.Client)
End Interface
