' Copies a client document into the local document store, under a folder named by the client GUID,
' and records the copy as a contact row. Both public overloads feed one private routine. It builds
' the target path and finds a free name with a numeric suffix. It then copies the file with a
' CRC32 check before and after, logs each step when a log path was given, and commits a contact
' holding the relative path and checksum. Failures are shown to the user and reported by returning
' an empty string rather than by throwing.
Imports System.IO
Imports DevExpress.XtraEditors
Imports Microsoft.VisualBasic.FileIO
Imports vellaLix.Data
''' <summary>
''' Save a document to local storage and record it as a contact
''' </summary>
Public Class ClientDocumentSave
    ''' <summary>
    ''' Overwritten on each save, so it holds the client of the most recent call.
    ''' </summary>
    Dim _clientGUID As Guid
    Private _documentLogPath As String = ""

    Public Sub New(Optional ByVal DocumentLogPath As String = "", _
                                          Optional ByVal StoreBackup As Boolean = False)
        _documentLogPath = DocumentLogPath
        _storeBackup = StoreBackup
    End Sub
    Dim _storeBackup As Boolean

    Public Function SaveDocumentProcess(ByVal ClientGUID As Guid, _
                                        ByVal CurrentDocumentLocation As String, _
                                        ByVal DocumentDescriptionField As String, _
                                        Optional ByVal ContactTypeID As ApplicationEnums.ContactType = ApplicationEnums.ContactType.Letter) As String
        ' The owner recorded is the currently logged-in user.
        Return SaveDocumentProcessExtracted(ClientGUID, CurrentDocumentLocation, DocumentDescriptionField, ContactTypeID, Data.PermissionsManager.CurrentUser.UserID)
    End Function
    ''' <summary>
    ''' Save a document to local storage and record it as a contact - adds ability to specify OwnerID
    ''' </summary>
    Public Function SaveDocumentProcess(ByVal Document As Document) As String
        ' Always records a Letter contact, whatever the document is.
        Return SaveDocumentProcessExtracted(Document.ClientGUID, Document.DocumentLocation, Document.DocumentDescription, ApplicationEnums.ContactType.Letter, Document.OwnerID)
    End Function
    ''' <summary>
    ''' Save a document to local storage and record it as a contact
    ''' </summary>
    ''' <param name="OwnerID">ID of owner record</param>
    Private Function SaveDocumentProcessExtracted(ByVal ClientGUID As Guid, _
                                        ByVal CurrentDocumentLocation As String, _
                                        ByVal DocumentDescriptionField As String, _
                                        ByVal ContactTypeID As ApplicationEnums.ContactType, _
                                        ByVal OwnerID As Integer) As String
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Try
            Dim newDocumentLocation As String
            Dim documentTopFolder As String = MPLicense.Config.getDocumentStorageLocal()
            _clientGUID = ClientGUID
            ' Makes sure the top store folder exists before any path under it is used.
            CheckFolder(documentTopFolder)
            Dim documentName As String = Path.GetFileNameWithoutExtension(CurrentDocumentLocation)
            Dim documentExtension As String = Path.GetExtension(CurrentDocumentLocation)
            Dim newRelativeDocumentLocation As String
            ' This catches names that already carry the extension twice. For report.pdf.pdf,
            ' GetFileNameWithoutExtension gives report.pdf, which ends with .pdf, so the target
            ' becomes \{guid}\report.pdf without adding the extension again.
            If documentName.EndsWith(documentExtension) Then
                newRelativeDocumentLocation = String.Format("\{0}\{1}", _clientGUID, documentName)
            Else
                newRelativeDocumentLocation = String.Format("\{0}\{1}{2}", _clientGUID, documentName, documentExtension)
            End If
            newDocumentLocation = documentTopFolder & newRelativeDocumentLocation

            Dim crcOriginal As String = String.Empty
            Dim crcCopy As String = String.Empty

            'a letter that is already in the correct location is not copied or checked
            If ContactTypeID = ApplicationEnums.ContactType.Letter AndAlso newDocumentLocation = CurrentDocumentLocation Then
                'do nothing - we don't need to move the file in this situation
            Else
                Dim i As Integer = 0
                ' An existing file is never overwritten: report.pdf becomes report_1.pdf, then
                ' report_2.pdf, until a name is free. In the doubled-extension case the suffix
                ' lands after the inner extension, as report.pdf_1.pdf.
                While My.Computer.FileSystem.FileExists(newDocumentLocation)
                    i += 1
                    newRelativeDocumentLocation = String.Format("\{0}\{1}_{2}{3}", _clientGUID, documentName, i, documentExtension)
                    newDocumentLocation = documentTopFolder & newRelativeDocumentLocation
                End While

                Try
                    ' The source is checksummed before the copy and the target after it, so a copy
                    ' whose bytes differ is reported as a failure. That copy is left on disk.
                    crcOriginal = CRCFileChecker.GetCRC32(CurrentDocumentLocation)
                    LogCopyInfo(String.Format("CRC for Original File {0} = {1}", CurrentDocumentLocation, crcOriginal))

                    LogCopyInfo("Pre Copy File")
                    ' Only error dialogs are shown, and a user cancel throws into the Catch below.
                    FileIO.FileSystem.CopyFile(CurrentDocumentLocation, newDocumentLocation, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException)

                    crcCopy = CRCFileChecker.GetCRC32(newDocumentLocation)
                    LogCopyInfo(String.Format("CRC for Client File {0} = {1}", newDocumentLocation, crcCopy))
                    If crcOriginal <> crcCopy Then
                        LogCopyInfo(String.Format("CRC File Integrity Check Failed. File is corrupt - Original = {0}, Final = {1}", crcOriginal, crcCopy))
                        Throw New Exception(String.Format("CRC File Integrity Check Failed. Copied File is corrupt - please remove the file and try again - Original = {0}, Final = {1}", crcOriginal, crcCopy))
                    End If
                Catch ex As Exception
                    Cursor.Current = System.Windows.Forms.Cursors.Default
                    XtraMessageBox.Show(String.Format("Copy of file to local storage failed{0}{0}{1}", vbCrLf, ex.Message), "File copy failed", MessageBoxButtons.OK)
                    ' A copy failure returns here, before any contact row is written.
                    Return ""
                End Try

            End If
            ' The contact is written in its own unit of work on the default data layer, committed
            ' at once and disposed.
            Using unitofwork As New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
                Dim contact As New Contacts(unitofwork)
                contact.Client = unitofwork.GetObjectByKey(Of Client)(_clientGUID)
                contact.ContactDate = Today
                contact.ContactTime = Date.Now
                contact.ContactTypes = unitofwork.GetObjectByKey(Of ContactTypes)(CInt(ContactTypeID))
                contact.MessageDetail = DocumentDescriptionField
                ' Stores the path relative to the store root, as \{guid}\name, while the method
                ' returns the absolute path.
                contact.DocumentLocation = newRelativeDocumentLocation
                ' CRC is set only when a copy was made, so a letter already in place records no
                ' checksum.
                If Not String.IsNullOrEmpty(crcCopy) Then contact.CRC = crcCopy
                contact.OwnerID = OwnerID
                unitofwork.CommitChanges()
            End Using
            Return newDocumentLocation
        Catch ex As Exception
            XtraMessageBox.Show("CDS1 - Error saving files: " & ex.Message, "Save file error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
        ' Reached only after the outer Catch, so callers get an empty string on both failure
        ' paths.
        Return String.Empty
    End Function

    Private Shared Sub CheckFolder(ByVal folderLocation As String)
        If Not My.Computer.FileSystem.DirectoryExists(folderLocation) Then
            My.Computer.FileSystem.CreateDirectory(folderLocation)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when no log path was given. Otherwise it creates the log's folder if needed and
    ''' appends one time-stamped line per call.
    ''' </summary>
    Private Sub LogCopyInfo(ByVal message As String)
        If _documentLogPath.Length = 0 Then Exit Sub
        Dim dir As String = My.Computer.FileSystem.GetFileInfo(_documentLogPath).Directory.FullName
        If Not My.Computer.FileSystem.DirectoryExists(dir) Then My.Computer.FileSystem.CreateDirectory(dir)
        File.AppendAllText(_documentLogPath, String.Format("{1} {0}{2}", message, Format(Now, "dd/MM/yyyy hh:mm:ss"), Environment.NewLine))
    End Sub
End Class
