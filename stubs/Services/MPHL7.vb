' Stand-in for MPHL7's Argus web-service client (the Argus secure-messaging directory, which no machine here
' reaches): Init succeeds for an address on this machine, and SearchArgus finds practitioners in a small local
' in-process directory that a test fills. Our own plain code.

Namespace MPHL7.ArgusResultsFinal

    Public Class ServicePractitioner
        Public Property service_foreign_key As String
        Public Property prac_foreign_key As String
        ''' <summary>The address a RecipientEmail search matches (stand-in's directory entry).</summary>
        Public Property recipient_email As String
    End Class

End Namespace

Namespace MPHL7

    Public Class HL7_ArgusWeb

        Public Enum ArgusSearchType
            RecipientEmail
        End Enum

        ''' <summary>The directory the stand-in searches; a test fills it.</summary>
        Public Shared ReadOnly Property Directory As New List(Of ArgusResultsFinal.ServicePractitioner)

        ''' <summary>True when url is an absolute address on this machine (loopback); otherwise False with the reason in result.</summary>
        Public Function Init(username As String, password As String, url As String, ByRef result As String) As Boolean
            Dim address As Uri = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, address) AndAlso address.IsLoopback Then
                result = ""
                Return True
            End If
            result = "Unable to connect to the remote server"
            Return False
        End Function

        ''' <summary>Adds to results every directory entry whose recipient_email equals searchValue (any case).</summary>
        Public Sub SearchArgus(searchValue As String, searchType As ArgusSearchType, results As List(Of ArgusResultsFinal.ServicePractitioner))
            SyncLock Directory
                results.AddRange(Directory.Where(Function(p) String.Equals(p.recipient_email, searchValue, StringComparison.OrdinalIgnoreCase)))
            End SyncLock
        End Sub

    End Class

End Namespace
