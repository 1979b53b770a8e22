''' <summary>
''' Options screen contract that supplies only whether user administration should be shown.
''' </summary>
Public Interface IOptions

    ReadOnly Property ShowUserAdmin As Boolean

End Interface
