Imports System.IO.Compression
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.IO
Imports Microsoft.VisualBasic.CallType
Imports System.Diagnostics
Imports System.Windows.Forms
Imports DevExpress.XtraEditors


#Region "Database Interface"


''' <summary>
''' Backs up and restores three kinds of data: the network SQL database, the documents folder and
''' the settings folder. Every kind is packed into or unpacked from a zip archive, and both
''' directions agree on entry names so that a restore lands files back where the backup read them.
''' </summary>
Public Class Options_DatabaseBackupPresenter


    Private _view As IOptions_DatabaseBackup
    ''' <summary>
    ''' Set by DatabaseBackup, but the backup helpers read their own UpdateUI parameter instead of
    ''' this field.
    ''' </summary>
    Private UpdateUI As Boolean = False
    ''' <summary>
    ''' RestoreFile picks the restore path by comparing the caller's type string with these three
    ''' constants.
    ''' </summary>
    Const STR_Databases As String = "Databases"
    Const STR_Documents As String = "Documents"
    Const STR_Settings As String = "Settings"


#Region "New"
    Public Sub New(options_DatabaseBackup As IOptions_DatabaseBackup)
        _view = options_DatabaseBackup
    End Sub
    ''' <summary>
    ''' Leaves _view as Nothing. NetworkVersionBackup checks for that, but the restore methods read
    ''' _view directly, so restores need the other constructor.
    ''' </summary>
    Public Sub New()

    End Sub


#End Region

#Region "Database Restore"


    ''' <summary>
    ''' The empty location is ignored for databases and settings, and DocumentsRestore replaces it
    ''' anyway.
    ''' </summary>
    Public Function RestoreFile(BackupFile As String, RestoreType As String) As Boolean
        Dim restoreLocation As String = String.Empty
        Return RestoreFile(BackupFile, RestoreType, restoreLocation)
    End Function

    Public Function RestoreFile(BackupFile As String, RestoreType As String, RestoreLocation As String) As Boolean
        Dim bRestoreResult As Boolean

        ' A type matching none of the cases leaves bRestoreResult at its default False.
        Select Case RestoreType
            Case STR_Databases
                bRestoreResult = NetworkVersionRestore(BackupFile)
            Case STR_Documents
                bRestoreResult = DocumentsRestore(BackupFile, RestoreLocation)
            Case STR_Settings
                bRestoreResult = SettingsRestore(BackupFile)
        End Select

        Return bRestoreResult
    End Function
#End Region

#Region "Database Backup"
    Public Function DatabaseBackup(BackupLocation As String, UpdateUI As Boolean) As Boolean
        Try

            Me.UpdateUI = UpdateUI
            Return NetworkVersionBackup(BackupLocation, UpdateUI)

        Catch ex As Exception
            Throw (ex)
        End Try

    End Function

    ''' <summary>
    ''' Archives the whole folder tree with no exclusions as mpDocs_&lt;lowercased
    ''' DBType&gt;_&lt;timestamp&gt;.zip in the registry backup folder. For example, DBType "Local"
    ''' gives mpDocs_local_&lt;timestamp&gt;.zip.
    ''' </summary>
    Public Sub DocumentBackup(DocumentLocation As String, DBType As String)
        Dim BackupFile As String
        Dim folderExists As Boolean
        Dim RequestedBackupLocation As String = MPLicense.Config.GetRegistryValue("DatabaseBackupLocation")
        ' May ask the user to create the folder. If they decline, the backup is skipped without
        ' any message.
        LocationExists(RequestedBackupLocation, folderExists)


        If folderExists Then
            'Create zip file
            BackupFile = String.Format("{2}\mpDocs_{0}_{1}.zip", DBType.ToLower(), Strings.Format(Now, "yyyyMMdd_HHmmss"), MPLicense.Config.GetRegistryValue("DatabaseBackupLocation"))
            CreateZip(BackupFile, "", False, DocumentLocation)
        End If

    End Sub

    ''' <summary>
    ''' Passes True for settingsbackup so that CreateZip leaves out files whose names end in "sdf".
    ''' </summary>
    Public Sub SettingsBackup(SettingsLocation As String)
        Dim BackupFile As String
        Dim folderExists As Boolean
        Dim RequestedBackupLocation As String = MPLicense.Config.GetRegistryValue("DatabaseBackupLocation")
        LocationExists(RequestedBackupLocation, folderExists)


        If folderExists Then
            'Create zip file
            BackupFile = String.Format("{1}\mpSettings_{0}.zip", Strings.Format(Now, "yyyyMMdd_HHmmss"), MPLicense.Config.GetRegistryValue("DatabaseBackupLocation"))
            CreateZip(BackupFile, "", True, SettingsLocation)
        End If


    End Sub
    ''' <summary>
    ''' Because BackupLocation is ByRef, the caller's path gains a trailing backslash, so file names
    ''' can be appended to it directly. A missing folder is created only after the user answers Yes,
    ''' and any failure while creating it propagates to the caller.
    ''' </summary>
    Private Sub LocationExists(ByRef BackupLocation As String, ByRef folderExists As Boolean)

        folderExists = False

        If Right(BackupLocation, 1) <> "\" Then
            BackupLocation = BackupLocation & "\"
        End If
        folderExists = My.Computer.FileSystem.DirectoryExists(BackupLocation)
        If folderExists = False Then
            If MessageBox.Show("Backup Location Directory not found. Do you wish to create it?", "Directory not found", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                My.Computer.FileSystem.CreateDirectory(BackupLocation)
                folderExists = True
            Else
                folderExists = False
                Exit Sub
            End If

        End If


    End Sub
    ''' <summary>
    ''' Backs up to a timestamped .bak file, renames it to the fixed vellaLix.bak, zips that file,
    ''' then deletes it, so only the zip is left in the folder.
    ''' </summary>
    Private Function NetworkVersionBackup(BackupLocation As String, UpdateUI As Boolean) As Boolean
        Dim bResult As Boolean
        Dim folderExists As Boolean

        ' Returns False without backing up when the server is not on this machine. The user is
        ' told only for network installs when UpdateUI is True.
        If Not MyWMIQuery.ISMPServerLocal Then
            If MPLicense.Config.getIsNetworkVersion Then If UpdateUI Then MessageBox.Show("Your vellaLix Network Server is not on this computer - skipping Network Database backup", "Network DB Not found", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        ' The status bar is updated only when a view exists and UpdateUI is False.
        If Not IsNothing(_view) And Not UpdateUI Then
            _view.StatusBarText = "Backing up database"
        End If


        Try

            LocationExists(BackupLocation, folderExists)
            If folderExists = False Then Return False

            'file names
            Dim DBBackupFileName As String = String.Format("mpDB_Network_{0}.bak", Strings.Format(Now, "yyyyMMdd_HHmmss"))
            Dim DBBackupFileNamePath As String = BackupLocation & DBBackupFileName

            Dim strQuery As String 'backup & restore db
            strQuery = "BACKUP DATABASE @DatabaseName TO  DISK = @BackupFile WITH NOFORMAT,  NOINIT,   NAME = N'vellaLix-Full Database Backup',  SKIP,  STATS = 10; "
            ' The command comes from configuration as Object, so every member used below is
            ' late-bound and resolved at run time.
            Dim bcmd As Object = MPLicense.Config.getNetworkDBCommandForRestore
            bcmd.CommandText = strQuery
            bcmd.CommandType = CommandType.Text
            bcmd.Parameters.AddWithValue("@DatabaseName", MPLicense.Config.getLocalDBName)
            bcmd.Parameters.AddWithValue("@BackupFile", DBBackupFileNamePath)
            ' Allows up to 600 seconds for a large database backup to finish.
            bcmd.CommandTimeout = 600
            bcmd.Connection.Open()
            bcmd.ExecuteNonQuery()
            bcmd.Connection.Close()
            bcmd.Dispose()

            'Change backup file name to vellaLix.bak
            Dim vellaLixBackupFileNamePath As String = BackupLocation & "vellaLix.bak"
            ' The old vellaLix.bak is deleted first because CopyFile throws when the target
            ' already exists.
            If My.Computer.FileSystem.FileExists(vellaLixBackupFileNamePath) Then My.Computer.FileSystem.DeleteFile(vellaLixBackupFileNamePath)
            My.Computer.FileSystem.CopyFile(DBBackupFileNamePath, vellaLixBackupFileNamePath)
            My.Computer.FileSystem.DeleteFile(DBBackupFileNamePath)


            Dim BackupFile As String = String.Format("mpDB_network_{0}.zip", Strings.Format(Now, "yyyyMMdd_HHmmss"))
            BackupFile = BackupLocation & BackupFile
            If Not IsNothing(_view) And Not UpdateUI Then
                _view.StatusBarText = "Compressing Network database to " & BackupFile
            End If
            ' The archive holds a single entry named vellaLix.bak, which is the file
            ' NetworkVersionRestore expects to find after unzipping.
            CreateZip(BackupFile, "", False, "", vellaLixBackupFileNamePath)
            If Not IsNothing(_view) And Not UpdateUI Then
                _view.StatusBarText = "Removing Temporary files"
            End If
            My.Computer.FileSystem.DeleteFile(vellaLixBackupFileNamePath)
            Return True

        Catch ex As SqlException
            Select Case ex.Number

                'SQL server backup specific
                Case 911 'database not found'
                    ' On SQL error 911 the user decides what happens. Answering Yes reports
                    ' success even though no backup was made, which lets the caller carry on.
                    If XtraMessageBox.Show("By proceeding you will delete any existing local database without a backup. Continue?", "Database Not Found", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        Return True
                    Else
                        Return False
                    End If

                Case Else
                    ' Any other SQL error is rethrown to the caller.
                    Throw (ex)

            End Select
        Catch e As Exception
            Throw (e)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Unzips the archive into the view's backup folder, then runs mpnetworkdbupdater.exe from the
    ''' application folder and waits for it to finish. Only exit code 5 counts as success, and any
    ''' exception, such as a missing view, file or executable, returns False.
    ''' </summary>
    Private Function NetworkVersionRestore(FileToUnzip As String) As Boolean

        Dim RestoreLocation As String
        RestoreLocation = ""
        Try

            _view.StatusBarText = "Unzipping backup file..."
            Unzipper(FileToUnzip, _view.BackupLocation)


            RestoreLocation = IO.Path.Combine(_view.BackupLocation, "vellaLix.bak")
            Dim args As String = String.Empty
            ' Builds /R /BUF "<folder>\vellaLix.bak" /I "<server>" /D "<database>", with each
            ' value quoted so that paths containing spaces stay as one argument.
            args = "/R /BUF """ & RestoreLocation & """ /I """ & MPLicense.Config.getLocalSQLServer & """ /D """ & MPLicense.Config.getLocalDBName() & """"


            Dim proc As Process

            proc = Process.Start(New ProcessStartInfo With {.UseShellExecute = False,
                                                           .FileName = Application.StartupPath & "\mpnetworkdbupdater.exe",
                                                           .Arguments = args,
                                                           .Verb = "runas"})
            proc.WaitForExit()

            If proc.ExitCode = 5 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception


            Return False

        End Try


    End Function
    ''' <summary>
    ''' Extracts into the parent of the settings folder because CreateZip names entries relative to
    ''' that parent. For settings at C:\App\Settings, the entries "Settings/..." land back in
    ''' C:\App\Settings. Returns True unless an exception propagates.
    ''' </summary>
    Private Function SettingsRestore(FileToRestore As String) As Boolean
        _view.StatusBarText = "Unzipping backup files..."
        Unzipper(FileToRestore, IO.Directory.GetParent(_view.SettingsAndTemplatesLocation).FullName)
        Return True
    End Function

    Private Sub Unzipper(FileName As String, UnzipLocation As String)
        ' An empty or Nothing location means the current directory.
        Dim baseFolder As String = Path.GetFullPath(If(String.IsNullOrEmpty(UnzipLocation), ".", UnzipLocation))
        ' The trailing separator stops a sibling folder from passing the prefix test. With base
        ' C:\Backup, the path C:\Backup2\x does not match C:\Backup\.
        Dim basePrefix As String = baseFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

        Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(FileName)
            For Each entry As ZipEntry In zf
                Dim targetPath As String = Path.GetFullPath(Path.Combine(baseFolder, entry.Name))
                ' Throws at the first entry that resolves outside the base. Entries already
                ' extracted stay on disk.
                If Not targetPath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IOException("Archive entry '" & entry.Name & "' is outside the extraction folder.")
                End If

                If entry.IsDirectory Then
                    Directory.CreateDirectory(targetPath)
                ElseIf entry.IsFile Then
                    Dim targetFolder As String = Path.GetDirectoryName(targetPath)
                    ' Parent folders are created for every file because CreateZip writes no
                    ' directory entries.
                    If Not String.IsNullOrEmpty(targetFolder) Then Directory.CreateDirectory(targetFolder)

                    Dim buffer(4095) As Byte
                    Using input As Stream = zf.GetInputStream(entry)
                        ' File.Create overwrites any existing file at the target path.
                        Using output As FileStream = File.Create(targetPath)
                            StreamUtils.Copy(input, output, buffer)
                        End Using
                    End Using
                End If
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Works in two modes. With folderName empty it zips the single file dbfilename, and otherwise
    ''' it zips every file found under folderName.
    ''' </summary>
    Private Sub CreateZip(outPathname As String, password As String, settingsbackup As Boolean, Optional folderName As String = "", Optional dbfilename As String = "")
        Dim fsOut As FileStream = File.Create(outPathname)
        Dim zipStream As New ZipOutputStream(fsOut)

        ' Level 3 on SharpZipLib's 0 to 9 scale favours speed over size.
        zipStream.SetLevel(3) 'compression level

        zipStream.Password = password

        Dim fileList As ArrayList
        If folderName.Equals(String.Empty) Then
            fileList = New ArrayList
            fileList.Add(dbfilename)
        Else
            fileList = GenerateFileNames(folderName)
        End If

        Dim filename As String
        For Each filename In fileList
            ' Skip empty folder entries
            If Not filename.EndsWith("\") Then

                'Dont include Settings.SDF
                If Not (settingsbackup And filename.EndsWith("sdf")) Then

                    Dim entryName As String


                    Dim fi As New FileInfo(filename)


                    If folderName.Equals(String.Empty) Then
                        entryName = fi.Name
                    Else
                        ' Create the file or folder entries in the zip using relative paths
                        entryName = ZipEntry.CleanName(filename.Substring(Path.GetDirectoryName(folderName).Length))
                    End If

                    Dim newEntry As New ZipEntry(entryName)


                    ' Set the file date
                    newEntry.DateTime = fi.LastWriteTime

                    ' Set the file size to extract and display nicely in unzip apps
                    newEntry.Size = fi.Length

                    'Compress it
                    zipStream.PutNextEntry(newEntry)


                    ' Copy the file to the output stream
                    Dim buffer(4095) As Byte
                    Using fs As FileStream = File.OpenRead(filename)
                        StreamUtils.Copy(fs, zipStream, buffer)
                    End Using


                    zipStream.CloseEntry()
                End If

            End If


        Next


        ' Set the stream's owner
        zipStream.IsStreamOwner = True
        zipStream.Close()
    End Sub

    ''' <summary>
    ''' Uses the same parent-folder rule as SettingsRestore, so entries named after the documents
    ''' folder are written back into that folder.
    ''' </summary>
    Private Function DocumentsRestore(FileToRestore As String, RestoreLocation As String) As Boolean

        'Restore Location is a shared one on a network
        'The location we really want to restore into is the one defined in settings

        RestoreLocation = IO.Directory.GetParent(_view.DocumentStorageLocal).FullName
        _view.StatusBarText = "Unzipping backup files..."
        Unzipper(FileToRestore, RestoreLocation)
        Return True
    End Function


    ''' <summary>
    ''' Walks the tree depth-first, listing a folder's own files before those of its subfolders.
    ''' </summary>
    Private Shared Function GenerateFileNames(FileLocation As String) As ArrayList


        'Recursive function to add relative file names of all files in subfolders
        Dim fList As New ArrayList  'array of files to return
        Dim empty As Boolean = True 'indicates whether there are files under this folder


        'Add subfolder files
        For Each file As String In Directory.GetFiles(FileLocation)
            fList.Add(file)
            empty = False
        Next

        'add in any empty subfolders
        If empty = True AndAlso Directory.GetDirectories(FileLocation).Length = 0 Then
            ' A folder with no files and no subfolders is recorded with a trailing backslash, and
            ' CreateZip skips that marker, so such folders are not stored.
            fList.Add(FileLocation & "\")
        End If

        'Add subfolders and their files
        For Each FolderName As String In Directory.GetDirectories(FileLocation)
            For Each item In GenerateFileNames(FolderName)
                fList.Add(item)
            Next
        Next

        Return fList

    End Function

#End Region

End Class

#End Region
