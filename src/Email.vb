''' <summary>
''' Data holder for a client email: file location, description and notes.
''' </summary>
Public Class Email
    Public Property ClientName As String
    Public Property ClientGUID As System.Guid
    Public Property EmailFileLocation As String
    Public Property DocumentDescription As String
    Public Property CallNotes As String
End Class
