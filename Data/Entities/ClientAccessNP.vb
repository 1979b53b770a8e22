Namespace vellaLix.Data

    ''' <summary>One ClientAccess row read by raw SQL (ClientPermissions); members in the column order of that query.</summary>
    <NonPersistent>
    Public Class ClientAccessNP
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key> Public Property ClientAccessGUID As Guid
        Public Property ClientGUID As Guid
        Public Property UserID As Integer
        Public Property PrimaryPractitioner As Boolean
        Public Property ManualUpdate As Boolean
        Public Property Consultations As Integer
        Public Property History As Integer
        Public Property Demographics As Integer
        Public Property Documents As Integer
    End Class

End Namespace
