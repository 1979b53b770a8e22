''' <summary>
''' Option page contract: load settings, save settings, and apply changes with a Boolean result.
''' </summary>
Public Interface IOptionsBase

    Sub LoadSettings()
    Sub SaveSettings()
    Function ApplyChanges() As Boolean

End Interface
