''' <summary>
''' Data holder for a client document: owning client, file location, description, notes, owner ID
''' and a CRC string.
''' </summary>
Public Class Document
    Public Property ClientName As String
    Public Property ClientGUID As System.Guid
    Public Property DocumentLocation As String
    Public Property DocumentDescription As String
    Public Property CallNotes As String
    Public Property OwnerID As Integer
    Public Property CRC As String

End Class
