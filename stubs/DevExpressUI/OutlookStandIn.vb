' Stand-in for the calendar folders of a local Outlook (a host program that is not here): an in-memory store that
' the Outlook export synchroniser writes to, so a test can read back what was exported. Our own plain code.
Imports Microsoft.Office.Interop.Outlook

Namespace OutlookStandIn

    ''' <summary>The calendar folders, by folder name (case-insensitive), each a list of items.</summary>
    Public NotInheritable Class CalendarFolders

        Private Shared ReadOnly _folders As New Dictionary(Of String, List(Of CalendarItem))(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>The items of a folder (made empty on first use).</summary>
        Public Shared Function Items(folderName As String) As List(Of CalendarItem)
            SyncLock _folders
                Dim list As List(Of CalendarItem) = Nothing
                If Not _folders.TryGetValue(If(folderName, ""), list) Then
                    list = New List(Of CalendarItem)()
                    _folders(If(folderName, "")) = list
                End If
                Return list
            End SyncLock
        End Function

        ''' <summary>Empties every folder.</summary>
        Public Shared Sub Clear()
            SyncLock _folders
                _folders.Clear()
            End SyncLock
        End Sub

    End Class

    ''' <summary>An Outlook appointment item held in a calendar folder.</summary>
    Public Class CalendarItem
        Implements AppointmentItem

        Private ReadOnly _userProperties As New ItemUserProperties()

        ''' <summary>The item's id in its store, which the synchroniser keeps in the appointment's foreign-id field.</summary>
        Public Property EntryID As String = Guid.NewGuid().ToString("N")
        Public Property Start As Date Implements AppointmentItem.Start
        Public Property [End] As Date
        Public Property AllDayEvent As Boolean
        Public Property Subject As String
        Public Property Body As String

        Public ReadOnly Property UserProperties As UserProperties Implements AppointmentItem.UserProperties
            Get
                Return _userProperties
            End Get
        End Property

    End Class

    Public Class ItemUserProperties
        Implements UserProperties

        Private ReadOnly _items As New Dictionary(Of String, ItemUserProperty)(StringComparer.OrdinalIgnoreCase)

        Public Function Find(Name As String, Optional Custom As Object = Nothing) As UserProperty Implements UserProperties.Find
            Dim p As ItemUserProperty = Nothing
            _items.TryGetValue(Name, p)
            Return p
        End Function

        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As UserProperty Implements UserProperties.Add
            Dim p As New ItemUserProperty()
            _items(Name) = p
            Return p
        End Function

    End Class

    Public Class ItemUserProperty
        Implements UserProperty

        Public Property Value As Object Implements UserProperty.Value
    End Class

End Namespace
