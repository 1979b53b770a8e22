''' <summary>
''' Data holder for a client call; TimeElapsed is read as seconds when saved.
''' </summary>
Public Class PhoneCall
    Public Property ClientName As String
    Public Property TimeElapsed As Long
    Public Property ClientGUID As System.Guid
    Public Property PhoneCallGUID As System.Guid
    Public Property CallNotes As String
End Class
