' Client access view. It lists active and disabled users, permitted and not-permitted ClientAccess
' entries for one client Guid, and practitioners.
Imports vellaLix
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IClientAccess
    ''' <summary>
    ''' Takes no arguments, so it must act on the view's current not-permitted state.
    ''' </summary>
    Sub ProcessNotPermitted()
    ReadOnly Property ActiveUserList() As XPCollection(Of Users)
    ReadOnly Property DisabledUserList() As XPCollection(Of Users)
    Property PermittedUsers() As XPCollection(Of ClientAccess)
    Property NotPermittedUsers() As XPCollection(Of ClientAccess)
    Property ClientGUID() As Guid

    Property PractitionerList() As XPCollection(Of Users)

End Interface
