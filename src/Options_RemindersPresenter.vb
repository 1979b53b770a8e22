''' <summary>
''' Declares an empty presenter type with no fields, members or behaviour.
''' </summary>
Public Class Options_RemindersPresenter

End Class
