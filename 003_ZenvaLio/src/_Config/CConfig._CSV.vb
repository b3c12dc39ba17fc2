' Reads and writes a delimited text file whose column names come from a Schema.ini file kept in
' the same folder. _Schema_Load opens Schema.ini with a separate CConfig set to the Windows
' format, takes the section named after the data file and collects the names given by its COL1,
' COL2 and later keys. _Load turns each non-empty line into a section named Row1, Row2 and so on,
' and raises _evArrayInsert once per field, pairing each field with the column name at the same
' position. _Save walks the sections in list order and writes one line for each, placing values in
' schema column order.
Imports ZenvaLio._Common._Generic
Imports ZenvaLio._File.modFile
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Private Class CConfig_CSVWithSchema : Implements InterfaceConfig

#Region "- Declaration -"

        'REM Schema.ini
        'REM Memuat definisi kolom yang akan dibuat pada file CSV.
        'REM File Schema.ini disimpan di folder yang sama.

        Public Event _evArrayInsert(ByVal Header As String, ByVal Detail As String, ByVal Value As String, ByRef iIndexHeader As Int64, ByVal iIndexDetail As Int64) Implements InterfaceConfig._evArrayInsert

#End Region

#Region "- Properti -"

        Public Property _Delimiter As String Implements InterfaceConfig._Delimiter
        Public Property _IsFilename As Boolean Implements InterfaceConfig._IsFilename

#End Region

