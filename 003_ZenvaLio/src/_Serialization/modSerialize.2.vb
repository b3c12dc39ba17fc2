Imports System.Runtime.InteropServices

Namespace _Serialization
    Public Module modSerialize

#Region "XML"

        ''' <summary>
        ''' XML 시리얼라이즈 입니다.
        ''' </summary><param>오브젝트 객체, 인코드, 이름 표시</param>
        ''' <remarks></remarks>
        Public Function _Serialize_Xml(ByVal oObj As Object, Optional ByVal oEncoding As System.Text.Encoding = Nothing, Optional ByVal includeNameSpace As Boolean = False) As String
            Dim oSerializer As System.Xml.Serialization.XmlSerializer
            Dim oStreamWriter As System.IO.StreamWriter = Nothing
            Dim oMemoryStream As System.IO.MemoryStream = Nothing
            Dim oXmlSerializationsNameSpace As System.Xml.Serialization.XmlSerializerNamespaces
            Dim sResult As String = String.Empty

            Try
                ' 인코딩 매개변수가 없다면 시스템에서 제공하는 기본 인코드로 설정
                If oEncoding Is Nothing Then oEncoding = System.Text.Encoding.Default

                ' XMLSerializer 를 생성한다.
                oSerializer = New System.Xml.Serialization.XmlSerializer(oObj.GetType)

                ' 메모리 스트림을 생성
                oMemoryStream = New System.IO.MemoryStream

                ' 스트림 라이터를 생성한다(Constructor, Stream, Encoding)
                oStreamWriter = New System.IO.StreamWriter(oMemoryStream, oEncoding)

                ' includeNameSpace 가 거짓이라면 빈 네임 스페이스를 만들어서 네임 스페이스에 대한 추가적인 태그를 제거하여준다.
                If Not (includeNameSpace) Then
                    oXmlSerializationsNameSpace = New System.Xml.Serialization.XmlSerializerNamespaces
                    oXmlSerializationsNameSpace.Add(String.Empty, String.Empty)

                    ' 시리얼화시킨다.
                    oSerializer.Serialize(oStreamWriter, oObj, oXmlSerializationsNameSpace)
                Else
                    ' 시리얼화시킨다.
                    oSerializer.Serialize(oStreamWriter, oObj)
                End If

                ' 내용을 문자열로 변환
                sResult = oEncoding.GetString(oMemoryStream.ToArray)
            Catch ex As Exception
            Finally
                If Not (oStreamWriter Is Nothing) Then
                    oStreamWriter.Close()
                    oStreamWriter.Dispose()
                End If
                If Not (oMemoryStream Is Nothing) Then
                    oMemoryStream.Close()
                    oMemoryStream.Dispose()
                End If
            End Try

            _Serialize_Xml = sResult

            oSerializer = Nothing
            oXmlSerializationsNameSpace = Nothing
            oStreamWriter = Nothing
            sResult = Nothing
        End Function

        ''' <summary>
        ''' XML Desirialize 입니다.
        ''' </summary>
        ''' <param name="oObj"></param>
        ''' <param name="Value"></param>
        ''' <remarks></remarks>
        Public Sub _Deserialize_Xml(ByRef oObj As Object, ByVal Value As String)
            Dim oXmlSerializer As System.Xml.Serialization.XmlSerializer = Nothing
            Dim oStringReader As System.IO.StringReader = Nothing
            Dim oXmlTextReader As System.Xml.XmlTextReader = Nothing

            Try
                ' XmlSerializer 생성
                oXmlSerializer = New System.Xml.Serialization.XmlSerializer(oObj.GetType)

                ' String Reader 생성. StringReader 는 System.IO.TextReader 를 상속하므로 XmlTextReader 에 전달할 수 있음.
                oStringReader = New System.IO.StringReader(Value)

                ' XmlTextReader 생성
                oXmlTextReader = New System.Xml.XmlTextReader(oStringReader)
                oXmlTextReader.XmlResolver = Nothing

                ' 개체를 역직렬화하고 개체에 쓸 것을 반환함.
                oObj = oXmlSerializer.Deserialize(oXmlTextReader)
            Catch ex As Exception
            End Try

            Try
                If Not (oXmlTextReader Is Nothing) Then
                    oXmlTextReader.Close()
                End If
            Catch ex As Exception
            End Try

            Try
                If Not (oStringReader Is Nothing) Then
                    oStringReader.Close()
                    oStringReader.Dispose()
                End If
            Catch ex As Exception
            End Try

            oXmlSerializer = Nothing
            oStringReader = Nothing
            oXmlTextReader = Nothing
        End Sub
#End Region

