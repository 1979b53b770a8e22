Namespace vellaLix.Data

    ''' <summary>The benefit type of a client.</summary>
    Public Class vwClientBenefitType

        ''' <summary>The name of the client's benefit type; empty when it has none.</summary>
        Public Shared Function GetBT(clientGUID As Guid) As String
            Dim value = Query.Scalar("SELECT b.BenefitType FROM Client c INNER JOIN BenefitType b ON b.BenefitTypeGUID = c.BenefitTypeGUID WHERE c.ClientGUID = @p0", clientGUID)
            If value Is Nothing Then Return String.Empty
            Return CStr(value)
        End Function

    End Class

End Namespace
