Imports System.IO.Compression
Imports System.IO
Imports System.Text

Namespace _Zip
Public Class GZipStream

    Public Function _Compress(ByVal Value$) _
                      As String
        ' Uses the process default encoding; _Decompress must use the same one to get the text
        ' back.
        Return _Compress(Value, System.Text.Encoding.Default)
    End Function

    Public Function _Compress(ByVal Value$, _
                              ByVal oEncoding As Encoding) As String
        Dim v() As Byte = New Byte(-1) {}

        Try
            v = oEncoding.GetBytes(Value)

            ' The length-prefixed compressed bytes are Base64 encoded so they fit in a string; any
            ' failure returns "".
            _Compress = Convert.ToBase64String(_Compress(v))
        Catch ex As Exception

            _Compress = ""
        End Try

        v = Nothing

    End Function

    Public Function _Compress(ByVal vByte() As Byte) As Byte()
        Dim oIO As New IO.MemoryStream()
        Dim v() As Byte = New Byte(-1) {}
        Dim v2() As Byte = New Byte(-1) {}

        ' leaveOpen True lets the Using block dispose the gzip stream, which writes its final
        ' data, while oIO stays readable for the copy below.
        Using GZIP As Compression.GZipStream = _
              New Compression.GZipStream(oIO, Compression.CompressionMode.Compress, True)
            GZIP.Write(vByte, 0, vByte.Length)
        End Using

        oIO.Position = 0
        ' Sized from the stream length, so the read copies all the compressed bytes.
        ReDim v(oIO.Length - 1)
        oIO.Read(v, 0, v.Length)

        ReDim v2(v.Length + 4 - 1)
        System.Buffer.BlockCopy(v, 0, v2, 4, v.Length)
        ' Result layout: bytes 0-3 hold the uncompressed length from BitConverter, then the gzip
        ' data; 10 input bytes compressing to 30 give 34 bytes whose first four encode 10.
        System.Buffer.BlockCopy(BitConverter.GetBytes(vByte.Length), 0, v2, 0, 4)

        _Compress = v2

        v = Nothing
        v2 = Nothing

        Try
            oIO.Close()
        Catch ex As Exception
        End Try
        oIO.Dispose()
        oIO = Nothing

    End Function

    Public Function _Decompress(ByVal Value$) As String
        Return _Decompress(Value, System.Text.Encoding.Default)
    End Function

    Public Function _Decompress(ByVal Value$, ByVal oEncoding As Encoding) As String
        Dim v() As Byte = New Byte(-1) {}
        Dim v2() As Byte = New Byte(-1) {}
        Try
            ' Expects the Base64 text made by _Compress; bad Base64 or a failed decompression
            ' returns "".
            v = Convert.FromBase64String(Value)

            v2 = _Decompress(v)

            _Decompress = oEncoding.GetString(v2, 0, v2.Length)

        Catch ex As Exception
            _Decompress = ""
        End Try
        v = Nothing
        v2 = Nothing
    End Function

    Public Function _Decompress(ByVal vByte() As Byte) As Byte()
        Dim v() As Byte = New Byte(-1) {}
        Dim c%

        Dim oIO As New IO.MemoryStream()

        Try
            ' Reads back the 4-byte length prefix written by _Compress; this overload has no
            ' Catch, so a short or corrupt array throws to the caller.
            c = BitConverter.ToInt32(vByte, 0)

            oIO.Write(vByte, 4, vByte.Length - 4)

            ' The prefix sets the output size up front; a prefix of 0 gives an empty array.
            ReDim v(c - 1)
            ' Writing left the position at the end, so it is rewound before the gzip stream reads.
            oIO.Position = 0
            Using GZip As Compression.GZipStream = _
                  New Compression.GZipStream(oIO, Compression.CompressionMode.Decompress)
                ' One read may return less than asked, so reading goes on until v is full.
                Dim iRead As Integer = 0
                Do While iRead < v.Length
                    Dim iCount As Integer = GZip.Read(v, iRead, v.Length - iRead)
                    ' If the data ends early, the loop stops and the rest of v stays zero.
                    If iCount = 0 Then Exit Do
                    iRead += iCount
                Loop
            End Using

        Finally
            If oIO IsNot Nothing Then
                oIO.Dispose()
            End If
        End Try

        _Decompress = v

        v = Nothing

    End Function
End Class
End Namespace