#Region "Byte"

        ''' <summary>
        ''' 바이너리 시리얼라이즈
        ''' </summary>
        ''' <param name="oObj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _Serialize_Byte(ByVal oObj As Object) As Byte()
            Dim oBinaryFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim oMemoryStream As System.IO.MemoryStream = Nothing
            Dim sResult As Byte()

            Try
                ' 바이너리 포맷터 생성
                oBinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

                ' 메모리 스트림 생성
                oMemoryStream = New System.IO.MemoryStream

                ' 시리얼라이즈
                oBinaryFormatter.Serialize(oMemoryStream, oObj)

                ' 결과를 바이트 배열로 저장
                sResult = oMemoryStream.ToArray
            Catch ex As Exception
                sResult = Nothing
            Finally
                If Not (oMemoryStream Is Nothing) Then
                    oMemoryStream.Close()
                    oMemoryStream.Dispose()
                End If
            End Try

            _Serialize_Byte = sResult

            oBinaryFormatter = Nothing
            oMemoryStream = Nothing
        End Function

        ''' <summary>
        ''' 바이너리 Desirialize
        ''' </summary>
        ''' <param name="oObj"></param>
        ''' <param name="vArray"></param>
        ''' <remarks></remarks>
        Public Sub _Deserialize_Byte(ByRef oObj As Object, ByVal vArray As Byte())
            Dim oBinaryFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim oMemoryStream As System.IO.MemoryStream = Nothing

            Try
                ' 바이너리 포맷터 생성
                oBinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

                ' 메모리 스트림 생성. 입력된 바이트 배열을 전달해 준다.
                oMemoryStream = New System.IO.MemoryStream(vArray)

                ' 역직렬화
                oObj = oBinaryFormatter.Deserialize(oMemoryStream)
            Catch ex As Exception
            Finally
                If Not (oMemoryStream Is Nothing) Then
                    oMemoryStream.Close()
                    oMemoryStream.Dispose()
                End If
            End Try

            oBinaryFormatter = Nothing
            oMemoryStream = Nothing
        End Sub

#End Region

#Region "Interop"

        ''' <summary>
        ''' Interop 으로 구조체(Structure) 저정, 성능이 위 두 메서드와 비슷 하지만 바이트 배열의 크기는 더 작음
        ''' </summary>
        ''' <param name="oObj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _StructToByte(ByVal oObj As Object) As Byte()
            Dim iSize As Integer
            Dim pAllocate As IntPtr
            Dim vResult(-1) As Byte

            Try
                ' 해당 개체의 바이트 사이즈를 구한다.
                iSize = Marshal.SizeOf(oObj)

                ' 사이즈 만큼의 메모리 할당
                pAllocate = Marshal.AllocHGlobal(iSize)

                ' 구조체(oObj)를 포인터로 변환
                ' pAllocate 이 가르키는 메모리 블록은 구조체(oObj)의 값으로 채워진다.
                Marshal.StructureToPtr(oObj, pAllocate, False)

                ' 결과 배열 크기 지정
                ReDim vResult(iSize - 1)

                ' 포인터에서 바이트배열로 복사
                Marshal.Copy(pAllocate, vResult, 0, iSize)

                ' 할당된 메모르고 복사를 했으므로 해제
                Marshal.FreeHGlobal(pAllocate)
            Catch ex As Exception
            End Try

            _StructToByte = vResult

            vResult = Nothing
        End Function

        ''' <summary>
        ''' Interop 으로 구조체(Structure) 읽기
        ''' </summary>
        ''' <param name="oObj"></param>
        ''' <param name="vArray"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _StructFromByte(ByRef oObj As Object, ByVal vArray() As Byte) As Boolean
            Dim blnResult As Boolean = False
            Dim iSize As Integer
            Dim pAllocate As IntPtr

            Try
                ' 해당 개체의 바이트 사이즈를 구한다.
                iSize = Marshal.SizeOf(oObj)
            Catch ex As Exception
            End Try

            ' 구해진 사이즈와 배열의 길이가 같아야 실행됨
            If (iSize = vArray.Length) Then
                Try
                    ' 사이즈 만큼의 메모리 할당
                    pAllocate = Marshal.AllocHGlobal(iSize)

                    ' 배열에서 포인터로 복사
                    Marshal.Copy(vArray, 0, pAllocate, iSize)

                    ' 포인터를 구조체로 변환
                    ' 할당된 메모리 블록에 있는 참조되지 않은 데이터를 관리 개체로 marshal합니다.
                    oObj = Marshal.PtrToStructure(pAllocate, oObj.GetType)

                    ' 할당된 메모르고 복사를 했으므로 해제
                    Marshal.FreeHGlobal(pAllocate)

                    blnResult = True
                Catch ex As Exception
                End Try
            End If

            _StructFromByte = blnResult
        End Function

#End Region

    End Module
End Namespace
