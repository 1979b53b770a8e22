''' <summary>
''' Declares an empty interface with no members, so implementing it requires nothing.
''' </summary>
Public Interface IEFTDailySummary
End Interface
