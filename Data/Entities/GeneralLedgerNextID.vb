Namespace vellaLix.Data

    ''' <summary>The next number of a transaction type at a location (-1: all locations).</summary>
    Public Class GeneralLedgerNextID
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property GLNextIDGUID As Guid
        ''' <summary>
        ''' A row is chosen by the pair of transaction type and location. By the summary above,
        ''' location -1 covers all locations.
        ''' </summary>
        Public Property GLNextIDTransactionTypeID As Integer
        Public Property GLNextIDLocationID As Integer
        ''' <summary>
        ''' Holds the next number only, and no method here reads or advances it.
        ''' </summary>
        Public Property GLNextID As Integer

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property GLNextIDLocationID As OperandProperty
                Get
                    ' Combined with GLNextIDTransactionTypeID in one criteria, this selects the
                    ' row for one type at one location. Using -1 selects the row shared by all
                    ' locations.
                    Return New OperandProperty(GetNestedName("GLNextIDLocationID"))
                End Get
            End Property
            Public ReadOnly Property GLNextIDTransactionTypeID As OperandProperty
                Get
                    ' Filtering on this path alone can match several rows, one for each location.
                    Return New OperandProperty(GetNestedName("GLNextIDTransactionTypeID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
