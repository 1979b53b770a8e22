''' <summary>
''' Declares a public class that has no members and no behaviour.
''' </summary>
Public Class IOptions_Outlook


End Class
