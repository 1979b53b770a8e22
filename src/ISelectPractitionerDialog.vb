''' <summary>
''' Dialog contract that supplies only the chosen practitioner ID.
''' </summary>
Public Interface ISelectPractitionerDialog

    ReadOnly Property PractitionerID() As Integer
End Interface
