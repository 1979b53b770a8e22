Namespace vellaLix.Data

    ''' <summary>The unit of work the billing, payment and appointment screens load and commit their rows in.</summary>
    Public Class UOWBPA
        Inherits UnitOfWork

        Public Sub New(layer As IDataLayer)
            MyBase.New(layer)
        End Sub
    End Class

End Namespace
