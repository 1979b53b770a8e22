Imports vellaLix.Data
Imports MPLicense
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Resolves a per-client folder, named by the client GUID, under the local and network storage
''' roots from Config. It stores, loads, deletes and shrinks the one image file named "ClientImage"
''' kept in those folders.
''' </summary>
Public Class ClientFolder
    Private _clientGUID As Guid

    Public Sub New(ByVal ClientGUID As Guid)
        _clientGUID = ClientGUID
    End Sub

#Region " Public Methods "


#Region "File"

#Region "Paths"

    ''' <summary>
    ''' Creates the folder on demand, so every read of LocalSaveLocation can touch the disk.
    ''' Exceptions are not caught here.
    ''' </summary>
    Private Function getLocalSaveLocation() As String
        Dim clientFilePath As String = Config.getDocumentStorageLocal

        clientFilePath = Path.Combine(clientFilePath, _clientGUID.ToString)
        If My.Computer.FileSystem.DirectoryExists(clientFilePath) = False Then
            My.Computer.FileSystem.CreateDirectory(clientFilePath)
        End If

        Return clientFilePath
    End Function

    ''' <summary>
    ''' An empty network root from Config comes back empty without creating anything. Any exception
    ''' while building or creating the folder also returns empty, which the image methods treat as
    ''' no network copy.
    ''' </summary>
    Private Function getNetworkSaveLocation() As String
        Dim sNetwork As String
        sNetwork = Config.getDocumentStorageNetwork

        Try
            If sNetwork <> String.Empty Then
                sNetwork = Path.Combine(sNetwork, _clientGUID.ToString)
                If My.Computer.FileSystem.DirectoryExists(sNetwork) = False Then
                    My.Computer.FileSystem.CreateDirectory(sNetwork)
                End If
            End If
        Catch
            Return ""
        End Try

        Return sNetwork
    End Function

    Public ReadOnly Property LocalSaveLocation As String
        Get
            Return getLocalSaveLocation()
        End Get
    End Property

    Public ReadOnly Property NetworkSaveLocation As String
        Get
            Return getNetworkSaveLocation()
        End Get
    End Property
#End Region


#End Region

