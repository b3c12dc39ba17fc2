' Reads and writes INI-style text made of [Section] lines followed by key=value lines. _Load
' raises _evArrayInsert for each key and passes one ByRef header index per section, so a section's
' first key creates the header and the later keys join it. _Save writes every named section with
' its details and a blank line after each. It uses the same two-attempt write, with a possible
' redirect and copy, as the delimited format.
Imports ZenvaLio._Common._Generic
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Private Class CConfig_Windows : Implements InterfaceConfig

#Region "- Declaration -"

        Public Event _evArrayInsert(ByVal Header As String, ByVal Detail As String, ByVal Value As String, ByRef iIndexHeader As Int64, ByVal iIndexDetail As Int64) Implements InterfaceConfig._evArrayInsert

#End Region

#Region "- Properti -"

        Public Property _Delimiter As String Implements InterfaceConfig._Delimiter
        Public Property _IsFilename As Boolean Implements InterfaceConfig._IsFilename

#End Region

#Region "- Public Method -"

        ''' <summary>
        ''' Returns True once any key has been handed on; a file holding only section lines, or no
        ''' file at all, gives False. Exceptions are swallowed.
        ''' </summary>
        Public Function _Load(ByVal Filename As String, ByVal oEncoding As System.Text.Encoding) As Boolean Implements InterfaceConfig._Load

            Dim bLoad As Boolean
            Dim sData As String
            Dim vData() As String
            Dim iData As Int64
            Dim sHeader As String
            Dim bHeader As Boolean

            Dim lValue As Long = -1

            bLoad = False

            Dim sLine As String

            sData = ""
            sHeader = ""

            Try

                If _File._ReadText(Filename, sData, oEncoding) Then

                    vData = Split(sData.Replace(vbCrLf, vbLf), vbLf)

                    sData = ""

                    sHeader = ""
                    bHeader = False

                    For iData = 0 To vData.Length - 1

                        If vData(iData) = "" Then Continue For

                        ' Trimmed lines decide what kind of line this is, but the key split below
                        ' uses the untrimmed text.
                        sLine = vData(iData).Trim

                        If sLine = "" Then Continue For

                        If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then

                            sHeader = ""
                            bHeader = False
                            ' Resetting the index makes the next key create a new header, so a
                            ' section name repeated in the file yields a second header, and a
                            ' section with no keys yields none.
                            lValue = -1

                            ' An empty "[]" clears bHeader, so its keys, like keys before the
                            ' first section, are skipped.
                            If sLine.Length > 2 Then
                                sHeader = sLine.Substring(1, sLine.Length - 2)
                                bHeader = True
                            End If

                        ElseIf bHeader Then

                            Dim vLine() As String
                            ' The split is at the first "=" only, so "a=b=c" gives the key "a" and
                            ' the value "b=c", and lines without "=" are skipped. Example: " Port
                            ' = 80" gives the key "Port" after the trim in _ArrayInsert, and the
                            ' value " 80" with its space kept.
                            vLine = Split(vData(iData), "=", 2)
                            If vLine.Length < 2 Then
                            Else
                                bLoad = True
                                RaiseEvent _evArrayInsert(sHeader, vLine(0), vLine(1), lValue, -1)
                            End If

                        End If

                    Next

                End If

            Catch ex As Exception
            End Try

            Return bLoad

        End Function

        ''' <summary>
        ''' Sections with a missing or empty name are left out.
        ''' </summary>
        Public Function _Save(ByRef Filename As String, ByVal oEncoding As System.Text.Encoding, ByVal vHeader As List(Of InterfaceConfig.C_Header)) As Boolean Implements InterfaceConfig._Save
            Dim bSave As Boolean
            Dim sFilenameFolder As String

            Dim iHeader As Int64
            Dim sData As New System.Text.StringBuilder

            Dim iTemp As Integer
            Dim iTempMax As Integer = 2

            Dim sFilename As String

            Dim iCol As Integer

            bSave = False

            If String.IsNullOrEmpty(Filename) Then Return bSave

            sFilenameFolder = _Folder._Name(_Folder.EnumFolder._TemporaryWeldaRix)
            sFilename = Filename

            Try

                For iHeader = 0 To vHeader.Count - 1

                    If vHeader(iHeader).Text Is Nothing Then Continue For
                    If vHeader(iHeader).Text = "" Then Continue For

                    sData.AppendLine("[" & vHeader(iHeader).Text & "]")

                    For iCol = 0 To vHeader(iHeader).vDetail.Count - 1
                        sData.AppendFormat("{0}={1}", vHeader(iHeader).vDetail(iCol).Text, vHeader(iHeader).vDetail(iCol).Value)
                        sData.AppendLine()
                    Next

                    sData.AppendLine()

                Next

            Catch ex As Exception
                _Error._Exception = ex

            End Try

            ' Success on the first attempt ends the loop. On failure, a "C:\" target is rewritten
            ' into the folder from _Folder._Name, which is created first, and the file written
            ' there is copied over the target; any other target is just written again.
            For iTemp = 1 To iTempMax

                Try

                    bSave = _File._WriteText(sFilename, sData.ToString, True, oEncoding)
                    If bSave Then iTemp = iTempMax

                Catch ex As Exception
                    _Error._Exception = ex

                End Try

                Select Case iTemp

                    Case 1
                        'Copy from local temporary to remote Filename
                        If sFilename.ToUpper.StartsWith("C:\") Then
                            If _Folder._Create(sFilenameFolder) = False Then
                                Exit For
                            Else
                                sFilename = sFilenameFolder & _File._GetFileName(sFilename, True)
                            End If
                        End If

                    Case 2

                        If bSave = False Then _
                        Continue For

                        If String.Compare(sFilename, Filename, True) = 0 Then _
                        Continue For

                        If _File._Copy(sFilename, Filename, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
                            'success copy
                            _File._Delete(sFilename)
                            ' A successful copy counts as a full save, so any error stored by the
                            ' first attempt is cleared.
                            _Error._Exception = Nothing
                        Else
                            bSave = False
                        End If

                End Select

            Next

            sFilename = ""
            sFilename = Nothing

            sData.Clear()
            sData = Nothing

            Return bSave

        End Function

#End Region

    End Class

End Class
End Namespace
