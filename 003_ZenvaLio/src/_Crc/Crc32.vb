Namespace _Crc
Public Class Crc32

    ''' <summary>
    ''' Built once by the shared constructor, before any ComputeChecksum call reads it.
    ''' </summary>
    Private Shared table() As UInt32

    Shared Sub New()

        Dim poly As UInt32 = &HEDB88320UI    '다항식 값

        table = New UInt32(255) {}
        Dim temp As UInt32 = 0

        For i As UInt32 = 0 To table.Length - 1
            temp = i
            ' One step per bit, least significant bit first: shift right and fold in the
            ' polynomial when the bit shifted out is 1, so entry 0 stays 0.
            For j As Integer = 8 To 1 Step -1
                If (temp And 1) = 1 Then
                    temp = (temp >> 1) Xor poly
                Else
                    temp >>= 1
                End If
            Next j
            table(CInt(i)) = temp
        Next i

    End Sub

    Public Shared Function ComputeChecksum(ByVal bytes() As Byte) As UInt32

        Dim crc As UInt32
        Dim crc_TABLEIDX As Byte

        ' The register starts all ones and is complemented on return, so an empty array gives 0.
        crc = UInt32.MaxValue

        For i As Integer = 0 To bytes.Length - 1
            crc_TABLEIDX = (crc And &HFF) Xor (bytes(i))
            ' The low byte of the register, mixed with the input byte, picks the table entry that
            ' stands in for the eight bits shifted out.
            crc = (crc >> 8) Xor table(crc_TABLEIDX)
        Next

        Return Not (crc)

    End Function

End Class

Public Class CRC16
    Private Shared table() As UInt16

    Shared Sub New()

        Dim poly As UInt16 = &HA001

        table = New UInt16(255) {}
        Dim temp As UInt16 = 0

        For i As UInt16 = 0 To table.Length - 1
            temp = i
            For j As Integer = 8 To 1 Step -1
                If (temp And 1) = 1 Then
                    temp = (temp >> 1) Xor poly
                Else
                    temp >>= 1
                End If
            Next j
            table(CInt(i)) = temp
        Next i

    End Sub

    Public Shared Function ComputeChecksum(ByVal bytes() As Byte) As UInt16
        Dim crc As UInt16
        Dim CRCTblIdx As Byte

        ' Here the register starts at 0 yet is still complemented, so an empty array gives &HFFFF.
        crc = 0

        For i As Integer = 0 To bytes.Length - 1
            CRCTblIdx = (crc And &HFF) Xor bytes(i)
            crc = (crc >> 8) Xor table(CRCTblIdx)
        Next

        Return Not (crc)

    End Function

End Class
End Namespace
