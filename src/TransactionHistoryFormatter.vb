' Builds the text entries kept in a transaction's history. Each entry starts with the current
' local time as yyyy-MM-dd HH:mm:ss, a comma, the user name and a comma, then action-specific
' wording. Most methods take the existing history as CurrentMessage and return the new entry, a
' line break, then that history, so the newest entry sits on top. All members are Shared and keep
' no state. One method writes to the database itself, prepending its entry to the GLHistory column
' of a GeneralLedger row through a SQL UPDATE.
Imports System.Text
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Class TransactionHistoryFormatter

    ''' <summary>
    ''' Starts every entry. The time comes from Now, so it is local clock time in 24-hour form.
    ''' </summary>
    Private Shared Function PrependDateTimeUser(sb As StringBuilder, currentUser As String) As StringBuilder
        sb.Append(Now.ToString("yyyy-MM-dd HH:mm:ss"))
        sb.Append(", ")
        sb.Append(currentUser)
        sb.Append(", ")
        Return sb
    End Function

    ''' <summary>
    ''' The text is returned as typed, quotes included: callers store it through the GLHistory
    ''' property, or double the quotes themselves where they place it in a SQL literal.
    ''' CurrentMessage is appended unchanged.
    ''' </summary>
    Private Shared Function AppendPreviousMessages(sb As StringBuilder, CurrentMessage As String) As StringBuilder
        ' The line break always separates the new entry from the older history, even when
        ' CurrentMessage is empty, so an entry with no history still ends in a newline.
        sb.AppendLine()
        sb.Append(CurrentMessage)
        Return sb

    End Function

    Public Shared Function TransactionAdded(CurrentMessage As String, CurrentUser As String, Amount As String) As String
        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder(), CurrentUser)
        sb.Append("Added ")
        sb.Append(Amount)
        sb.Append(" ")
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString
    End Function

    Public Shared Function TransactionEdited(CurrentMessage As String, CurrentUser As String, Amount As String, Message As String) As String
        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder, CurrentUser)
        sb.Append("Edited")
        sb.Append(" ")
        sb.Append(Amount)
        sb.Append(" ")
        ' AppendLine here plus the break in AppendPreviousMessages leaves a blank line between
        ' this entry and the older history.
        sb.AppendLine(Message)
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString
    End Function

    Public Shared Function TransactionRemoved(CurrentMessage As String, CurrentUser As String, Amount As String, VoidedOrDeleted As String, VoidDeletedReason As String) As String
        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder, CurrentUser)
        sb.Append(VoidedOrDeleted)
        sb.Append(" ")
        ' Amount and Reason each end their own line, so the entry spans two lines and is followed
        ' by a blank line before the older history.
        sb.AppendLine(Amount)
        sb.AppendLine($"Reason: {VoidDeletedReason}")
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString
    End Function

    Public Shared Function TransactionAddedRemovedFromExisting(CurrentMessage As String, CurrentUser As String, TransactionTypeAddedRemoved As String, AddedOrRemoved As String, TransactionTypeAddedRemovedID As String, Amount As String) As String

        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder, CurrentUser)
        sb.Append(TransactionTypeAddedRemoved)
        sb.Append(" ")
        sb.Append(TransactionTypeAddedRemovedID)
        sb.Append(" ")
        sb.Append(AddedOrRemoved)
        sb.Append(" ")
        sb.Append(Amount)
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString

    End Function

    Public Shared Function TransactionSetToZero(CurrentMessage As String, CurrentUser As String, TransactionTypeAddedRemoved As String, AddedOrRemoved As String, Reason As String) As String

        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder, CurrentUser)
        sb.Append(TransactionTypeAddedRemoved)
        sb.Append(" ")
        sb.Append(AddedOrRemoved)
        sb.Append(" ")
        sb.Append(Reason)
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString

    End Function

    Public Shared Function InvoiceItemAddedRemoved(CurrentMessage As String, CurrentUser As String, InvoiceItemDescription As String, AddedOrRemoved As String, Amount As String) As String

        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder, CurrentUser)
        sb.Append(InvoiceItemDescription)
        sb.Append(" ")
        sb.Append(AddedOrRemoved)
        sb.Append(" ")
        sb.Append(Amount)
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString

    End Function
    ''' <summary>
    ''' Writes the same wording as TransactionAddedRemovedFromExisting, but straight to the ledger
    ''' row identified by glGUID instead of returning text.
    ''' </summary>
    Public Shared Sub TransactionAddedRemovedFromExisting_UpdateOpposite(glGUID As Guid, CurrentUser As String, TransactionTypeAddedRemoved As String, AddedOrRemoved As String, TransactionTypeAddedRemovedID As String, Amount As String)

        Dim sb As StringBuilder = New StringBuilder()
        sb = PrependDateTimeUser(sb, CurrentUser)
        sb.Append(TransactionTypeAddedRemoved)
        sb.Append(" ")
        sb.Append(TransactionTypeAddedRemovedID)
        sb.Append(" ")
        sb.Append(AddedOrRemoved)
        sb.Append(" ")
        sb.Append(Amount)
        sb.Append(vbCrLf)
        ' Quotes are doubled so the text stays inside the SQL string literal; Replace changes the
        ' builder in place.
        sb = sb.Replace("'", "''")
        Using uow As New UOWBPA(XpoDefault.DataLayer)
            ' The entry, ending in vbCrLf, is concatenated in front of the stored GLHistory,
            ' matching the newest-on-top order the other methods return.
            Dim sql As String = String.Format(
                   "UPDATE GeneralLedger SET GLHistory = '{0}' + GLHistory WHERE GLGUID = '{1}'",
                     sb.ToString, glGUID.ToString)
            uow.ExecuteNonQuery(sql)
        End Using

    End Sub

    Public Shared Function TransactionMessageAdded(CurrentMessage As String, CurrentUser As String, Message As String) As String
        Dim sb As StringBuilder = PrependDateTimeUser(New StringBuilder(), CurrentUser)
        sb.Append(Message)
        AppendPreviousMessages(sb, CurrentMessage)
        Return sb.ToString
    End Function

End Class
