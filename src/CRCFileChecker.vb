Imports System.IO

Public Module CRCFileChecker

    ''' <summary>
    ''' Computes the reflected CRC-32 of a file in 4096-byte reads and returns it through Hex, so
    ''' the digits are uppercase and leading zeros are dropped. Any exception, such as a missing or
    ''' locked file, returns an empty string.
    ''' </summary>
    Public Function GetCRC32(ByVal sFileName As String) As String
        Try
            Using fs As FileStream = New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                Dim CRC32Result As Integer = &HFFFFFFFF
                Dim Buffer(4096) As Byte
                Dim ReadSize As Integer = 4096
                Dim Count As Integer = fs.Read(Buffer, 0, ReadSize)
                Dim CRC32Table(256) As Integer
                Dim DWPolynomial As Integer = &HEDB88320
                Dim DWCRC As Integer
                Dim i As Integer, j As Integer, n As Integer

                ' Create CRC32 Table
                For i = 0 To 255
                    DWCRC = i
                    For j = 8 To 1 Step -1
                        If (DWCRC And 1) Then
                            ' VB Integer division is signed, so this builds a logical right shift
                            ' by one. Clearing bit 0 makes the division exact, and the mask clears
                            ' the sign bit: &HFFFFFFFE \ 2 = -1, masked to &H7FFFFFFF.
                            DWCRC = ((DWCRC And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                            DWCRC = DWCRC Xor DWPolynomial
                        Else
                            DWCRC = ((DWCRC And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                        End If
                    Next j
                    CRC32Table(i) = DWCRC
                Next i

                ' Calculate CRC32
                Do While (Count > 0)
                    For i = 0 To Count - 1

                        ' The low byte of the register xor a data byte, so n is always in 0–255.
                        n = (CRC32Result And &HFF) Xor Buffer(i)
                        ' The same emulated logical shift, by eight bits.
                        CRC32Result = (CRC32Result And &HFFFFFF00) \ &H100 And &HFFFFFF
                        CRC32Result = CRC32Result Xor CRC32Table(n)
                    Next i
                    Count = fs.Read(Buffer, 0, ReadSize)
                Loop
                Return Hex(Not (CRC32Result))
            End Using
        Catch ex As Exception
            Return ""
        End Try

    End Function

End Module
