' Presents an add-email view with a client list and turns a chosen email into a stored client
' document through ClientEmailSave. The email is either the current Outlook selection or a parsed
' MIME message. The GetEmailDetails overloads build a short text summary of title, sender and
' attachment names for display, and the MIME one also writes the message to a temp .eml file.
Imports System.IO
Public Class ClientEmailAddPresenter
    Private _view As IClientEmailAdd

    Public Sub New(view As IClientEmailAdd)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' The client list is filled once, at construction, with all five flags false.
        _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, False, False)
    End Sub

    Public Sub SaveEmail()
        Dim clientEmailSaver = New ClientEmailSave()
        ' The target client is the one on the view's Email object; this overload saves whatever is
        ' selected in Outlook.
        clientEmailSaver.SaveEmail(_view.Email.ClientGUID)
    End Sub
    Public Sub SaveEmail(ByVal emailMsg As LumiSoft.Net.Mime.Mime)
        Dim clientEmailSaver = New ClientEmailSave()
        clientEmailSaver.SaveEmail(_view.Email.ClientGUID, emailMsg)
    End Sub
    Public Function GetEmailDetails() As String
        ' Works on the mail items selected in the active Outlook explorer. Each one appends its
        ' own Title, Sender and attachment block, so several selected mails give blocks that run
        ' one after another.
        Dim outlook = New Microsoft.Office.Interop.Outlook.Application
        Dim Explorer = outlook.ActiveExplorer
        Dim objMail As Microsoft.Office.Interop.Outlook.MailItem
        Dim objsel As Microsoft.Office.Interop.Outlook.Selection
        Dim response As String = ""

        objsel = Explorer.Selection
        For Each objMail In objsel
            Dim title = objMail.Subject
            Dim sender = objMail.SenderName
            Dim attachments As String = ""
            ' Outlook's Attachments collection is 1-based, so the loop runs from 1 to Count.
            For i As Integer = 1 To objMail.Attachments.Count
                attachments = attachments & objMail.Attachments(i).FileName & vbCrLf
            Next i
            If attachments = "" Then attachments = "No attachments"
            response += ("Title: " & title & vbCrLf & "Sender: " & sender & vbCrLf & attachments)
        Next objMail
        Return response
    End Function
    Public Function GetEmailDetails(ByVal emailmsg As LumiSoft.Net.Mime.Mime) As String
        Dim mime = emailmsg.MainEntity

        Dim documentSaver As New ClientDocumentSave()
        Dim tempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp
        ' Characters that Windows file names do not allow are turned into dashes before the
        ' subject becomes the temp file name. A subject of "Re: Q?" gives "Re- Q-.eml".
        Dim charArray = {"\", "/", ":", "*", "?", Chr(34), "<", ">", "|"}
        Dim title = mime.Subject

        For i = 0 To charArray.Length - 1 'replace characters that are not allowed in file names with "-"
            title = Replace(title, charArray(i), "-")
        Next

        Dim tempFile = Path.Combine(tempFolder, title & ".eml")
        emailmsg.ToFile(tempFile)
        Dim attachments As String = ""

        For i = 0 To emailmsg.Attachments.Length - 1
            ' Unlike the Outlook overloads, attachment names here are joined with no separator.
            attachments += emailmsg.Attachments(i).ContentDisposition_FileName
        Next

        If attachments = "" Then attachments = "No attachments"
        Return ("Title: " & title & vbCrLf & "Sender: " & mime.From.ToAddressListString & vbCrLf & attachments)
    End Function

    Public Function GetEmailDetails(ByVal msgFile As String) As String
        Dim outlook = New Microsoft.Office.Interop.Outlook.Application
        Dim Explorer = outlook.ActiveExplorer
        Dim objMail As Microsoft.Office.Interop.Outlook.MailItem
        Dim objsel As Microsoft.Office.Interop.Outlook.Selection
        Dim response As String = ""

        objsel = Explorer.Selection
        For Each objMail In objsel
            Dim title = objMail.Subject
            Dim sender = objMail.SenderName
            Dim attachments As String = ""
            For i As Integer = 1 To objMail.Attachments.Count
                attachments = attachments & objMail.Attachments(i).FileName & vbCrLf
            Next i
            If attachments = "" Then attachments = "No attachments"
            response += ("Title: " & title & vbCrLf & "Sender: " & sender & vbCrLf & attachments)
        Next objMail
        Return response
    End Function

End Class
