Namespace vellaLix.Data

    ''' <summary>
    ''' A service type described by one text field, keyed by a generated Guid.
    ''' </summary>
    Public Class ServiceType
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ServiceTypeGUID As Guid
        Public Property Description As String
    End Class

End Namespace
