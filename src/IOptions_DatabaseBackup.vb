''' <summary>
''' Backup options contract that supplies the backup, settings-and-templates and network and local
''' document storage paths, and takes status bar text write-only.
''' </summary>
Public Interface IOptions_DatabaseBackup

    ReadOnly Property BackupLocation() As String
    ReadOnly Property SettingsAndTemplatesLocation() As String
    ReadOnly Property DocumentStorageNetwork() As String
    ReadOnly Property DocumentStorageLocal() As String
    WriteOnly Property StatusBarText() As String

End Interface
