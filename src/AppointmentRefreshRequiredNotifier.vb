' Compares the client's last appointment update time with the copy kept in the registry, and saves
' that time when online so later IsUpToDate checks have it to compare against.
Imports MPLicense

Public Class AppointmentRefreshRequiredNotifier

    Public Sub New()

    End Sub

    Public Function IsUpToDate() As Boolean
        Dim ApplicationState As String = Config.GetRegistryValue("LastAppointmentUpdateTime")
        Dim LastAppointmentUpdatedTime As Date = ClientState.getLastAppointmentUpdateTime()
        Dim CurrentTimeInFormat As String = LastAppointmentUpdatedTime

        ' The default Date counts as no update and becomes "NA".
        If LastAppointmentUpdatedTime = Nothing Then
            CurrentTimeInFormat = "NA"
        End If

        ' A missing registry value gives False.
        Return CurrentTimeInFormat.Equals(ApplicationState)
    End Function

    ''' <summary>
    ''' When offline, the registry keeps its previous value.
    ''' </summary>
    Public Sub UpdateRegistryWithLastAppointmentUpdateTime(Online As Boolean)
        If Online Then
            Dim LastAppointmentUpdatedTime As Date = ClientState.getLastAppointmentUpdateTime()
            ' The default date is saved as "NA", the text IsUpToDate compares it as.
            Config.SetRegistryValue("LastAppointmentUpdateTime", If(LastAppointmentUpdatedTime = Nothing, "NA", LastAppointmentUpdatedTime.ToString()))
        End If
    End Sub


End Class
