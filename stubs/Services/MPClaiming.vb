' Stand-in for MPClaiming (Medicare online claiming through a billing service, which no machine here reaches):
' the service's claim statuses, auth groups and providers live in a local in-process store that a test fills and
' reads back. Our own plain code.
Imports DevExpress.Xpo
Imports vellaLix.Data

Namespace MPClaiming

    Public Enum ReportDateRange
        Today
        Yesterday
        LastMonth
        Last3Months
        LastSixMonths
        LastTwelveMonths
        Other
    End Enum

    Public Class Main

        ''' <summary>Whether a Medicare site certificate is installed; False unless a test sets it.</summary>
        Public Shared Property MedicareCertificateFound As Boolean

        ''' <summary>The service's claim statuses by claim ID.</summary>
        Public Shared ReadOnly Property ClaimStatuses As New Dictionary(Of String, String)

        ''' <summary>The service's auth groups (by minor ID) with their providers.</summary>
        Public Shared ReadOnly Property AuthGroups As New List(Of Reports.AuthGroupReportItem)

        ''' <summary>The status the auth group report answers with ("FORBIDDEN" when the licence does not match).</summary>
        Public Shared Property AuthGroupReportStatus As String = "SUCCESS"

        ''' <summary>A copy of the service's auth groups and providers.</summary>
        Public Shared Function AuthGroupReport() As Reports.AuthGroupReportData
            Return New Reports.AuthGroupReportData With {
                .status = AuthGroupReportStatus,
                .items = AuthGroups.Select(Function(g) New Reports.AuthGroupReportItem With {
                    .minorID = g.minorID,
                    .providers = g.providers.Select(Function(p) New Reports.AuthGroupReportProvider With {.active = p.active, .providerNumber = p.providerNumber}).ToList()}).ToList()}
        End Function

        ''' <summary>The service's status of the claim; "NOT FOUND" for a claim it does not hold.</summary>
        Public Shared Function CheckStatus(claimID As Object, claimHistoryGUID As Object, authGroupID As Object) As String
            Dim status As String = Nothing
            If claimID IsNot Nothing AndAlso ClaimStatuses.TryGetValue(claimID.ToString(), status) Then Return status
            Return "NOT FOUND"
        End Function

        ''' <summary>The status of each claim, one line each.</summary>
        Public Shared Function CheckStatus(claims As XPCollection(Of MedicareClaimHistory)) As String
            Dim statuses As New List(Of String)
            For Each claim As MedicareClaimHistory In claims
                statuses.Add(CheckStatus(claim.ClaimID, claim.MedicareClaimHistoryGUID, Nothing))
            Next
            Return String.Join(vbCrLf, statuses)
        End Function

        ''' <summary>Registers the provider in its auth group; "SUCCESS", or the reason it was refused.</summary>
        Public Shared Function ProviderAdd(provider As ProviderDetails) As String
            Dim group = FindGroup(provider)
            If group Is Nothing Then Return "FAILED: auth group not found"
            If group.providers.Any(Function(p) p.providerNumber = provider.ProviderNumber) Then Return $"FAILED: provider {provider.ProviderNumber} already exists"
            group.providers.Add(New Reports.AuthGroupReportProvider With {.providerNumber = provider.ProviderNumber, .active = provider.Active})
            Return "SUCCESS"
        End Function

        ''' <summary>Updates the provider's Active flag in its auth group; "SUCCESS", or the reason it was refused.</summary>
        Public Shared Function ProviderUpdate(provider As ProviderDetails) As String
            Dim registered = FindGroup(provider)?.providers.FirstOrDefault(Function(p) p.providerNumber = provider.ProviderNumber)
            If registered Is Nothing Then Return $"FAILED: provider {provider.ProviderNumber} not found"
            registered.active = provider.Active
            Return "SUCCESS"
        End Function

        Private Shared Function FindGroup(provider As ProviderDetails) As Reports.AuthGroupReportItem
            If provider.MedicareAuthGroup Is Nothing Then Return Nothing
            Return AuthGroups.FirstOrDefault(Function(g) g.minorID = provider.MedicareAuthGroup.MinorId)
        End Function

    End Class

End Namespace

Namespace MPClaiming.Reports

    Public Class AuthGroupReportData
        Public Property items As List(Of AuthGroupReportItem)
        Public Property status As String
    End Class

    Public Class AuthGroupReportItem
        Public Property minorID As Integer
        Public Property providers As New List(Of AuthGroupReportProvider)
    End Class

    Public Class AuthGroupReportProvider
        Public Property active As Boolean
        Public Property providerNumber As String
    End Class

End Namespace

Namespace MPClaiming.ClaimingComAu

    Public Class AuthGroupLicense
        Public Property active As Boolean
        Public Property id As Integer
        Public Property minorID As Integer
        Public Property name As String
    End Class

    Public Class MedicareLicense
        Public Property authGroupLicenses As New List(Of AuthGroupLicense)
    End Class

End Namespace
