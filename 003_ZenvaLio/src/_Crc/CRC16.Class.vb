Namespace _Crc
''' <summary>
''' Table-driven 16-bit CRC with the reflected polynomial &amp;HA001, a zero start value and an
''' inverted result, so an empty array returns &amp;HFFFF.
''' </summary>
Public Class CRC16
    Private Shared table() As UShort

    ''' <summary>
    ''' Runs once before first use: entry i is i after eight shift-and-xor steps, which lets
    ''' ComputeChecksum fold in a whole byte with one lookup.
    ''' </summary>
    Shared Sub New()
        Dim poly As UShort = &HA001
        table = New UShort(255) {}
        Dim value As UShort = 0
        For i As UShort = 0 To CType(table.Length - 1, UShort)
            value = i
            For j As Integer = 8 To 1 Step -1
                If (value And 1) = 1 Then
                    value = CType(value >> 1, UShort)
                    value = CType((value Xor poly), UShort)
                Else
                    value >>= 1
                End If
            Next
            table(i) = value
        Next
    End Sub

    Public Shared Function ComputeChecksum(bytes() As Byte) As UShort
        Dim crc As UShort = 0
        For i As Integer = 0 To bytes.Length - 1
            Dim index As Byte = CType((crc And &HFF) Xor bytes(i), Byte)
            crc = CType((crc >> 8) Xor table(index), UShort)
        Next
        Return CType(Not crc, UShort)
    End Function
End Class
End Namespace
