Namespace _Crc
''' <summary>
''' Table-driven CRC-32 with the reflected polynomial &amp;HEDB88320, an all-ones start value and an
''' inverted result, which is the common CRC-32 used by zip and PNG; an empty array returns 0.
''' </summary>
Public Class Crc32
    Private Shared table() As UInteger

    Shared Sub New()
        Dim poly As UInteger = &HEDB88320UI
        table = New UInteger(255) {}
        Dim temp As UInteger = 0
        For i As UInteger = 0 To CType(table.Length - 1, UInteger)
            temp = i
            For j As Integer = 8 To 1 Step -1
                If ((temp And 1) = 1) Then
                    temp = CType(temp >> 1, UInteger)
                    temp = temp Xor poly
                Else
                    temp >>= 1
                End If
            Next j
            table(CInt(i)) = temp
        Next i
    End Sub

    Public Shared Function ComputeChecksum(ByVal bytes() As Byte) As UInteger
        Dim crc As UInteger = &HFFFFFFFFUI
        For i As Integer = 0 To bytes.Length - 1
            ' The low byte of the running CRC, xored with the input byte, picks the table entry;
            ' the CRC then shifts right eight bits and absorbs that entry.
            Dim index As Byte = CType(((crc) And &HFF) Xor bytes(i), Byte)
            crc = CType((crc >> 8) Xor table(index), UInteger)
        Next i
        Return Not crc
    End Function
End Class
End Namespace
