' Stand-in for MailChimp.Net (the client of MailChimp's web API, which no machine here reaches): a manager whose
' list members and merge fields live in a local in-process store, per list id, shared by every manager, so a
' sync adds, updates and reads back subscribers. Our own plain code.
Imports MailChimp.Net.Core
Imports MailChimp.Net.Interfaces
Imports MailChimp.Net.Models

Namespace MailChimp.Net.Models

    Public Enum Status
        Undefined
        Subscribed
        Unsubscribed
    End Enum

    Public Class Member
        Public Property EmailAddress As String
        Public Property MergeFields As New Dictionary(Of String, Object)
        Public Property Status As Status
        ''' <summary>The status a member gets when AddOrUpdate creates it.</summary>
        Public Property StatusIfNew As Status

        Friend Function Copy() As Member
            Return New Member With {.EmailAddress = EmailAddress, .Status = Status, .MergeFields = New Dictionary(Of String, Object)(MergeFields)}
        End Function
    End Class

    Public Class MergeField
        Public Property Name As String
        Public Property Tag As String
        Public Property Type As String

        Friend Function Copy() As MergeField
            Return New MergeField With {.Name = Name, .Tag = Tag, .Type = Type}
        End Function
    End Class

End Namespace

Namespace MailChimp.Net.Core

    Public Class MemberRequest
        Public Property Status As Status?
        Public Property Limit As Integer?
    End Class

    Public Class MergeFieldRequest
    End Class

End Namespace

Namespace MailChimp.Net.Interfaces

    Public Interface IMemberLogic
        Function GetAllAsync(listId As String, Optional request As MemberRequest = Nothing) As Task(Of IEnumerable(Of Member))
        Function AddOrUpdateAsync(listId As String, member As Member) As Task(Of Member)
    End Interface

    Public Interface IMergeFieldLogic
        Function GetAllAsync(listId As String, Optional request As MergeFieldRequest = Nothing) As Task(Of IEnumerable(Of MergeField))
        Function AddAsync(listId As String, mergeField As MergeField) As Task(Of MergeField)
    End Interface

End Namespace

Namespace MailChimp.Net

    Public Class MailChimpManager
        Private Shared ReadOnly _memberStore As New Dictionary(Of String, List(Of Member))
        Private Shared ReadOnly _mergeFieldStore As New Dictionary(Of String, List(Of MergeField))

        Public Sub New(apiKey As String)
        End Sub

        Public ReadOnly Property Members As IMemberLogic = New MemberLogic()
        Public ReadOnly Property MergeFields As IMergeFieldLogic = New MergeFieldLogic()

        ''' <summary>The stored members of a list (an empty list at first); a test fills and reads it.</summary>
        Public Shared Function ListMembers(listId As String) As List(Of Member)
            SyncLock _memberStore
                If Not _memberStore.ContainsKey(listId) Then _memberStore(listId) = New List(Of Member)()
                Return _memberStore(listId)
            End SyncLock
        End Function

        ''' <summary>The stored merge fields of a list (an empty list at first).</summary>
        Public Shared Function ListMergeFields(listId As String) As List(Of MergeField)
            SyncLock _mergeFieldStore
                If Not _mergeFieldStore.ContainsKey(listId) Then _mergeFieldStore(listId) = New List(Of MergeField)()
                Return _mergeFieldStore(listId)
            End SyncLock
        End Function

        Private Class MemberLogic
            Implements IMemberLogic

            ''' <summary>Copies of the list's members, of request.Status only when given, at most request.Limit.</summary>
            Public Function GetAllAsync(listId As String, Optional request As MemberRequest = Nothing) As Task(Of IEnumerable(Of Member)) Implements IMemberLogic.GetAllAsync
                Dim found = ListMembers(listId).Where(Function(m) request?.Status Is Nothing OrElse m.Status = request.Status.Value)
                If request?.Limit IsNot Nothing Then found = found.Take(request.Limit.Value)
                Return Task.FromResult(Of IEnumerable(Of Member))(found.Select(Function(m) m.Copy()).ToList())
            End Function

            ''' <summary>
            ''' Finds the member by e-mail address (any case). A new member gets StatusIfNew (or Status when that is
            ''' Undefined); an existing one gets Status unless Undefined. Merge fields given are set on the member.
            ''' </summary>
            Public Function AddOrUpdateAsync(listId As String, member As Member) As Task(Of Member) Implements IMemberLogic.AddOrUpdateAsync
                Dim list = ListMembers(listId)
                Dim stored = list.FirstOrDefault(Function(m) String.Equals(m.EmailAddress, member.EmailAddress, StringComparison.OrdinalIgnoreCase))
                If stored Is Nothing Then
                    stored = New Member With {.EmailAddress = member.EmailAddress, .Status = If(member.StatusIfNew <> Status.Undefined, member.StatusIfNew, member.Status)}
                    list.Add(stored)
                ElseIf member.Status <> Status.Undefined Then
                    stored.Status = member.Status
                End If
                For Each field In member.MergeFields
                    stored.MergeFields(field.Key) = field.Value
                Next
                Return Task.FromResult(stored.Copy())
            End Function
        End Class

        Private Class MergeFieldLogic
            Implements IMergeFieldLogic

            Public Function GetAllAsync(listId As String, Optional request As MergeFieldRequest = Nothing) As Task(Of IEnumerable(Of MergeField)) Implements IMergeFieldLogic.GetAllAsync
                Return Task.FromResult(Of IEnumerable(Of MergeField))(ListMergeFields(listId).Select(Function(f) f.Copy()).ToList())
            End Function

            Public Function AddAsync(listId As String, mergeField As MergeField) As Task(Of MergeField) Implements IMergeFieldLogic.AddAsync
                ListMergeFields(listId).Add(mergeField.Copy())
                Return Task.FromResult(mergeField.Copy())
            End Function
        End Class
    End Class

End Namespace