#Region "Image"
    ''' <summary>
    ''' Returns Nothing when the file is absent or cannot be decoded. The caller owns the returned
    ''' clone.
    ''' </summary>
    Public Function LoadClientImage() As Image
        Dim sPath As String = LocalSaveLocation

        If Len(sPath) > 0 Then
            Dim FullPath As String = Path.Combine(sPath, "ClientImage")

            If My.Computer.FileSystem.FileExists(FullPath) Then
                Try
                    ' The copy is returned and the loaded image disposed, so the file is not left locked.
                    Using loaded As Image = Image.FromFile(FullPath)
                        Return CType(loaded.Clone(), Image)
                    End Using
                Catch ex As Exception
                End Try
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Copies the chosen file into the local folder, overwriting any old one. For network installs
    ''' while Online it also mirrors the file to the network folder. It returns a clone of the
    ''' stored local image, or a clone of the anonymous resource if the local copy or the load
    ''' fails. Network failures only show a message and do not change the result.
    ''' </summary>
    Public Function SaveClientImage(ByVal filePath As String, Online As Boolean) As Image
        Dim sPath As String = LocalSaveLocation

        If sPath = String.Empty Then
            Return CType(My.Resources.anonymous.Clone, Image)
        End If

        Dim fullPath = Path.Combine(sPath, "ClientImage")

        ' copy the file
        Try
            My.Computer.FileSystem.CopyFile(filePath, fullPath, True)
        Catch ex As Exception
            MessageBox.Show("Copy of file to storage failed" & vbNewLine & vbNewLine & ex.Message, "File copy failed", MessageBoxButtons.OK)

            Return CType(My.Resources.anonymous.Clone, Image)
        End Try

        ' save to network if network  version and we are online
        Dim networkPath As String = ""
        If Config.getIsNetworkVersion And Online Then
            Dim cFolder = NetworkSaveLocation
            ' Skips the mirror when the network folder resolves to the local one, compared
            ' case-insensitively, so the file is never copied onto itself.
            If Not IsDBNull(cFolder) AndAlso cFolder <> String.Empty AndAlso cFolder.ToLower <> sPath.ToLower Then
                'Copy to network location
                networkPath = Path.Combine(NetworkSaveLocation, "ClientImage")

                ' Each read of NetworkSaveLocation reruns the lookup and folder creation.
                If Not My.Computer.FileSystem.DirectoryExists(NetworkSaveLocation) Then
                    MessageBox.Show("Network shared save location not found" & vbNewLine & "Cannot save the image to the shared directory", "Network location not available", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Try
                        My.Computer.FileSystem.CopyFile(filePath, networkPath, True)
                    Catch ex As Exception
                        MessageBox.Show("Copy of Image to Network storage failed" & vbNewLine & vbNewLine & ex.Message, "Image copy failed", MessageBoxButtons.OK)
                    End Try
                End If
            End If
        End If

        Try
            ' Loads from the stored local copy rather than the source path, so the result shows
            ' what was actually saved.
            Using loaded As Image = Image.FromFile(fullPath)
                Return CType(loaded.Clone(), Image)
            End Using
        Catch ex As Exception
            MessageBox.Show("Error loading image" & vbNewLine & ex.Message, "vellaLix Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return CType(My.Resources.anonymous.Clone, Image)
        End Try
    End Function

    ''' <summary>
    ''' Both deletions share one Try. If deleting the local copy fails, for example because it does
    ''' not exist, the network copy is left alone and the error is swallowed.
    ''' </summary>
    Public Sub DeleteClientImage()
        Dim imageName As String = "ClientImage"
        Dim fullPath = Path.Combine(LocalSaveLocation, imageName)

        Try
            My.Computer.FileSystem.DeleteFile(fullPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently, Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)

            ' delete the network image if it is a network demo client
            If Config.getIsNetworkVersion Then
                If Not IsDBNull(NetworkSaveLocation) Then
                    If NetworkSaveLocation <> String.Empty Then

                        Dim networkFullPath As String = String.Empty

                        networkFullPath = Path.Combine(NetworkSaveLocation, imageName)

                        If My.Computer.FileSystem.DirectoryExists(NetworkSaveLocation) Then
                            My.Computer.FileSystem.DeleteFile(networkFullPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently, Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)
                        End If
                    End If
                End If
            End If
        Catch

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Scales to 80% in each dimension and writes a PNG to a new temp file. It repeats on that
    ''' output until the PNG is at most 100000 bytes, then returns the last temp path. Example:
    ''' 1000x800 becomes 800x640, then 640x512. The input file is never deleted, only the
    ''' intermediate temp files.
    ''' </summary>
    Public Function ResizeClientImage(ByVal imgLocation As String) As String

        ' resize image for TG (Using approximation of 800*600 resolution used in typegen3
        Dim img As Image = Image.FromFile(imgLocation)
        ' Assigning the Double product to Integer rounds it: 1001 * 0.8 = 800.8 becomes 801.
        Dim newWidth As Integer = img.Width * 0.8
        Dim newHeight As Integer = img.Height * 0.8

        ' scale the image
        Dim bmp As New Bitmap(newWidth, newHeight)

        Dim g As Graphics = Graphics.FromImage(bmp)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        g.DrawImage(img, New Rectangle(0, 0, newWidth, newHeight), New Rectangle(0, 0, img.Width, img.Height), GraphicsUnit.Pixel)
        g.Dispose()

        ' GetTempFileName creates an empty file, which Save then overwrites.
        Dim tempFileName As String = My.Computer.FileSystem.GetTempFileName()
        ' save new image
        bmp.Save(tempFileName, System.Drawing.Imaging.ImageFormat.Png)
        img.Dispose()
        bmp.Dispose()

        ' Measures the re-encoded PNG, not the source, so a small JPEG can still grow past the
        ' limit and cause another pass.
        If My.Computer.FileSystem.GetFileInfo(tempFileName).Length > 100000 Then
            ' recurse if file is larger than 100kb
            Dim tempFile As String = tempFileName
            tempFileName = ResizeClientImage(tempFileName)
            ' Deleted only after the recursive call has finished reading it.
            My.Computer.FileSystem.DeleteFile(tempFile)
        End If

        Return tempFileName

    End Function

#End Region


End Class
