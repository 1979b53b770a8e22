' Matches referrers whose ReferrerSecureMessagingProvider is "2" against the Argus web service,
' using each referrer's stored email address, and rewrites each single match as a
' service-practitioner key. Update opens one unit of work and connects. It then searches once per
' referrer and records an outcome text per referrer in ReferrerResults. All edits are committed
' together at the end.
Option Strict On

Imports vellaLix.Data
Imports vellaLix.MPLicense

Public Class ArgusUpdater
    Public Function Update(MPS As MPSettings) As String
        Dim UOW As New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)

        Dim qArgusRefs = New DevExpress.Xpo.XPCollection(Of Data.Referrers)(UOW, Data.Referrers.Fields.ReferrerSecureMessagingProvider = "2")

        ReferrerResults = New List(Of KeyValuePair(Of String, String))

        Dim Argus As New MPHL7.HL7_ArgusWeb
        Dim result As String = ""

        Dim strURL As String = $"http://{MPS.ArgusServerHostname}:{MPS.ArgusServerPort}/ArgusWebServiceAPI/ArgusWebServiceAPI_V2"
        ' On a failed connection it returns before the loop, so nothing is searched or committed
        ' and ReferrerResults stays empty.
        If Not Argus.Init(MPS.ArgusClientUsername, MPS.ArgusClientPassword, strURL, result) Then
            result = $"Error connecting to Argus Database{vbCrLf}URL:{strURL}{vbCrLf}{result}"
            Return result
        End If

        For Each refArgus In qArgusRefs
            If Not String.IsNullOrEmpty(refArgus.ArgusEmailAddress) Then
                Dim listPracs As List(Of MPHL7.ArgusResultsFinal.ServicePractitioner) = New List(Of MPHL7.ArgusResultsFinal.ServicePractitioner)

                Argus.SearchArgus(refArgus.ArgusEmailAddress, MPHL7.HL7_ArgusWeb.ArgusSearchType.RecipientEmail, listPracs)
                ' Multiple matches or no match leave ArgusEmailAddress unchanged; only exactly one
                ' match rewrites it.
                If listPracs.Count > 1 Then
                    ReferrerResults.Add(New KeyValuePair(Of String, String)(refArgus.ReferrerFullName, "Multiple Services - please update via the Data Maintenance > Referrers screen"))
                ElseIf listPracs.Count = 1 Then
                    ' For example, service key 12 and practitioner key 40 give "12-40", which
                    ' replaces the email address.
                    Dim result2 = $"{listPracs(0).service_foreign_key}-{listPracs(0).prac_foreign_key}"
                    ReferrerResults.Add(New KeyValuePair(Of String, String)(refArgus.ReferrerFullName, result2))
                    refArgus.ArgusEmailAddress = result2
                Else
                    ReferrerResults.Add(New KeyValuePair(Of String, String)(refArgus.ReferrerFullName, "No update to this Referrer"))
                End If
            End If
        Next

        UOW.CommitChanges()

        Return result
    End Function

    Public ReferrerResults As List(Of KeyValuePair(Of String, String))
    Public UsersResults As List(Of KeyValuePair(Of String, String))

End Class