#Region "- Schema -"

        ''' <summary>
        ''' Appends to vColumn the first word of each COLn value, counting n up from 1 and stopping
        ''' at the first number that has no key; with no Schema.ini, or no matching section, nothing
        ''' is appended.
        ''' </summary>
        Private Sub _Schema_Load(ByVal Filename As String, ByRef vColumn As List(Of String))

            Dim objConfig As New CConfig
            Dim vValue() As String
            Dim sSchema() As String

            Dim iSchema As Integer
            Dim iSchemaMax As Integer
            Dim sSchemaFile As String
            Dim vData() As String

            ReDim vValue(-1)
            ReDim sSchema(-1)
            ReDim vData(-1)

            ' The type is set first because assigning _FileName below loads the file at once with
            ' whichever reader is in place.
            objConfig._FileType = EnumFileType.Windows
            objConfig._FileName = _GetFolder(Filename) & "Schema.ini"
            sSchemaFile = _GetFileName(Filename, True)

            ' The two-argument _ReadDetails uppercases key names, so the lookup of "COL" & n below
            ' also matches Col1 or col1 in the file; vValue receives the values at the same
            ' positions.
            sSchema = objConfig._ReadDetails(sSchemaFile, vValue)

            ' Clearing the name goes through the _FileName setter, which reloads with no file and
            ' so empties the helper's sections before Dispose.
            objConfig._FileName = ""
            objConfig.Dispose()

            iSchemaMax = 0

            Do

                iSchemaMax += 1

                ' Array.IndexOf gives -1 for a missing key, which ends the scan: with COL1, COL2
                ' and COL4 present, only two columns are read.
                iSchema = Array.IndexOf(sSchema, "COL" & iSchemaMax)

                If iSchema < 0 Then
                    Exit Do
                Else
                    ReDim vData(-1)
                    ' Only the text before the first space is kept: the value "Name Text" yields
                    ' the column "Name", and a value with no space is taken whole.
                    vData = Split(vValue(iSchema), " ", 2)
                    vColumn.Add(vData(0))
                End If

            Loop

            sSchema = Nothing
            vValue = Nothing
            vData = Nothing

            objConfig = Nothing
            sSchemaFile = Nothing

        End Sub

#End Region

#Region "- Public Method -"

        ''' <summary>
        ''' Returns True only when at least one field reached _evArrayInsert and no exception
        ''' followed, so a readable file with an empty schema loads as False.
        ''' </summary>
        Public Function _Load(ByVal Filename As String, ByVal oEncoding As System.Text.Encoding) As Boolean Implements InterfaceConfig._Load

            Dim bLoad As Boolean = False
            Dim bSchema As Boolean = False
            Dim sData As String
            Dim vData() As String
            Dim vColumn(-1) As String

            Dim lRow As Long
            Dim lData As Long
            Dim sDataHeader As String
            Dim lDataDetail As Long = -1

            sData = ""

            sDataHeader = ""

            ReDim vData(-1)

            Dim iColumn As Integer
            Dim vColumnSchema As New List(Of String)

            Try

                ' The schema is read before the data so that every field can be named; fields past
                ' the last schema column are dropped, and a short line just supplies fewer
                ' details.
                _Schema_Load(Filename, vColumnSchema)

                If _File._ReadText(Filename, sData, oEncoding) Then

                    vData = Split(sData.Replace(vbCrLf, vbLf), vbLf)

                    sData = ""

                    lRow = 0

                    For lData = 0 To vData.Length - 1
                        If vData(lData) = "" Then
                            Continue For
                        Else
                            ReDim vColumn(-1)
                            vColumn = Split(vData(lData), _Delimiter)

                            lRow = lRow + 1
                            sDataHeader = "Row" & lRow
                            ' lDataDetail is passed ByRef as the header index. At -1 the handler
                            ' creates the RowN section, and the index it writes back makes the
                            ' later fields of the same line join that section. Example:
                            ' "Ann<tab>30" with columns Name and Age gives section Row1 with
                            ' Name=Ann and Age=30.
                            lDataDetail = -1

                            For iColumn = 0 To vColumn.Length - 1
                                If iColumn >= vColumnSchema.Count Then
                                    Exit For
                                End If
                                bLoad = True
                                RaiseEvent _evArrayInsert(sDataHeader, vColumnSchema(iColumn), vColumn(iColumn), lDataDetail, -1)
                            Next
                        End If
                    Next

                End If
            Catch ex As Exception
                ' Rows cut short by an error are no full load.
                bLoad = False
            End Try

            vColumn = Nothing
            vData = Nothing

            vColumnSchema.Clear()
            vColumnSchema = Nothing

            sDataHeader = Nothing

            Return bLoad

        End Function

        ''' <summary>
        ''' Builds the whole text in memory and then writes it in up to two attempts. Section names
        ''' are not written, so a loaded file that is saved again gets its rows back in the same
        ''' order.
        ''' </summary>
        Public Function _Save(ByRef Filename As String, ByVal oEncoding As System.Text.Encoding, ByVal vHeader As List(Of InterfaceConfig.C_Header)) As Boolean Implements InterfaceConfig._Save
            Dim bSave As Boolean
            Dim iHeader As Int64

            Dim iCol As Integer
            Dim iTemp As Integer

            Dim sData As New System.Text.StringBuilder

            Dim vColumn As New List(Of String)

            Dim iTempMax As Integer = 2

            Dim sDataFolder As String
            Dim sFilename As String

            Dim iDetail As Integer


            bSave = False
            If String.IsNullOrEmpty(Filename) Then GoTo exit_sub

            _Schema_Load(Filename, vColumn)

            sDataFolder = _Folder._Name(_Folder.EnumFolder._TemporaryWeldaRix)
            sFilename = Filename

            Try

                For iHeader = 0 To vHeader.Count - 1
                    If vHeader(iHeader).Text Is Nothing Then Continue For
                    If vHeader(iHeader).Text = "" Then Continue For

                    For iCol = 0 To vColumn.Count - 1
                        ' Details are matched to the column by name, ignoring case. When nothing
                        ' matches, the loop ends with iDetail equal to the count, and the check
                        ' below turns that into an empty field.
                        For iDetail = 0 To vHeader(iHeader).vDetail.Count - 1
                            If String.Compare(vColumn(iCol), vHeader(iHeader).vDetail(iDetail).Text, True) = 0 Then Exit For
                        Next

                        If iCol > 0 Then _
                        sData.Append(_Delimiter)

                        If iDetail >= vHeader(iHeader).vDetail.Count Then
                            sData.Append("")
                        Else
                            sData.Append(vHeader(iHeader).vDetail(iDetail).Value)
                        End If

                    Next

                    sData.AppendLine()

                Next

            Catch ex As Exception
                _Error._Exception = ex

            End Try

            ' The first attempt writes straight to the target; on success iTemp jumps to iTempMax,
            ' so Case 2 finds the name unchanged and the loop ends. On failure, a "C:\" target is
            ' redirected into the folder from _Folder._Name, which is created first. The second
            ' attempt writes there, copies the result over the target with _File._Copy and passes
            ' the written file to _File._Delete. Any other target is simply written a second time.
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
                            If _Folder._Create(sDataFolder) = False Then
                                Exit For
                            Else
                                sFilename = sDataFolder & _File._GetFileName(sFilename, True)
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
                            _Error._Exception = Nothing
                        Else
                            bSave = False
                        End If

                End Select

            Next

        exit_sub:

            vColumn.Clear()
            vColumn = Nothing

            sFilename = Nothing

            sData.Clear()
            sData = Nothing

            Return bSave

        End Function

#End Region

    End Class

End Class
End Namespace
