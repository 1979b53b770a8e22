Namespace vellaLix.Data

    Public Class ProviderDetails
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ProviderDetailsGUID As Guid
        <Persistent("UserID"), Association("Users-ProviderDetails")> Public Property User As Users
        <Association("MedicareAuthGroup-Providers")> Public Property MedicareAuthGroup As MedicareAuthGroup
        Public Property ProviderNumber As String
        Public Property LocationID As Integer
        Public Property Active As Boolean
        ''' <summary>Result of the last check against the claiming service (OK, Mismatch, Missing, Duplicate).</summary>
        <NonPersistent> Public Property ErrorStatus As String

        ''' <summary>True when a stored value differs from the stored row, or when there is no stored row yet.</summary>
        Public Function HasChanges() As Boolean
            Using stored As New Session(XpoDefault.DataLayer)
                Dim s = stored.GetObjectByKey(Of ProviderDetails)(ProviderDetailsGUID)
                If s Is Nothing Then Return True
                Return s.ProviderNumber <> ProviderNumber OrElse s.LocationID <> LocationID OrElse s.Active <> Active OrElse
                       Not Equals(s.User?.UserID, User?.UserID) OrElse
                       Not Equals(s.MedicareAuthGroup?.MedicareAuthGroupGUID, MedicareAuthGroup?.MedicareAuthGroupGUID)
            End Using
        End Function
    End Class

End Namespace
