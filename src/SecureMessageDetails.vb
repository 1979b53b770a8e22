''' <summary>
''' Plain holder for a file path and a file name, each set and read on its own. Nothing here
''' combines or checks them, and both are Nothing until set.
''' </summary>
Public Class SecureMessageDetails

    Private _filePath As String
    Private _fileName As String

    Public Sub New()
    End Sub

    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal value As String)
            _filePath = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property

End Class
