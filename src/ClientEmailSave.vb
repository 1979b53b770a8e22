' Files an email against a client in four steps: write it to a temp file named after its subject,
' pass that file to ClientDocumentSave as an Email contact, describe it by subject, sender, date
' and attachments, and delete the temp file. Three entry points cover the Outlook selection, a
' LumiSoft MIME message and a System.Net.Mail message. Each one turns away emails with no subject,
' because the subject becomes the file name.
Imports System.IO
Imports DevExpress.XtraEditors
Public Class ClientEmailSave

    Public Sub SaveEmail(ByVal ClientGUID As Guid)
        ' Reads the active Outlook explorer's selection, so several selected mails are filed in
        ' one call, each as its own contact.
        Dim outlook = New Microsoft.Office.Interop.Outlook.ApplicationClass
        Dim documentSaver As New ClientDocumentSave()
        Dim Explorer = outlook.ActiveExplorer
        Dim objMail As Microsoft.Office.Interop.Outlook.MailItem
        Dim objsel As Microsoft.Office.Interop.Outlook.Selection
        objsel = Explorer.Selection
        Dim tempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp
        Dim charArray = {"\", "/", ":", "*", "?", Chr(34), "<", ">", "|"}
        For Each item As Object In objsel
            ' Only mails are filed; other selected items, such as meeting requests, are passed over.
            objMail = TryCast(item, Microsoft.Office.Interop.Outlook.MailItem)
            If IsNothing(objMail) Then Continue For
            ' A mail with no subject is skipped with a message, and the loop moves on to the next
            ' selected item.
            If Not IsNothing(objMail.Subject) AndAlso objMail.Subject.Length > 0 Then
                Dim title = objMail.Subject
                For i = 0 To charArray.Length - 1 'replace characters that are not allowed in file names with "-"
                    title = Replace(title, charArray(i), "-")
                Next
                ' Same-subject mails reuse one temp path, which works because each file is deleted
                ' before the next item is saved.
                Dim tempFile = Path.Combine(tempFolder, title & ".msg")
                objMail.SaveAs(tempFile)
                Dim attachments As String = ""
                ' Errors while reading attachment names are swallowed. The description then
                ' carries whatever was gathered, which can be an empty string rather than "No
                ' attachments".
                Try
                    For i As Integer = 1 To objMail.Attachments.Count
                        attachments = attachments & objMail.Attachments(i).FileName & vbCrLf
                    Next i

                    If attachments = "" Then attachments = "No attachments"
                Catch
                End Try
                Try
                    ' SaveDocumentProcess reports its own errors and returns an empty string. This
                    ' retry is therefore reached by exceptions thrown while its arguments are
                    ' built, such as reading the sender address or sent time, and it saves with
                    ' the subject alone.
                    documentSaver.SaveDocumentProcess(ClientGUID, tempFile, title & vbCrLf & "Sender: " & objMail.SenderEmailAddress & vbCrLf & objMail.SentOn.ToString & vbCrLf & attachments, ApplicationEnums.ContactType.Email)
                Catch ex As Exception 'adding the 3rd param because it seems to screw up in winmail emails
                    documentSaver.SaveDocumentProcess(ClientGUID, tempFile, title, ApplicationEnums.ContactType.Email)
                End Try
                Try
                    ' Only IO errors on delete are swallowed, which leaves the temp file in place;
                    ' other exception types still propagate.
                    System.IO.File.Delete(tempFile)
                Catch ioex As System.IO.IOException
                End Try
            Else
                MsgBox("An email cannot be saved unless it has a Subject line", vbOKOnly, "No Subject Line")
            End If
        Next item
    End Sub

    Public Sub SaveEmail(ByVal ClientGUID As Guid, ByVal emailmsg As LumiSoft.Net.Mime.Mime)
        ' A null message means the drop held no email, such as pasted text, so the user is told
        ' and nothing is saved.
        If IsNothing(emailmsg) Then
            XtraMessageBox.Show("Please drag an email from Outlook, Outlook Express, or Windows Mail to this window." & vbCrLf & "It is not designed to hold text pasted into it" & vbCrLf & vbCrLf & "If you wish to record text, please record it as a Phone message", "No Email message found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim documentSaver As New ClientDocumentSave()
        Dim tempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp
        ' Unlike the Outlook path, this list also turns spaces into dashes: "Re: Q?" becomes
        ' "Re--Q-.eml".
        Dim charArray = {"\", "/", ":", "*", "?", Chr(34), "<", ">", "|", " "}
        If Not IsNothing(emailmsg.MainEntity.Subject) AndAlso emailmsg.MainEntity.Subject.Length > 0 Then
            Dim title = emailmsg.MainEntity.Subject
            For i = 0 To charArray.Length - 1 'replace characters that are not allowed in file names with "-"
                title = Replace(title, charArray(i), "-")
            Next
            Dim tempFile = Path.Combine(tempFolder, title & ".eml")
            emailmsg.ToFile(tempFile)
            Dim attachments As String = ""

            For Each ent In emailmsg.Attachments
                ' Attachment file names are joined with no separator.
                attachments += ent.ContentDisposition_FileName
            Next

            If attachments = "" Then attachments = "No attachments"
            'save pasted email
            documentSaver.SaveDocumentProcess(ClientGUID, tempFile, String.Format("{0}{1}Sender: {2}{1}{3}{1}{4}", title, vbCrLf, emailmsg.MainEntity.From.ToAddressListString, emailmsg.MainEntity.Date, attachments), ApplicationEnums.ContactType.Email)
            Try
                System.IO.File.Delete(tempFile)
            Catch ioex As System.IO.IOException
            End Try
        Else
            MsgBox("An email cannot be saved unless it has a Subject line", vbOKOnly, "No Subject Line")
        End If
    End Sub

    Public Sub SaveEmailEx(ByVal ClientGUID As Guid, ByVal emailmsg As System.Net.Mail.MailMessage, ByVal attachmentInfo As String)
        If IsNothing(emailmsg) Then
            XtraMessageBox.Show("Please drag an email from Outlook, Outlook Express, or Windows Mail to this window." & vbCrLf & "It is not designed to hold text pasted into it" & vbCrLf & vbCrLf & "If you wish to record text, please record it as a Phone message", "No Email message found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim documentSaver As New ClientDocumentSave()
        Dim tempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp
        Dim charArray = {"\", "/", ":", "*", "?", Chr(34), "<", ">", "|", " "}
        If Not IsNothing(emailmsg.Subject) AndAlso emailmsg.Subject.Length > 0 Then
            Dim title = emailmsg.Subject

            For i = 0 To charArray.Length - 1 'replace characters that are not allowed in file names with "-"
                title = Replace(title, charArray(i), "-")
            Next
            Dim tempFile = Path.Combine(tempFolder, title & ".eml")
            MailMessageExt.Save(emailmsg, tempFile)

            ' Attachment text comes ready-made from the caller; only an empty value is replaced.
            If attachmentInfo = "" Then attachmentInfo = "No attachments"
            'save pasted email
            documentSaver.SaveDocumentProcess(ClientGUID, tempFile, (title & vbCrLf & "Sender: " & emailmsg.From.Address & vbCrLf & DateTime.Now.ToShortTimeString & vbCrLf & attachmentInfo), ApplicationEnums.ContactType.Email)
            Try
                System.IO.File.Delete(tempFile)
            Catch ioex As System.IO.IOException
            End Try
        Else
            MsgBox("An email cannot be saved unless it has a Subject line", vbOKOnly, "No Subject Line")
        End If
    End Sub

End Class
