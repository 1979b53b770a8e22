''' <summary>
''' Declares an empty presenter type with no fields, members or behaviour.
''' </summary>
Public Class Options_OutlookPresenter

End Class
