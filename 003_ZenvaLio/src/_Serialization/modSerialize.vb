Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices

Namespace _Serialization
Public Module modSerialize

    '// Xml 직렬화 --------------------------------------------------------------------------------//
    ''' <summary> Xml 직렬화 ( includeNameSpace : False - 네임스페이스 없음 ) </summary>
    Public Function _Serialize_Xml(oObj As Object, _
                                   Optional oEncoding As Encoding = Nothing, _
                                   Optional includeNameSpace As Boolean = False) As String
        Dim oW As StreamWriter = Nothing
        Dim oX As XmlSerializer
        Dim oIo As MemoryStream = Nothing
        Dim oNs As XmlSerializerNamespaces
        ' Stays "" when serialization fails, because the Catch below swallows every exception and
        ' the function still returns v.
        Dim v$ = ""

        Try
            ' The same encoding writes the bytes and decodes them again at the end, so the two
            ' steps always match.
            If oEncoding Is Nothing Then oEncoding = System.Text.Encoding.Default
            ' The serializer is chosen from the runtime type, so a Nothing argument throws here
            ' and the result is "".
            oX = New XmlSerializer(oObj.GetType)
            oIo = New MemoryStream()
            oW = New StreamWriter(oIo, oEncoding)

            If Not includeNameSpace Then
                oNs = New XmlSerializerNamespaces()
                ' Mapping the empty prefix to the empty namespace keeps the serializer from
                ' emitting its default xsi and xsd declarations on the root element.
                oNs.Add("", "")
                oX.Serialize(oW, oObj, oNs)
            Else
                oX.Serialize(oW, oObj)
            End If

            ' GetBuffer can be longer than the data written, so only Length bytes are decoded;
            ' TrimStart drops U+FEFF, which appears when the encoding's byte-order mark was
            ' written as a preamble.
            v = oEncoding.GetString(oIo.GetBuffer(), 0, CInt(oIo.Length)).TrimStart(ChrW(&HFEFF))

        Catch ex As Exception
        Finally
            If oW IsNot Nothing Then
                oW.Close() : oW.Dispose()
            End If
            If oIo IsNot Nothing Then
                oIo.Close() : oIo.Dispose()
            End If
        End Try
        _Serialize_Xml = v
        oX = Nothing
        oNs = Nothing
        oW = Nothing
        v = Nothing
    End Function

    ''' <summary> Xml 역직렬화 </summary>
    Public Sub _Deserialize_Xml(ByRef oObj As Object, _
                            ByVal Value$)
        Dim oX As XmlSerializer = Nothing
        Dim [oR] As StringReader = Nothing
        Dim oTR As XmlTextReader = Nothing
        Try
            ' oObj must already hold an instance, because its runtime type selects the serializer;
            ' on any failure oObj keeps that instance.
            oX = New XmlSerializer(oObj.GetType)
            [oR] = New StringReader(Value)
            oTR = New XmlTextReader([oR])
            ' With no resolver, external resources referenced from the input, such as DTDs, are
            ' not fetched.
            oTR.XmlResolver = Nothing
            oObj = oX.Deserialize(oTR)
        Catch ex As Exception
        End Try

        ' Each close runs in its own Try, so a failure in one still lets the next run.
        Try
            If oTR IsNot Nothing Then
                oTR.Close()
            End If
        Catch ex As Exception
        End Try

        Try
            If [oR] IsNot Nothing Then
                [oR].Close() : [oR].Dispose()
            End If
        Catch ex As Exception
        End Try
        oX = Nothing
        [oR] = Nothing
        oTR = Nothing
    End Sub
    '//------------------------------------------------------------------------------------------//

    '// 이진화 직렬화 ----------------------------------------------------------------------------//
    ''' <summary> 이진화 직렬화 </summary>
    Public Function _Serialize_Byte(oObj As Object) As Byte()
        Dim oBinary As BinaryFormatter
        Dim oIo As MemoryStream = Nothing

        Try
            oBinary = New BinaryFormatter()
            oIo = New MemoryStream()

            ' BinaryFormatter accepts only types marked serializable; any exception leaves the
            ' result Nothing.
            oBinary.Serialize(oIo, oObj)

            ' ToArray copies exactly the bytes written, not the larger internal buffer.
            _Serialize_Byte = oIo.ToArray
        Catch ex As Exception
            _Serialize_Byte = Nothing
        Finally
            If oIo IsNot Nothing Then
                oIo.Close() : oIo.Dispose()
            End If
        End Try

        oBinary = Nothing
        oIo = Nothing
    End Function

    ''' <summary> 이진화 역직렬화 </summary>
    Public Sub _Deserialize_Byte(ByRef oObj As Object, _
                                 ByVal vArray() As Byte)
        Dim oBinary As BinaryFormatter
        Dim oIo As MemoryStream = Nothing

        Try
            oBinary = New BinaryFormatter()
            ' A Nothing array makes this constructor throw, and the Catch then leaves oObj as it
            ' was.
            oIo = New MemoryStream(vArray)

            oObj = oBinary.Deserialize(oIo)
        Catch ex As Exception
        Finally
            If oIo IsNot Nothing Then
                oIo.Close() : oIo.Dispose()
            End If
        End Try

        oBinary = Nothing
        oIo = Nothing
    End Sub
    '//------------------------------------------------------------------------------------------//

    ''' <summary> 구조체 => Byte 배열 변환 </summary>
    Public Function _StructToByte(oObj As Object) As Byte()
        Dim lSize%
        Dim p As IntPtr
        Dim v() As Byte = New Byte(-1) {}

        Try
            ' SizeOf gives the unmanaged layout size of the boxed structure, which sets both the
            ' native block and the array length; if anything fails, the empty array from above is
            ' returned.
            lSize = Marshal.SizeOf(oObj)
            p = Marshal.AllocHGlobal(lSize)
            ' False because the block was just allocated and holds no earlier structure to
            ' release.
            Marshal.StructureToPtr(oObj, p, False)
            ReDim v(0 To lSize - 1)
            Marshal.Copy(p, v, 0, lSize)
            Marshal.FreeHGlobal(p)
        Catch ex As Exception
        End Try
        _StructToByte = v
        v = Nothing
    End Function

    ''' <summary> Byte 배열 => 구조체 변환 </summary>
    Public Function _StructFromByte(ByRef oObj As Object, ByVal vArray() As Byte) As Boolean

        Dim lSize%
        Dim p As IntPtr

        Try
            ' If SizeOf throws, lSize stays 0; otherwise the array must match it exactly, e.g. a
            ' structure of two Int32 fields accepts only 8-byte arrays.
            lSize = Marshal.SizeOf(oObj)
        Catch ex As Exception
        End Try
        ' Exit Function returns the default False, the same value the final Catch falls through
        ' to.
        If lSize <> vArray.Length Then Exit Function

        Try
            p = Marshal.AllocHGlobal(lSize)
            Marshal.Copy(vArray, 0, p, lSize)
            ' PtrToStructure builds a new instance of oObj's type, and the ByRef parameter hands
            ' it back to the caller.
            oObj = Marshal.PtrToStructure(p, oObj.GetType)
            Marshal.FreeHGlobal(p)

            Return True
        Catch ex As Exception
        End Try
    End Function

End Module
End Namespace
