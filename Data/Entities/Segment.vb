Namespace vellaLix.Data

    ''' <summary>
    ''' A named segment with a generated Guid key and no typed criteria operands.
    ''' </summary>
    Public Class Segment
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property SegmentGUID As Guid
        Public Property SegmentName As String
    End Class

End Namespace
