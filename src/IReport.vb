''' <summary>
''' Base report contract inherited by the report contracts such as IQuotes: a user ID plus flyout
''' setup and display.
''' </summary>
Public Interface IReport

    ReadOnly Property UserID() As Integer

    Sub InitialiseFlyout()
    Sub ShowFlyout()

End Interface
