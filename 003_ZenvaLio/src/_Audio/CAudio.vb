' Works out playing lengths, in milliseconds for WAV and MPEG audio, for single files and for XML
' files read through CConfig that list other files. Assigning _Filename resets m_FileType and
' calls _CalculateLength_Internal. That method sends .xml files to _CalculateLength, which
' measures each referenced file by calling back into _CalculateLength_Internal. For other files it
' raises _evFile when external measuring is on, or else tries the nested CWave and CMpeg parsers
' in the order kept in m_Streams. _GetFileList expands an XML file the same recursive way into a
' flat list of the files it references. The parser instances, m_Streams and m_FileType are shared
' by every nested call, and m_FileType keeps the category first set during an assignment.
Imports ZenvaLio._Config

Namespace _Audio
''' <summary>
''' All calculations on an instance share m_Wave, m_Mpeg, m_Streams and m_FileType, so concurrent
''' calls on one instance would interfere with each other.
''' </summary>
Public Class CAudio
    ''' <summary>
    ''' Raised by _CalculateLength_Internal for each non-XML file while _Calculatelength_External is
    ''' True. Whatever a handler stores in the ByRef lLength becomes that file's length, and 0 is
    ''' used if no handler sets it.
    ''' </summary>
    Public Event _evFile(ByVal Filename As String, ByRef lLength As Integer)
    ''' <summary>
    ''' Raised while a composition is being summed, at entries whose type field matches one fixed
    ''' value, and carries the sum of the slots recorded so far. The walk then continues, and the
    ''' final return value is computed afresh afterwards.
    ''' </summary>
    Public Event _evResyncTime(ByVal lLength As Integer)

#Region "Variables"
    ''' <summary>
    ''' One parser of each kind is reused for every file, including files reached through nested
    ''' XML. Each _Filename call on a parser replaces the state left by the previous file.
    ''' </summary>
    Private m_Wave As New CWave
    Private m_Mpeg As New CMpeg

    ''' <summary>
    ''' Order in which the parsers are tried. _CalculateLength_Internal moves the parser matching a
    ''' known extension to the front and never restores the order. For example, after an .mp3 the
    ''' Mpeg parser is tried first even for a later file with an unknown extension.
    ''' </summary>
    Private m_Streams As New List(Of Enum_Type)

    Public Enum Enum_Type
        None
        Wave
        Mpeg
        Xml_Composition
        Xml_Playlist
    End Enum
    ''' <summary>
    ''' Category of the file last assigned through _Filename. Nested calculations set it only while
    ''' it is None, so the outermost file's category wins. It stays None when lengths come from
    ''' _evFile or when no parser accepts the file.
    ''' </summary>
    Private m_FileType As Enum_Type

    ''' <summary>
    ''' Length produced by the last assignment to _Filename, summed from the per-file lengths for
    ''' XML files, or 0 if nothing could be measured.
    ''' </summary>
    Private m_Duration As Integer
    Private m_Filename As String
    ''' <summary>
    ''' When True, non-XML files are measured by _evFile handlers instead of the internal parsers;
    ''' XML files are still walked here.
    ''' </summary>
    Private m_Calculatelength_External As Boolean
#End Region

#Region "Init"
    Public Sub New()
        ' Internal parsing is the default, and Wave is tried before Mpeg until an extension
        ' reorders m_Streams.
        _Calculatelength_External = False

        m_Streams.Add(Enum_Type.Wave)
        m_Streams.Add(Enum_Type.Mpeg)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property _FileType() As Enum_Type
        Get
            Return m_FileType
        End Get
    End Property

    ''' <summary>
    ''' Duration計算を外部のイベントに任せる
    ''' </summary>
    Public Property _Calculatelength_External() As Boolean
        Get
            Return m_Calculatelength_External
        End Get
        Set(ByVal value As Boolean)
            m_Calculatelength_External = value
        End Set
    End Property

    Public Property _Filename() As String
        Get
            Return m_Filename
        End Get
        Set(ByVal value As String)
            ' The name is stored even when measuring fails. m_FileType is cleared before measuring
            ' so the nested calls record this file's category rather than the previous one. A null
            ' or empty name yields a duration of 0 and a type of None.
            m_Filename = value

            Try
                m_FileType = Enum_Type.None
                ' An exception reaching this catch leaves m_Duration at its previous value;
                ' failures inside _CalculateLength_Internal's own Try block produce 0 instead.
                m_Duration = _CalculateLength_Internal(m_Filename)
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public ReadOnly Property _Duration() As Integer
        Get
            Return m_Duration
        End Get
    End Property


#End Region

#Region "Methods"
    ''' <summary>
    ''' XMLCompositionの場合はリピート完了までの長さを返す
    ''' </summary>
    Private Function _CalculateLength(ByVal Filename As String) As Integer
        ' Measures an XML file read through CConfig. A header value chooses between two walks. In
        ' a composition walk, entries open, close or join groups, and each group counts as the
        ' longest run it sees. In a playlist walk, every entry is added in turn. Each referenced
        ' file is measured through _CalculateLength_Internal, so nested XML recurses back into
        ' this function.
        Dim ieIndex As Integer
        Dim oCfg As New CConfig

        Dim arHeader(-1) As String
        Dim lTmp_Length As New List(Of Long)
        Dim lTmp_CurrentDuration As Integer
        Dim bActive As Boolean


        Dim lTmp_Category As Enum_Type = Enum_Type.None
        Dim sData As String
        ' iRepeat and iSize come from per-entry fields. An entry contributes Max(0, iSize -
        ' iRepeat), where an iSize of 0, or one larger than the referenced file, means the whole
        ' file.
        Dim iRepeat, iSize, iLength As Integer

        Dim sExtension, sFileToCheck, sHeader As String, iFields As Integer
        oCfg._FileName = Filename

        ' The header names are used only to find entries; each index into arHeader is passed back
        ' to oCfg._Read, so entries are addressed by position.
        arHeader = oCfg._ReadHeaders

        sHeader = oCfg._Read(CStr(&HE9BD20FB%), CStr(&H149E1A6D)).ToUpper

        ' Only these three values, compared after ToUpper, select the composition walk; every
        ' other header value is treated as a playlist.
        If sHeader = &H2FCA5560 _
        OrElse sHeader = &H24165233 _
        OrElse sHeader = &HF8F386E6 Then
            lTmp_Category = Enum_Type.Xml_Composition

            ' Set before the entries are measured, so the nested _CalculateLength_Internal calls,
            ' which only fill m_FileType while it is None, cannot replace this file's category.
            If m_FileType = Enum_Type.None Then
                m_FileType = lTmp_Category
            End If

            ' Entries are processed in header order. lTmp_Length holds one slot per group or
            ' standalone entry, lTmp_CurrentDuration is the running length inside the open group,
            ' and bActive tells whether a group is open.
            For ieIndex = 0 To arHeader.Length - 1
                ' Headers whose lowercase name lacks the fixed prefix are not entries and are
                ' skipped.
                If arHeader(ieIndex).ToLower.StartsWith((&H38F9E87%)) = False Then

                    Continue For
                End If

                sExtension = oCfg._Read(ieIndex, CStr(&H124B5E3E)).ToUpper
                Select Case sExtension
                    ' Opens a group. If a group is still open, it is first closed with its running
                    ' length, and then a new slot starts at this entry's own length.
                    Case &H4778725
                        iRepeat = 0
                        iSize = 0
                        sData = oCfg._Read(ieIndex, CStr(&H128E0359)).ToLower
                        ' Only entries of this type reference a file; other types leave iSize and
                        ' iRepeat at 0, so the new slot starts at 0.
                        If sData = &H1C4578F9 Then
                            sFileToCheck = _GetSongToBeChecked(oCfg, ieIndex)

                            iLength = _CalculateLength_Internal(sFileToCheck)

                            ' Bit 2 of iFields suppresses reading the repeat value and bit 1
                            ' suppresses the size value. A missing or unparsable field counts as
                            ' 0.
                            If Integer.TryParse(oCfg._Read(ieIndex, CStr(&HE9F3B8AC), CStr(&H98B76524)), iFields) = False Then
                                iFields = Nothing
                            End If

                            If (iFields And 2) = 0 AndAlso Integer.TryParse(oCfg._Read(ieIndex, CStr(&HB1C9394D), CStr(&H98B76524)), iRepeat) = False Then
                                iRepeat = Nothing
                            End If

                            If (iFields And 1) = 0 AndAlso Integer.TryParse(oCfg._Read(ieIndex, CStr(&H21CED21E), CStr(&H98B76524)), iSize) = False Then
                                iSize = Nothing
                            End If

                            ' Worked example: a 10000 ms file with size 12000 and repeat 3000 has
                            ' its size clamped to 10000 and contributes 7000. With repeat 11000,
                            ' Math.Max gives 0.
                            If iSize = 0 OrElse iSize > iLength Then
                                iSize = iLength
                            End If
                        End If

                        ' bActive is True only after a slot has been added, so Count - 1 is a
                        ' valid index here and in the other branches.
                        If bActive Then
                            lTmp_Length(lTmp_Length.Count - 1) = lTmp_CurrentDuration
                        End If

                        lTmp_Length.Add(Math.Max(0, iSize - iRepeat))
                        lTmp_CurrentDuration = Nothing
                        bActive = True
                    ' Closes a group. With the matching type, the slot keeps the larger of its
                    ' value and the running length. With any other type, the running length
                    ' replaces the slot, which can lower it below its opening value.
                    Case &H8428F69
                        If bActive Then
                            sData = oCfg._Read(ieIndex, CStr(&H128E0359)).ToLower
                            If sData = &HE4C5F1C Then
                                If lTmp_CurrentDuration > lTmp_Length(lTmp_Length.Count - 1) Then
                                    lTmp_Length(lTmp_Length.Count - 1) = lTmp_CurrentDuration
                                End If
                            Else
                                lTmp_Length(lTmp_Length.Count - 1) = lTmp_CurrentDuration
                            End If
                            lTmp_CurrentDuration = Nothing
                        End If
                        bActive = Nothing
                    ' An entry inside or outside a group. Its length is added to the running
                    ' total. Inside a group the slot is raised to that total when larger; outside
                    ' a group it becomes a standalone slot.
                    Case &H317AFC32
                        iRepeat = 0
                        iSize = 0
                        sData = oCfg._Read(ieIndex, CStr(&H128E0359)).ToLower
                        Select Case sData
                            ' This type carries only a size, with no referenced file and no
                            ' repeat, so iSize is added without clamping against a file length.
                            Case &HED47E822
                                If Integer.TryParse(oCfg._Read(ieIndex, CStr(&H21CED21E), CStr(&H98B76524)), iSize) = False Then
                                    iSize = Nothing
                                End If
                            ' Reports the sum so far through _evResyncTime. The return variable
                            ' serves only as a scratch sum here and is recomputed after the walk.
                            ' The entry itself adds 0, since iSize and iRepeat stay 0.
                            Case &H5A3C91D2
                                _CalculateLength = 0
                                For ieSum As Integer = 0 To lTmp_Length.Count - 1
                                    _CalculateLength += lTmp_Length(ieSum)
                                Next

                                RaiseEvent _evResyncTime(_CalculateLength)
                            Case &H1C4578F9
                                sFileToCheck = _GetSongToBeChecked(oCfg, ieIndex)

                                iLength = _CalculateLength_Internal(sFileToCheck)

                                If Integer.TryParse(oCfg._Read(ieIndex, CStr(&HE9F3B8AC), CStr(&H98B76524)), iFields) = False Then
                                    iFields = Nothing
                                End If

                                If (iFields And 2) = 0 AndAlso Integer.TryParse(oCfg._Read(ieIndex, CStr(&HB1C9394D), CStr(&H98B76524)), iRepeat) = False Then
                                    iRepeat = Nothing
                                End If

                                If (iFields And 1) = 0 AndAlso Integer.TryParse(oCfg._Read(ieIndex, CStr(&H21CED21E), CStr(&H98B76524)), iSize) = False Then
                                    iSize = Nothing
                                End If

                                If iSize = 0 OrElse iSize > iLength Then
                                    iSize = iLength
                                End If

                        End Select

                        ' Worked example: a group opened at 8000 ms, followed by entries of 5000
                        ' and 4000 ms, gives running totals of 5000 and 9000. The slot stays 8000
                        ' after the first entry and rises to 9000 after the second.
                        lTmp_CurrentDuration += Math.Max(0, iSize - iRepeat)

                        If bActive Then
                            If lTmp_CurrentDuration > lTmp_Length(lTmp_Length.Count - 1) Then
                                lTmp_Length(lTmp_Length.Count - 1) = lTmp_CurrentDuration
                            End If
                        Else
                            ' Outside a group, the entry gets its own slot and the running total
                            ' is reset, so consecutive standalone entries are summed as separate
                            ' slots.
                            lTmp_Length.Add(lTmp_CurrentDuration)
                            lTmp_CurrentDuration = Nothing
                        End If
                End Select
            Next

            ' The composition length is the sum of all slots, whether they came from groups or
            ' standalone entries.
            _CalculateLength = 0
            For ieIndex = 0 To lTmp_Length.Count - 1
                _CalculateLength += lTmp_Length(ieIndex)
            Next
        Else
            ' Every playlist entry references a file and contributes its clamped length, with no
            ' grouping.
            lTmp_Category = Enum_Type.Xml_Playlist

            If m_FileType = Enum_Type.None Then
                m_FileType = lTmp_Category
            End If

            For ieIndex = 0 To arHeader.Length - 1
                If arHeader(ieIndex).ToLower.StartsWith((&H38F9E87%)) = False Then
                    Continue For
                End If

                iRepeat = 0
                iSize = 0
                sFileToCheck = _GetSongToBeChecked(oCfg, ieIndex)
                iLength = _CalculateLength_Internal(sFileToCheck)
                If Integer.TryParse(oCfg._Read(ieIndex, CStr(&HE9F3B8AC), CStr(&H98B76524)), iFields) = False Then
                    iFields = Nothing
                End If

                If (iFields And 2) = 0 AndAlso Integer.TryParse(oCfg._Read(ieIndex, CStr(&HB1C9394D), CStr(&H98B76524)), iRepeat) = False Then
                    iRepeat = Nothing
                End If

                If (iFields And 1) = 0 AndAlso Integer.TryParse(oCfg._Read(ieIndex, CStr(&H21CED21E), CStr(&H98B76524)), iSize) = False Then
                    iSize = Nothing
                End If

                If iSize = 0 OrElse iSize > iLength Then
                    iSize = iLength
                End If

                ' Worked example: entries of 60000 ms with repeat 0, and of 45000 ms with size
                ' 30000, give 60000 + 30000 = 90000.
                _CalculateLength += Math.Max(0, iSize - iRepeat)
            Next
        End If

        ' The config file is released before returning. The later clearing of lists and dropping
        ' of references does not affect the result.
        oCfg._FileName = String.Empty
        oCfg.Dispose()

        lTmp_Length.Clear()
        lTmp_Length = Nothing
        arHeader = Nothing
        oCfg = Nothing

        sHeader = Nothing
        Filename = Nothing
    End Function

    Private Function _GetSongToBeChecked(ByVal oCfg As CConfig, ByVal ieIndex As Integer) As String
        ' The second field, read with an empty default, overrides the first whenever it is
        ' non-empty.
        Dim sSong As String = oCfg._Read(ieIndex, CStr(&H15728DCB))
        Dim sSong2 As String = oCfg._Read(ieIndex, CStr(&HC7B96DA5), String.Empty)

        If String.IsNullOrEmpty(sSong2) Then
            Return sSong
        End If

        Return sSong2
    End Function

    ''' <summary>
    ''' Returns the files an entry expands to. A null or empty name gives nothing, and a non-XML
    ''' file gives the name itself. An XML file gives the flattened list from _GetFileList_Choose,
    ''' which calls back here for each referenced file, so nested XML is expanded to any depth.
    ''' </summary>
    Public Function _GetFileList(ByVal Filename As String, ByVal Mode As String) As String()
        Dim lstFiles As New List(Of String)
        Dim sExtension As String

        If String.IsNullOrEmpty(Filename) = False Then
            Try
                ' '<' and '>' are replaced only for extension extraction, because GetExtension can
                ' throw on characters invalid in paths. The name added to the list keeps the
                ' original characters.
                sExtension = IO.Path.GetExtension(Filename.Replace("<"c, "-"c).Replace(">"c, "-"c)).ToLower
                If sExtension.EndsWith(".xml") Then
                    lstFiles.AddRange(_GetFileList_Choose(Filename, Mode))
                Else
                    lstFiles.Add(Filename)
                End If
            Catch : End Try
        End If

        ' After an exception, the array holds whatever was collected before it. That is empty when
        ' the XML expansion fails, since AddRange runs only after _GetFileList_Choose returns.
        _GetFileList = lstFiles.ToArray
        lstFiles.Clear()
        lstFiles = Nothing
    End Function
    ''' <summary>
    ''' Reads the same header value as _CalculateLength to choose the walk. In a composition, only
    ''' entries whose extension field equals Mode are followed, plus group-opening entries when Mode
    ''' is the member-entry value, and only those referencing a file. In a playlist, every entry is
    ''' followed regardless of Mode.
    ''' </summary>
    Private Function _GetFileList_Choose(ByVal Filename As String, ByVal Mode As String) As String()
        Dim ieIndex As Integer
        Dim oCfg As New CConfig

        Dim arHeader(-1) As String
        Dim lstFiles As New List(Of String)

        Dim sExtension, sFileToCheck, sHeader, sType As String
        oCfg._FileName = Filename

        arHeader = oCfg._ReadHeaders

        sHeader = oCfg._Read(CStr(&HE9BD20FB%), CStr(&H149E1A6D)).ToUpper

        If sHeader = &H2FCA5560 _
        OrElse sHeader = &H24165233 _
        OrElse sHeader = &HF8F386E6 Then
            For ieIndex = 0 To arHeader.Length - 1
                If arHeader(ieIndex).ToLower.StartsWith((&H38F9E87%)) = False Then
                    Continue For
                End If

                Dim bCheck As Boolean = False
                sExtension = oCfg._Read(ieIndex, CStr(&H124B5E3E)).ToUpper
                ' The comparison ignores case, so the case of Mode does not matter even though the
                ' field was uppercased.
                If String.Compare(sExtension, Mode, StringComparison.OrdinalIgnoreCase) = 0 Then
                    bCheck = True
                Else
                    Select Case Mode
                        Case &H317AFC32
                            If String.Compare(sExtension, CStr(&H4778725), StringComparison.OrdinalIgnoreCase) = 0 Then
                                bCheck = True
                            End If
                    End Select
                End If

                If bCheck = True Then
                    sType = oCfg._Read(ieIndex, CStr(&H128E0359)).ToLower
                    Select Case sType
                        Case &H1C4578F9
                            sFileToCheck = _GetSongToBeChecked(oCfg, ieIndex)
                            ' Mode is passed on, so nested compositions are filtered the same way.
                            lstFiles.AddRange(_GetFileList(sFileToCheck, Mode))
                    End Select
                End If
            Next
        Else
            For ieIndex = 0 To arHeader.Length - 1
                If arHeader(ieIndex).ToLower.StartsWith((&H38F9E87%)) = False Then
                    Continue For
                End If
                sFileToCheck = _GetSongToBeChecked(oCfg, ieIndex)
                lstFiles.AddRange(_GetFileList(sFileToCheck, Mode))
            Next
        End If


        _GetFileList_Choose = lstFiles.ToArray

        oCfg._FileName = String.Empty
        oCfg.Dispose()

        arHeader = Nothing
        lstFiles.Clear()
        lstFiles = Nothing
        oCfg = Nothing

        sHeader = Nothing
        Filename = Nothing
        sExtension = Nothing
    End Function


    ''' <summary>
    ''' Measures one referenced file. XML goes to _CalculateLength; other files go to _evFile when
    ''' external measuring is on, or else to the parsers in m_Streams order. Returns 0 for a null or
    ''' empty name, for any exception and when no parser accepts the file.
    ''' </summary>
    Private Function _CalculateLength_Internal(ByVal Filename As String) As Integer
        Dim sExtension As String
        Dim lLength As Integer
        Dim lTmp_Category As Enum_Type = Enum_Type.None

        If String.IsNullOrEmpty(Filename) = False Then
            Try
                sExtension = IO.Path.GetExtension(Filename).ToLower
                If sExtension.EndsWith(".xml") Then
                    lLength = _CalculateLength(Filename)
                ElseIf _Calculatelength_External Then
                    RaiseEvent _evFile(Filename, lLength)
                Else
                    Try
                        ' A known extension moves its parser to the front so it is tried first.
                        ' The other parser remains as a fallback, so a misnamed file can still be
                        ' measured. .mp4 is routed to the Mpeg parser.
                        Select Case sExtension
                            Case ".wav"
                                m_Streams.Remove(Enum_Type.Wave)
                                m_Streams.Insert(0, Enum_Type.Wave)
                            Case ".mp3", ".mp4"
                                m_Streams.Remove(Enum_Type.Mpeg)
                                m_Streams.Insert(0, Enum_Type.Mpeg)
                        End Select
                    Catch ex As Exception

                    End Try

                    If lTmp_Category = Enum_Type.None Then
                        ' The first parser whose header check succeeds supplies both the length
                        ' and the category. CMpeg rejects RIFF WAVE data, so a WAV file that CWave
                        ' cannot parse is not measured as MPEG.
                        For ieCat As Integer = 0 To m_Streams.Count - 1
                            Select Case m_Streams(ieCat)
                                Case Enum_Type.Wave
                                    With m_Wave
                                        ._Filename(Filename)

                                        If ._Opened() Then
                                            lLength = ._Length()
                                            lTmp_Category = Enum_Type.Wave

                                            Exit For
                                        End If
                                    End With
                                Case Enum_Type.Mpeg
                                    With m_Mpeg
                                        ._Filename(Filename)

                                        If ._Opened() Then
                                            lLength = ._GetLength()
                                            lTmp_Category = Enum_Type.Mpeg

                                            Exit For
                                        End If
                                    End With
                            End Select
                        Next
                    End If

                    ' Fills m_FileType only while it is None; during a nested call from
                    ' _CalculateLength it already holds the XML category.
                    If m_FileType = Enum_Type.None Then
                        m_FileType = lTmp_Category
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

        _CalculateLength_Internal = lLength
        sExtension = Nothing
    End Function
#End Region

#Region "Class SubClasses"
    ''' <summary>
    ''' Reads the header of a RIFF WAVE file. _ReadHeader loads the first bytes and walks the chunks
    ''' to locate the format chunk and the data chunk. _OpenFile then decodes the format fields from
    ''' that buffer and derives the length in milliseconds from the data size and the byte rate.
    ''' </summary>
    Private NotInheritable Class CWave

        ''' <summary>
        ''' FmtOffset is the buffer offset of the format chunk's size field, and the decoded fields
        ''' are read at fixed distances from it. The values are unsigned in the file and stored
        ''' widened.
        ''' </summary>
        Friend Structure Struct_Format
            Public FmtOffset As Long
            Public FmtSize As Integer
            Public Format As Integer
            Public Channels As Integer
            Public AudioSamplingRate As Integer
            Public BytesPerSecond As Integer
            Public BlockAlign As Integer
            Public SingleSampleSize As Integer
        End Structure

        Friend Structure Struct_DataChunk
            Public Datachunksize As Long
        End Structure

        Friend Structure Struct_SongInfo
            Public Header() As Byte
            Public Length As Integer
            Public Format As Struct_Format
            Public DataChunk As Struct_DataChunk
        End Structure

#Region "Variables"
        ''' <summary>
        ''' Filled by _OpenFile, although _ReadHeader also writes Format.FmtSize and FmtOffset
        ''' directly while walking.
        ''' </summary>
        Private m_SongInfo As Struct_SongInfo

        Private m_sFileName As String

        Private m_bOpen As Boolean

        ''' <summary>
        ''' Turns 4-byte chunk IDs into strings for comparison with the expected IDs.
        ''' </summary>
        Private m_Encoding As Text.UTF8Encoding
#End Region

#Region "Init"
        Public Sub New()
            ' The header buffer starts empty; _OpenFile sizes it on each open.
            ReDim m_SongInfo.Header(-1)
            m_Encoding = New Text.UTF8Encoding
        End Sub
#End Region

#Region "Properties"
        Public Function _Opened() As Boolean
            Return m_bOpen
        End Function

        Public Function _GetFilename() As String
            Return m_sFileName
        End Function

        ''' <summary>
        ''' Assigning a name immediately parses the file, and _Opened and the getters reflect that
        ''' parse only.
        ''' </summary>
        Public Sub _Filename(ByVal Filename As String)
            m_sFileName = Filename

            _OpenFile()
        End Sub

        Public Function _Channels() As Integer
            Return m_SongInfo.Format.Channels
        End Function

        Public Function _AudioSamplingRate() As Integer
            Return m_SongInfo.Format.AudioSamplingRate
        End Function

        Public Function _BytesPerSecond() As Integer
            Return m_SongInfo.Format.BytesPerSecond
        End Function

        Public Function _BlockAlign() As Integer
            Return m_SongInfo.Format.BlockAlign
        End Function

        Public Function _SingleSampleSize() As Integer
            Return m_SongInfo.Format.SingleSampleSize
        End Function

        Public Function _Length() As Integer
            Return m_SongInfo.Length
        End Function
#End Region

#Region "Functions"
        ''' <summary>
        ''' Clears everything first so a failed parse leaves zeros and _Opened False. The Format
        ''' reset matters because _ReadHeader writes FmtSize only when it finds the format chunk,
        ''' and a nonzero FmtSize is the test for success.
        ''' </summary>
        Private Sub _OpenFile()
            Dim iHeaderSize As Integer
            Dim lSkipped As Long

            m_bOpen = False

            m_SongInfo.Length = 0
            m_SongInfo.Format = Nothing
            m_SongInfo.DataChunk = Nothing
            m_SongInfo.Header = Nothing
            ' 44 bytes hold a header with just the RIFF header and the format and data chunk
            ' headers; _ReadHeader grows the buffer when other chunks come first.
            ReDim m_SongInfo.Header(43)

            Try
                iHeaderSize = m_SongInfo.Header.Length
                m_SongInfo.Header = _ReadHeader(m_sFileName, 0, iHeaderSize, lSkipped)

                If m_SongInfo.Format.FmtSize > 0 Then
                    ' The data chunk ID is expected right after the format chunk body plus any
                    ' chunks skipped after it. FmtOffset + 4 is the start of the body, FmtSize its
                    ' length and lSkipped the skipped bytes. The 4-byte size follows at that
                    ' offset + 8.
                    If m_Encoding.GetString(_GetBytes(m_SongInfo.Header, 4 + m_SongInfo.Format.FmtOffset + m_SongInfo.Format.FmtSize + lSkipped, 4)) = CStr(&H3D7A0C51) Then
                        m_SongInfo.DataChunk.Datachunksize = BitConverter.ToUInt32(_GetBytes(m_SongInfo.Header, 8 + m_SongInfo.Format.FmtOffset + m_SongInfo.Format.FmtSize + lSkipped, 4), 0)
                        ' Offsets relative to FmtOffset follow the standard format chunk layout:
                        ' format tag at +4, channels at +6, sample rate at +8, byte rate at +12,
                        ' block align at +16 and bits per sample at +18.
                        m_SongInfo.Format.BytesPerSecond = CInt(BitConverter.ToUInt32(_GetBytes(m_SongInfo.Header, 12 + m_SongInfo.Format.FmtOffset, 4), 0))
                        m_SongInfo.Format.FmtSize = CInt(BitConverter.ToUInt32(_GetBytes(m_SongInfo.Header, m_SongInfo.Format.FmtOffset, 4), 0))
                        m_SongInfo.Format.Format = BitConverter.ToUInt16(_GetBytes(m_SongInfo.Header, 4 + m_SongInfo.Format.FmtOffset, 2), 0)
                        m_SongInfo.Format.Channels = BitConverter.ToUInt16(_GetBytes(m_SongInfo.Header, 6 + m_SongInfo.Format.FmtOffset, 2), 0)
                        m_SongInfo.Format.AudioSamplingRate = CInt(BitConverter.ToUInt32(_GetBytes(m_SongInfo.Header, 8 + m_SongInfo.Format.FmtOffset, 4), 0))
                        m_SongInfo.Format.BlockAlign = BitConverter.ToUInt16(_GetBytes(m_SongInfo.Header, 16 + m_SongInfo.Format.FmtOffset, 2), 0)
                        m_SongInfo.Format.SingleSampleSize = BitConverter.ToUInt16(_GetBytes(m_SongInfo.Header, 18 + m_SongInfo.Format.FmtOffset, 2), 0)

                        ' Length in ms = data size / byte rate * 1000, truncated; 1764000 data
                        ' bytes at 176400 bytes per second give 10000. A byte rate of 0 makes the
                        ' quotient infinite or NaN, so CInt throws and m_bOpen stays False.
                        m_SongInfo.Length = CInt(Fix(m_SongInfo.DataChunk.Datachunksize / (m_SongInfo.Format.BytesPerSecond * 1.0) * 1000.0))

                        m_bOpen = True
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns a buffer holding at least the first Count bytes of the file, grown as needed to
        ''' cover each chunk header visited. It records the format chunk, and counts in Skipped the
        ''' bytes of chunks between it and the data chunk. If the file cannot be opened, fsStream
        ''' stays Nothing, the Read throws, and a zero-filled buffer is returned.
        ''' </summary>
        Private Function _ReadHeader(ByVal Filename As String, ByVal Offset As Long, ByVal Count As Long, ByRef Skipped As Long) As Byte()
            Dim lPosition As Long
            Dim sChunkId As String
            Dim fsStream As IO.FileStream = Nothing
            Dim lChunkSize As Long
            Dim lRead As Long
            Dim arData(Count - 1) As Byte

            Try
                fsStream = IO.File.Open(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Catch ex As IO.FileNotFoundException
            Catch ex As Exception
            End Try

            Try
                lRead = fsStream.Read(arData, CInt(Offset), CInt(Count))

                ' Both 4-byte markers must match. Otherwise no chunk is walked and FmtSize stays
                ' 0, so _OpenFile reports failure.
                If m_Encoding.GetString(_GetBytes(arData, 0, 4)) = CStr(&H1F6B93E4) _
                AndAlso m_Encoding.GetString(_GetBytes(arData, 8, 4)) = CStr(&H52C8D07A) Then
                    ' Chunks start after the 12-byte RIFF header. Each chunk is a 4-byte ID and a
                    ' 4-byte size followed by its body.
                    lPosition = 12

                    Do
                        sChunkId = m_Encoding.GetString(_GetBytes(arData, lPosition, 4))

                        If sChunkId = CStr(&HE4B7F29) Then
                            m_SongInfo.Format.FmtSize = CInt(BitConverter.ToUInt32(_GetBytes(arData, lPosition + 4, 4), 0))
                            m_SongInfo.Format.FmtOffset = lPosition + 4
                            lPosition += 4
                            ' Skipped restarts at the format chunk because _OpenFile measures from
                            ' the end of that chunk's body; only chunks between it and the data
                            ' chunk count.
                            Skipped = 0
                            lPosition += 4 + m_SongInfo.Format.FmtSize
                        ElseIf sChunkId = CStr(&H3D7A0C51) Then
                            Exit Do
                        Else
                            lChunkSize = BitConverter.ToUInt32(_GetBytes(arData, lPosition + 4, 4), 0)
                            lPosition += 4
                            ' An odd-sized chunk is followed by one pad byte.
                            lChunkSize += lChunkSize And 1
                            Skipped += 8 + lChunkSize
                            lPosition += 4 + lChunkSize
                        End If

                        ' Keeps at least 28 bytes beyond lPosition in the buffer so the next chunk
                        ' header, and the data chunk header read by _OpenFile, are in range.
                        ' Example: with 44 bytes loaded and lPosition at 36, 64 > 44, so the
                        ' buffer grows to 64 and 20 bytes are read into it from index 44. Reads
                        ' continue where the previous one stopped, so the buffer remains a copy of
                        ' the file's start. Bytes past the end of the file stay 0.
                        If arData.Length < 28 + lPosition Then
                            lChunkSize = 28 + lPosition - arData.Length
                            ReDim Preserve arData(28 + lPosition - 1)
                            lRead = fsStream.Read(arData, CInt(arData.Length - lChunkSize), CInt(lChunkSize))
                        End If
                        ' A file that ends before its closing chunk ends the walk.
                    Loop While lPosition < fsStream.Length
                End If
            Catch ex As Exception
            Finally
                Try
                    ' Closing runs even when the walk fails; a stream that was never opened throws
                    ' here, and that is ignored.
                    fsStream.Close()
                Catch ex As Exception
                End Try
            End Try

            If fsStream IsNot Nothing Then
                Try
                    fsStream.Dispose()
                Catch ex As Exception
                End Try
            End If
            fsStream = Nothing

            _ReadHeader = arData
            arData = Nothing
        End Function

        ''' <summary>
        ''' Copies Length bytes from Start into a new array. If the range runs past Data, BlockCopy
        ''' throws and the zero-filled array is returned, so reads beyond the buffer give zeros
        ''' rather than errors.
        ''' </summary>
        Private Function _GetBytes(ByRef Data() As Byte, ByVal Start As Long, ByVal Length As Long) As Byte()
            Dim arResult(Length - 1) As Byte

            Try
                Buffer.BlockCopy(Data, CInt(Start), arResult, 0, CInt(Length))
            Catch ex As Exception
            End Try

            _GetBytes = arResult
            arResult = Nothing
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Finds the first MPEG audio frame header in a file, after skipping a leading ID3v2 tag, and
    ''' keeps its fields in m_Frame. _ReadVbrHeader then looks for a Xing or VBRI header in the
    ''' bytes that follow. _GetLength uses that header's frame count when one is present. Otherwise
    ''' it divides the bytes from the frame to the end of the file by the header's bitrate.
    ''' </summary>
    Private NotInheritable Class CMpeg

#Region "Structures"
        Public Structure Struct_ID3v1
            Public Title As String
            Public Artist As String
            Public Album As String
            Public Year As String
            Public Comment As String
            Public Genre As Integer
        End Structure

        ''' <summary>
        ''' Filled from bHeaderTotalSize by _ReadXingHeader. Each Present flag mirrors a bit of the
        ''' Xing flag word, and the matching value is meaningful only when its flag is True.
        ''' </summary>
        Public Structure Struct_XingHeader
            Public QualityPresent As Boolean
            Public TocPresent As Boolean
            Public FramesPresent As Boolean
            Public BytesPresent As Boolean
            Public Frames As Integer
            Public Bytes As Integer
            Public Toc() As Integer
            Public Quality As Integer
        End Structure

        ''' <summary>
        ''' Raw bit fields of the frame header, except Layer, which holds 3 minus the layer bits.
        ''' </summary>
        Friend Structure Struct_FrameHeader
            Public Version As Integer
            Public Layer As Integer
            Public Bitrateindex As Integer
            Public Sampleindex As Integer
            Public Mode As Integer
        End Structure

        Public Structure Struct_VbriHeader
            Public FramesPresent As Boolean
            Public BytesPresent As Boolean
            Public Frames As Integer
            Public Bytes As Integer
        End Structure
#End Region

#Region "Variables"
        Private m_Frame As Struct_FrameHeader
        Dim m_bfHeader As BitArray
        Private fiFileInfo As IO.FileInfo

        ''' <summary>
        ''' 116 bytes cover the Xing payload after its tag: 4 flag bytes, 4 frame-count bytes, 4
        ''' byte-count bytes, a 100-byte table and 4 quality bytes.
        ''' </summary>
        Private bHeaderTotalSize() As Byte
        ''' <summary>
        ''' Holds the 20 bytes after the VBRI tag; the byte and frame counts are read from offsets 6
        ''' and 10.
        ''' </summary>
        Private bHeaderFrameSize() As Byte
        ''' <summary>
        ''' iHeaderFrameStreamSize is the file offset of the first valid frame header.
        ''' iSegmentStreamSize is the number of bytes from there to the end of the file, used for
        ''' the constant-bitrate length.
        ''' </summary>
        Dim iHeaderFrameStreamSize, iSegmentStreamSize As Integer

        Private m_Xing As Struct_XingHeader
        Private m_Vbri As Struct_VbriHeader

        Private m_header_filename As String
        Private m_header_isValid As Boolean

        ''' <summary>
        ''' Tracks whether the ID3v1 area of the current file has been read; each _Filename call
        ''' resets it.
        ''' </summary>
        Private m_Enum_Headerstate As Enum_HeaderState

        ''' <summary>
        ''' Records which VBR header was found for the current file; None selects the
        ''' constant-bitrate length.
        ''' </summary>
        Private m_VbrHeader As Enum_VbrHeader

#End Region

#Region "Enums"
        Public Enum Enum_VbrHeader
            None
            Xing
            Vbri
        End Enum

        Private Enum Enum_HeaderState
            None
            Valid
            Invalid
        End Enum

        Public Enum Enum_MpegVersion
            Mpeg1
            Mpeg2
            Mpeg25
        End Enum

        Public Enum Enum_Layer
            Layer1
            Layer2
            Layer3
        End Enum

        Public Enum Enum_PrivateBit
            NotSet
            IsSet
        End Enum

        Public Enum Enum_Copyright
            Copyrighted
            NotCopyrighted
        End Enum

        Public Enum Enum_ChannelMode
            Stereo
            DualChannel
            JointStereo
            Mono
        End Enum
#End Region

#Region "Init"
        Sub New()
            ReDim bHeaderTotalSize(115)
            ReDim bHeaderFrameSize(19)
        End Sub

#End Region

#Region "Properties"
        Public Function _Opened() As Boolean
            Return m_header_isValid
        End Function

        Public Function _GetFilename() As String
            Return m_header_filename
        End Function

#End Region

#Region "Functions"
        Public Sub _Filename(ByVal FileName As String)
            m_header_filename = FileName
            _LoadFrameHeader()
        End Sub

        ''' <summary>
        ''' Resets every per-file result before parsing, so a file without a VBR header never
        ''' reports the previous file's values. _Opened becomes True only when a frame header is
        ''' found.
        ''' </summary>
        Private Sub _LoadFrameHeader()
            m_VbrHeader = Enum_VbrHeader.None
            m_Enum_Headerstate = Enum_HeaderState.None
            m_Xing = Nothing
            m_Vbri = Nothing

            m_header_isValid = False

            Try
                If _Open_Header(m_header_filename) Then
                    m_header_isValid = True
                End If
            Catch : End Try
        End Sub

        Public Function _GetID3v1() As Struct_ID3v1
            Return _ReadID3v1(m_header_filename)
        End Function

        Public Function _GetFileInfo() As Object
            fiFileInfo = Nothing
            fiFileInfo = New IO.FileInfo(m_header_filename)

            _GetFileInfo = fiFileInfo
        End Function

        ''' <summary>
        ''' Returns Nothing when the file cannot be opened, and callers test for that.
        ''' FileShare.ReadWrite lets the file be opened while other processes hold it open for
        ''' writing.
        ''' </summary>
        Private Function _GetFilestream(ByVal Filename As String) As IO.FileStream
            Dim fTmp As IO.FileStream

            _GetFilestream = Nothing

            Try
                fTmp = New IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                _GetFilestream = fTmp

                fTmp.Position = 0
            Catch ex As IO.IOException
            Catch ex As Exception

            End Try
        End Function


        ''' <summary>
        ''' der eigentliche Algo zum Checken der Datei
        ''' </summary>
        Private Function _Open_Header(ByVal Filename As String) As Boolean
            ' Reads the file in blocks that top the buffer up to 512 bytes and scans it for a
            ' frame header. lFramePosition always holds the file offset of lstData(0), and every
            ' byte dropped from the front advances it. The outer loop ends on success or after the
            ' round that reaches the end of the file.
            Dim sStart As Integer
            Dim lFramePosition As Long
            Dim ieIndex

            Dim arSyncFrameCompare(2) As Byte

            Dim arData(-1) As Byte
            Dim lstData As New List(Of Byte)

            Dim bNewData As Boolean
            Dim isFirstFrame As Boolean = True

            Dim fsStream As IO.FileStream = _GetFilestream(Filename)
            If fsStream IsNot Nothing Then
                m_bfHeader = Nothing
                m_bfHeader = New BitArray(24)

                Try
                    lFramePosition = 0&
                    bNewData = False
                    Do While bNewData = False
                        ' Only the missing bytes are read, because bytes not yet scanned stay in
                        ' lstData between rounds.
                        Dim ieCount As Integer = 512 - lstData.Count
                        If ieCount > 0 Then
                            ' A short final read marks the last round; the scan still processes
                            ' these bytes before the loop ends.
                            If ieCount > fsStream.Length - fsStream.Position Then
                                ieCount = CInt(fsStream.Length - fsStream.Position)
                                bNewData = True
                            End If

                            arData = Nothing
                            ReDim arData(ieCount - 1)
                            fsStream.Read(arData, 0, arData.Length)

                            lstData.AddRange(arData)
                            ' RIFF WAVE files are rejected outright, so WAV data is never scanned
                            ' for frame headers.
                            If isFirstFrame Then
                                isFirstFrame = False

                                'RIFF WAVE
                                If lstData.Count > 11 _
                                AndAlso lstData(0) = 82 AndAlso lstData(1) = 73 AndAlso lstData(2) = 70 AndAlso lstData(3) = 70 _
                                AndAlso lstData(8) = 87 AndAlso lstData(9) = 65 AndAlso lstData(10) = 86 AndAlso lstData(11) = 69 Then
                                    _Open_Header = False
                                    Exit Do
                                End If
                            End If
                        End If

                        ' A leading ID3v2 tag is recognised by its three marker bytes at the start
                        ' of the buffer. The check runs on every round, but after a skip the
                        ' buffer starts at the new position.
                        Dim iTagsize As Long = 0

                        'ID3v2 Header
                        If lstData.Count > 17 _
                        AndAlso lstData(0) = 73 _
                        AndAlso lstData(1) = 68 _
                        AndAlso lstData(2) = 51 Then
                            Dim iVersion As Byte = lstData(3)
                            Dim iSubVersion As Byte = lstData(4)
                            Dim iFields As Integer = lstData(5)

                            Try
                                Dim iBitsPerByte As Integer = 7
                                Dim iFilter As Integer = &H7FI ' = 0111 1111(b)

                                iTagsize = 0

                                'Further comments: Processing direction is correct. Tagsize is a 4 * 7 bit value (bit#7 of each byte is always 0!), MSB comes first:
                                For ieIndex = 6 To 9
                                    ' Example: size bytes 00 00 02 01 give (2 << 7) Or 1 = 257.
                                    iTagsize <<= iBitsPerByte
                                    iTagsize = iTagsize Or (lstData(ieIndex) And iFilter)
                                Next

                                If iFields And 10 Then
                                    iTagsize += 10
                                End If

                            Catch ex As Exception

                            End Try
                        End If

                        If iTagsize > 0 Then
                            'Überspringen des ID3v2 Headers
                            fsStream.Position = fsStream.Position - (fsStream.Position - 3) + iTagsize

                            ' After the jump, the buffer is emptied and lFramePosition restarts at
                            ' the new stream position, so the scan begins at the data after the
                            ' tag.
                            lFramePosition = fsStream.Position

                            lstData.Clear()
                            ' The frames after the tag are still to be read, even in a small file.
                            bNewData = False
                        Else
                            Do While lstData.Count >= 4
                                'Quick Check to see if next Header is in there
                                sStart = lstData.IndexOf(255)

                                ' With no 0xFF byte, no header can start in the buffer, so all of
                                ' it is discarded; otherwise the bytes before the first 0xFF are
                                ' dropped.
                                If sStart < 0 Then
                                    lFramePosition += lstData.Count
                                    lstData.Clear()
                                Else
                                    If sStart > 0 Then
                                        lFramePosition += sStart
                                        lstData.RemoveRange(0, sStart)
                                    End If


                                    ''Read Header
                                    If lstData.Count > 3 Then
                                        'Check Data, Read
                                        If lstData(0) = 255 _
                                        AndAlso (lstData(1) And &HE0) = &HE0 _
                                        AndAlso (lstData(2) And &HF0) <> &HF0 Then
                                            ' The sync test needs 0xFF followed by a byte with its
                                            ' top three bits set. It also rejects a bitrate nibble
                                            ' of 15 in the third byte.
                                            Dim bValid As Boolean

                                            iHeaderFrameStreamSize = CInt(lFramePosition)

                                            bValid = True

                                            ' Each rejection below drops only the leading 0xFF and
                                            ' leaves bValid False, so later checks are skipped and
                                            ' the search resumes at the next 0xFF. Version 1,
                                            ' layer 3 and sample index 3 are the reserved values
                                            ' of those fields.
                                            With m_Frame
                                                ' Example: bytes FF FB 90 64 give version 3
                                                ' (MPEG-1), layer bits 1 stored as 2 (Layer III),
                                                ' bitrate index 9, sample index 0 and mode 1.
                                                .Version = (lstData(1) >> 3) And 3 'Bit 3 ? 4 = Version
                                                .Layer = 3 - ((lstData(1) >> 1) And 3) 'Bit 1 ? 2 = Layer
                                                .Bitrateindex = (lstData(2) >> 4) And 15 'Bit 4 ? 7 = Bitrateindex
                                                .Sampleindex = (lstData(2) >> 2) And 3
                                                .Mode = (lstData(3) >> 6) And 3

                                                'Version
                                                If bValid AndAlso .Version = 1 Then
                                                    'ungültig
                                                    bValid = Nothing
                                                    lFramePosition += 1
                                                    lstData.RemoveAt(0)
                                                End If

                                                'Layer
                                                If bValid Then
                                                    Select Case .Layer
                                                        Case 3
                                                            'ungültig
                                                            bValid = Nothing
                                                            lFramePosition += 1
                                                            lstData.RemoveAt(0)
                                                    End Select
                                                End If

                                                'Bitrate
                                                If bValid AndAlso .Bitrateindex = 15 Then
                                                    'ungültig
                                                    bValid = Nothing
                                                    lFramePosition += 1
                                                    lstData.RemoveAt(0)
                                                End If

                                                'Sampleindex
                                                If bValid AndAlso .Sampleindex = 3 Then
                                                    'ungültig
                                                    bValid = Nothing
                                                    lFramePosition += 1
                                                    lstData.RemoveAt(0)
                                                End If
                                            End With

                                            ' Continue Do restarts the scan on the shortened
                                            ' buffer.
                                            If bValid = False Then Continue Do

                                            ' The difference counts every byte from this frame to
                                            ' the end of the file, including any trailing tag.
                                            iSegmentStreamSize = CInt(fsStream.Length - iHeaderFrameStreamSize)
                                            _Open_Header = True

                                            ' The 4 header bytes are dropped so lstData starts at
                                            ' the side information, where _ReadVbrHeader's offsets
                                            ' are measured from.
                                            lstData.RemoveRange(0, 4)
                                            _ReadVbrHeader(fsStream, lstData)
                                            Exit Do
                                        Else
                                            lFramePosition += 1&

                                            lstData.RemoveAt(0)
                                        End If
                                    End If
                                End If
                            Loop
                        End If

                        If _Open_Header Then Exit Do
                    Loop
                Catch ex As Exception

                Finally
                    fsStream.Close()

                    Try : fsStream.Dispose() : Catch : End Try
                    fsStream = Nothing
                End Try
            End If

            lstData.Clear()

            arData = Nothing
            lstData = Nothing
        End Function

        ''' <summary>
        ''' Looks for a Xing tag right after the side information and, failing that, for a VBRI tag
        ''' 32 bytes after the frame header. All offsets are relative to lstData(0), the first byte
        ''' after the 4-byte frame header.
        ''' </summary>
        Private Sub _ReadVbrHeader(ByVal fsStream As IO.FileStream, ByRef lstData As List(Of Byte))
            Dim oEncoding As New Text.UTF8Encoding
            Dim arTag(3) As Byte
            Dim iOffset, iCount, ieByte As Integer
            Dim arData(-1) As Byte
            Dim eVersion As Enum_MpegVersion = _GetMpeg_Version()

            ' The side information size depends on version and channel mode: 17 bytes (mono) or 32
            ' bytes for MPEG-1, and 9 (mono) or 17 for MPEG-2 and 2.5.
            If eVersion = Enum_MpegVersion.Mpeg1 Then
                If _GetChannelMode() = Enum_ChannelMode.Mono Then
                    iOffset = 17
                Else
                    iOffset = 32
                End If
            ElseIf _GetChannelMode() = Enum_ChannelMode.Mono Then
                iOffset = 9
            Else
                iOffset = 17
            End If

            ' Reads only what is missing for the tag plus the 116 payload bytes. Near the end of
            ' the file fewer bytes are available, and the Xing check below is then skipped.
            iCount = iOffset + 120 - lstData.Count
            If iCount > 0 Then
                If iCount > fsStream.Length - fsStream.Position Then
                    iCount = CInt(fsStream.Length - fsStream.Position)
                End If

                arData = Nothing
                ReDim arData(iCount - 1)
                fsStream.Read(arData, 0, arData.Length)
                lstData.AddRange(arData)
            End If

            'Xing
            If lstData.Count >= iOffset + 120 Then
                Try
                    For ieByte = 0 To arTag.Length - 1
                        arTag(ieByte) = lstData(iOffset + ieByte)
                    Next

                    Dim sTag As String = oEncoding.GetString(arTag).ToLower
                    If sTag = CStr(&H27A5E8C3) Then
                        ' Copies the 116 bytes after the 4-byte tag, which the count check above
                        ' guarantees are present.
                        lstData.CopyTo(iOffset + arTag.Length, bHeaderTotalSize, 0, bHeaderTotalSize.Length)
                        m_VbrHeader = Enum_VbrHeader.Xing
                        _ReadXingHeader()
                    End If
                Catch ex As Exception

                End Try
            End If

            'VBRI
            If m_VbrHeader <> Enum_VbrHeader.Xing Then
                ' VBRI is looked for only when no Xing header was found.
                iOffset = 32
                If lstData.Count >= iOffset + 20 Then
                    For ieByte = 0 To arTag.Length - 1
                        arTag(ieByte) = lstData(iOffset + ieByte)
                    Next

                    Dim sTag As String = oEncoding.GetString(arTag).ToLower
                    If sTag = CStr(&H4BD1F06E) Then
                        lstData.CopyTo(iOffset + arTag.Length, bHeaderFrameSize, 0, bHeaderFrameSize.Length)
                        m_VbrHeader = Enum_VbrHeader.Vbri
                        _ReadVbriHeader()
                    End If
                End If
            End If

            arTag = Nothing
            arData = Nothing
        End Sub

        ''' <summary>
        ''' Maps a zero byte to the first UTF-8 byte of a fixed string and leaves any other byte as
        ''' it is.
        ''' </summary>
        Private Function _ReplaceNull(ByVal bValue As Byte) As Byte
            Dim arReplace As Byte() = New Text.UTF8Encoding().GetBytes(CStr(&H6F2A9C17))

            If bValue = 0 Then
                _ReplaceNull = arReplace(0)
            Else
                _ReplaceNull = bValue
            End If
        End Function

        ''' <summary>
        ''' Builds a string from bits iStart to iEnd of m_bfHeader, appending one fixed string for
        ''' each set bit and another for each clear bit.
        ''' </summary>
        Private Function _GetBitString(ByVal iStart As Integer, ByVal iEnd As Integer) As String
            Dim bTrue As Boolean = True
            Dim sResult As String = String.Empty

            For ieBit As Integer = iStart To iEnd
                Dim bBit As Boolean = m_bfHeader(ieBit)
                If bBit Then
                    If bBit = bTrue Then
                        sResult &= CStr(&H3A8E5D42)
                    End If
                Else
                    sResult &= CStr(&H98B76524)
                End If
            Next

            Return sResult
        End Function

        ''' <summary>
        ''' Treats iStart as the least significant bit: with bits 4 and 6 set in the range 4 to 7,
        ''' the result is 1 + 4 = 5.
        ''' </summary>
        Private Function _GetBitValue(ByVal iStart As Integer, ByVal iEnd As Integer) As Integer
            Dim iValue As Integer

            For ieBit As Integer = iStart To iEnd
                If m_bfHeader(ieBit) Then
                    iValue = CInt(iValue + 2 ^ (ieBit - iStart))
                End If
            Next

            Return iValue
        End Function

        ''' <summary>
        ''' Splits the last 128 bytes of the file by the ID3v1 layout: title 3-32, artist 33-62,
        ''' album 63-92, year 93-96, comment 97-126 and genre 127. Zero bytes are replaced before
        ''' decoding, so padded fields carry no null characters. The file is read only while the
        ''' state is None. A file shorter than 128 bytes makes the seek throw, leaving the state
        ''' Invalid and returning the empty structure.
        ''' </summary>
        Private Function _ReadID3v1(ByVal Filename As Object) As Struct_ID3v1
            Dim oEncoding As New Text.UTF8Encoding
            Dim tID3v1 As Struct_ID3v1 = Nothing
            Dim arTag(127) As Byte
            Dim arTitle(29) As Byte
            Dim arArtist(29) As Byte
            Dim arAlbum(29) As Byte
            Dim arComment(29) As Byte
            Dim arYear(3) As Byte
            Dim ieByte As Integer

            If m_Enum_Headerstate = Enum_HeaderState.None Then
                Dim fsStream As IO.FileStream = Nothing

                m_Enum_Headerstate = Enum_HeaderState.Invalid
                fsStream = _GetFilestream(CStr(Filename))
                If fsStream IsNot Nothing Then
                    Try
                        fsStream.Position = fsStream.Length - 128
                        fsStream.Read(arTag, 0, 128)
                        m_Enum_Headerstate = Enum_HeaderState.Valid
                    Catch ex As Exception

                    Finally
                        fsStream.Close()
                        fsStream.Dispose()
                        fsStream = Nothing
                    End Try
                End If
            End If

            If m_Enum_Headerstate = Enum_HeaderState.Valid Then
                Try
                    For ieByte = 0 To 29
                        arTitle(ieByte) = _ReplaceNull(arTag(3 + ieByte))
                        arArtist(ieByte) = _ReplaceNull(arTag(33 + ieByte))
                        arAlbum(ieByte) = _ReplaceNull(arTag(63 + ieByte))
                        arComment(ieByte) = _ReplaceNull(arTag(97 + ieByte))
                    Next

                    For ieByte = 0 To 3
                        arYear(ieByte) = _ReplaceNull(arTag(93 + ieByte))
                    Next

                    tID3v1.Title = oEncoding.GetString(arTitle)
                    tID3v1.Artist = oEncoding.GetString(arArtist)
                    tID3v1.Album = oEncoding.GetString(arAlbum)
                    tID3v1.Comment = oEncoding.GetString(arComment)
                    tID3v1.Year = oEncoding.GetString(arYear)
                    tID3v1.Genre = arTag(127)
                Catch ex As Exception

                End Try
            End If

            arTag = Nothing
            arTitle = Nothing
            arArtist = Nothing
            arAlbum = Nothing
            arComment = Nothing
            arYear = Nothing
            oEncoding = Nothing

            Return tID3v1
        End Function

        ''' <summary>
        ''' None is 0, so CBool gives False; Xing and Vbri give True.
        ''' </summary>
        Public Function _HasVbrHeader() As Boolean
            _HasVbrHeader = CBool(m_VbrHeader)
        End Function

        Public Function _GetXingHeader() As Struct_XingHeader
            Return m_Xing
        End Function

        Public Function _GetVbriHeader() As Struct_VbriHeader
            Return m_Vbri
        End Function

        ''' <summary>
        ''' Each field offset is built from the flags: a present field adds the width of the field
        ''' before it, starting with the 4 flag bytes. With all four flags set, frames sit at 4,
        ''' bytes at 8, the table at 12 and quality at 112.
        ''' </summary>
        Private Sub _ReadXingHeader()
            Dim arFlags(3) As Byte
            Dim arFrames(3) As Byte
            Dim arBytes(3) As Byte
            Dim arQuality(3) As Byte
            Dim arToc(99) As Integer
            Dim ieByte, ieIndex, iFlags As Integer
            Dim iFramesOffset, iBytesOffset, iTocOffset, iQualityOffset As Integer

            m_Xing = Nothing

            For ieIndex = 0 To 3
                arFlags(ieByte) = bHeaderTotalSize(ieIndex)
            Next

            iFlags = BitConverter.ToInt32(arFlags, 0)

            If (iFlags And 1) <> 0 Then
                m_Xing.FramesPresent = True
                iFramesOffset += 4
            End If

            iBytesOffset = iFramesOffset
            If (iFlags And 2) <> 0 Then
                m_Xing.BytesPresent = True
                iBytesOffset += 4
            End If

            iTocOffset = iBytesOffset
            If (iFlags And 4) <> 0 Then
                m_Xing.TocPresent = True
                iTocOffset += 4
            End If

            iQualityOffset = iTocOffset
            If (iFlags And 8) <> 0 Then
                m_Xing.QualityPresent = True
                If m_Xing.TocPresent Then
                    iQualityOffset += 100
                Else
                    iQualityOffset += 4
                End If
            End If

            ieByte = 0
            ' Xing integers are stored big-endian, so copying the bytes in reverse lets
            ' BitConverter decode them on a little-endian machine; 00 00 10 00 becomes 4096.
            For ieIndex = 3 To 0 Step -1
                If m_Xing.QualityPresent Then
                    arQuality(ieByte) = bHeaderTotalSize(iQualityOffset + ieIndex)
                End If
                If m_Xing.FramesPresent Then
                    arFrames(ieByte) = bHeaderTotalSize(iFramesOffset + ieIndex)
                End If
                If m_Xing.BytesPresent Then
                    arBytes(ieByte) = bHeaderTotalSize(iBytesOffset + ieIndex)
                End If
                ieByte += 1
            Next

            If m_Xing.TocPresent Then
                ' Each table entry is a single byte widened to Integer.
                For ieIndex = 0 To 99
                    arToc(ieIndex) = bHeaderTotalSize(iTocOffset + ieIndex)
                Next
            End If

            With m_Xing
                If .BytesPresent Then
                    .Bytes = BitConverter.ToInt32(arBytes, 0)
                End If
                If .FramesPresent Then
                    .Frames = BitConverter.ToInt32(arFrames, 0)
                End If
                If .QualityPresent Then
                    .Quality = BitConverter.ToInt32(arQuality, 0)
                End If
                .Toc = arToc
            End With

            arFlags = Nothing
            arFrames = Nothing
            arBytes = Nothing
            arQuality = Nothing
            arToc = Nothing
        End Sub

        ''' <summary>
        ''' VBRI always carries both counts, stored big-endian at payload offsets 6 and 10. They are
        ''' reversed for BitConverter as in _ReadXingHeader.
        ''' </summary>
        Private Sub _ReadVbriHeader()
            Dim arFrames(3) As Byte
            Dim arBytes(3) As Byte

            m_Vbri = Nothing
            m_Vbri.FramesPresent = True
            m_Vbri.BytesPresent = True

            Dim ieByte As Integer = 0
            For ieIndex As Integer = 3 To 0 Step -1
                arFrames(ieByte) = bHeaderFrameSize(10 + ieIndex)
                arBytes(ieByte) = bHeaderFrameSize(6 + ieIndex)
                ieByte += 1
            Next

            With m_Vbri
                .Bytes = BitConverter.ToInt32(arBytes, 0)
                .Frames = BitConverter.ToInt32(arFrames, 0)
            End With

            arFrames = Nothing
            arBytes = Nothing
        End Sub
#End Region

#Region "MP3"
        ''' <summary>
        ''' Maps the 2-bit version field: 3 is MPEG-1, 2 is MPEG-2 and 0 is MPEG-2.5. The value 1 is
        ''' rejected during the scan and would return the default, Mpeg1.
        ''' </summary>
        Public Function _GetMpeg_Version() As Enum_MpegVersion
            Select Case m_Frame.Version
                Case 3
                    _GetMpeg_Version = Enum_MpegVersion.Mpeg1
                Case 2
                    _GetMpeg_Version = Enum_MpegVersion.Mpeg2
                Case 0
                    _GetMpeg_Version = Enum_MpegVersion.Mpeg25
                Case 1
            End Select
        End Function

        ''' <summary>
        ''' m_Frame.Layer holds 3 minus the layer bits, so 2 is Layer III and 0 is Layer I.
        ''' </summary>
        Public Function _GetMpeg_Layer() As Enum_Layer
            Select Case m_Frame.Layer
                Case 2
                    _GetMpeg_Layer = Enum_Layer.Layer3
                Case 1
                    _GetMpeg_Layer = Enum_Layer.Layer2
                Case 0
                    _GetMpeg_Layer = Enum_Layer.Layer1
            End Select
        End Function

        Public Function _GetPrivateBit() As Enum_PrivateBit
            If m_bfHeader(7) = False Then
                _GetPrivateBit = Enum_PrivateBit.NotSet
            Else
                _GetPrivateBit = Enum_PrivateBit.IsSet
            End If
        End Function

        ''' <summary>
        ''' For a constant bitrate, the index selects from a 14-entry table, with index 0 giving 0.
        ''' For example, MPEG-1 Layer III index 9 reads arBitrates(8) = 128 and returns 128000. With
        ''' a VBR header, the average frame size sets the bitrate instead.
        ''' </summary>
        Public Function _GetBitrate() As Integer
            Dim iBitrate As Integer
            Dim arBitrates() As Integer
            Dim arIndex() As Integer = {8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7}
            Dim iIndex, iTocBytes As Integer

            If _GetMpeg_Version() = Enum_MpegVersion.Mpeg1 Then
                Select Case _GetMpeg_Layer()
                    Case Enum_Layer.Layer1
                        arBitrates = New Integer() {32, 64, 96, 128, 160, 192, 224, 256, 288, 320, 352, 384, 416, 448}
                    Case Enum_Layer.Layer2
                        arBitrates = New Integer() {32, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 384}
                    Case Enum_Layer.Layer3
                        arBitrates = New Integer() {32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}
                End Select
            Else
                Select Case _GetMpeg_Layer()
                    Case Enum_Layer.Layer1
                        arBitrates = New Integer() {32, 48, 56, 64, 80, 96, 112, 128, 144, 160, 176, 192, 224, 256}
                    Case Enum_Layer.Layer2, Enum_Layer.Layer3
                        arBitrates = New Integer() {8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}
                End Select
            End If

            Select Case m_VbrHeader
                Case Enum_VbrHeader.None
                    iIndex = m_Frame.Bitrateindex - 1
                    If iIndex >= 0 Then
                        iBitrate = arBitrates(iIndex) * 1000
                    End If
                Case Enum_VbrHeader.Xing
                    With m_Xing
                        iTocBytes = CInt(Math.Round(.Toc(99) / 256 * .Bytes, 0))
                        ' Average bytes per frame times the sample rate / 144 gives bits per
                        ' second. Example: 417 bytes per frame at 44100 Hz gives 417 * 44100 / 144
                        ' / 1000 = 127.7, which rounds to 128 and is returned as 128000.
                        iBitrate = CInt(Math.Round(CInt(Math.Round(.Bytes / .Frames, 0)) * _GetSamplefrequency() / 144 / 1000, 0)) * 1000
                    End With
                Case Enum_VbrHeader.Vbri
                    With m_Vbri
                        iBitrate = CInt(Math.Round(CInt(Math.Round(.Bytes / .Frames, 0)) * _GetSamplefrequency() / 144 / 1000, 0)) * 1000
                    End With
            End Select

            _GetBitrate = iBitrate
            arBitrates = Nothing
        End Function

        ''' <summary>
        ''' Example: sample index 0 in an MPEG-2 stream gives 44100 / 2 = 22050. Index 3 is rejected
        ''' during the scan.
        ''' </summary>
        Public Function _GetSamplefrequency() As Integer
            Select Case m_Frame.Sampleindex
                Case 0
                    _GetSamplefrequency = 44100
                Case 1
                    _GetSamplefrequency = 48000
                Case 2
                    _GetSamplefrequency = 32000
            End Select

            Select Case _GetMpeg_Version()
                Case Enum_MpegVersion.Mpeg2
                    '22,05 kHz wenn Version 2
                    _GetSamplefrequency /= 2
                Case Enum_MpegVersion.Mpeg25
                    _GetSamplefrequency /= 4
                Case Enum_MpegVersion.Mpeg1
            End Select
        End Function

        Public Function _GetSamplesPerFrame() As Integer
            Select Case _GetMpeg_Layer()
                Case Enum_Layer.Layer1
                    _GetSamplesPerFrame = 384
                Case Enum_Layer.Layer2
                    _GetSamplesPerFrame = 1152
                Case Enum_Layer.Layer3
                    If _GetMpeg_Version() = Enum_MpegVersion.Mpeg1 Then
                        _GetSamplesPerFrame = 1152
                    Else
                        _GetSamplesPerFrame = 576
                    End If
            End Select
        End Function

        Public Function _GetChannelMode() As Enum_ChannelMode
            Select Case m_Frame.Mode
                Case 0
                    _GetChannelMode = Enum_ChannelMode.Stereo
                Case 2
                    _GetChannelMode = Enum_ChannelMode.DualChannel
                Case 1
                    _GetChannelMode = Enum_ChannelMode.JointStereo
                Case 3
                    _GetChannelMode = Enum_ChannelMode.Mono
            End Select
        End Function

        Public Function _GetCopyright() As Enum_Copyright
            If m_bfHeader(20) Then
                _GetCopyright = Enum_Copyright.Copyrighted
            Else
                _GetCopyright = Enum_Copyright.NotCopyrighted
            End If
        End Function

        Public Function _GetLength() As Integer
            ' A bitrate or sample rate of 0 makes the division infinite or NaN; CInt throws and the
            ' catch returns 0. Any other failure while reading the header values also gives 0.
            Try
                Select Case m_VbrHeader
                    Case Enum_VbrHeader.Xing
                        ' Example: 5000 frames of 1152 samples at 44100 Hz give 5760000 / 44100 *
                        ' 1000 = 130612 ms after rounding.
                        _GetLength = CInt(Math.Round(_GetXingHeader().Frames * _GetSamplesPerFrame() / _GetSamplefrequency() * 1000, 0))
                    Case Enum_VbrHeader.Vbri
                        _GetLength = CInt(Math.Round(_GetVbriHeader().Frames * _GetSamplesPerFrame() / _GetSamplefrequency() * 1000, 0))
                    Case Enum_VbrHeader.None
                        ' Example: 4000000 bytes at 128000 bits per second give 32000000 / 128000
                        ' * 1000 = 250000 ms.
                        _GetLength = CInt(Math.Round(iSegmentStreamSize * 8 / _GetBitrate() * 1000, 0))
                End Select
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Works in whole seconds. 3725 s gives 1 hour, 2 minutes and 5 seconds in the three-part
        ''' form; under an hour only minutes and seconds appear, so 125 s gives 2 and 5. Each part
        ''' uses the same fixed format string, and the parts are joined by a fixed separator.
        ''' </summary>
        Public Function _GetLengthString() As String
            Dim iLength As Integer = _GetLength() \ 1000
            Dim iHours As Integer = iLength \ 3600
            Dim iMinutes, iSeconds As Integer

            If iHours >= 1 Then
                iMinutes = (iLength Mod 3600) \ 60
                iSeconds = iLength Mod 3600 Mod 60
                _GetLengthString = iHours.ToString(CStr(&H5D19B3A8)) & CStr(&H712CE4F0) & iMinutes.ToString(CStr(&H5D19B3A8)) & CStr(&H712CE4F0) & iSeconds.ToString(CStr(&H5D19B3A8))
            Else
                iMinutes = iLength \ 60
                iSeconds = iLength Mod 60
                _GetLengthString = iMinutes.ToString(CStr(&H5D19B3A8)) & CStr(&H712CE4F0) & iSeconds.ToString(CStr(&H5D19B3A8))
            End If
        End Function

        ''' <summary>
        ''' Bit 14 of m_bfHeader selects the padding: 4 for Layer I, otherwise 1.
        ''' </summary>
        Public Function _GetPadding() As Integer
            If m_bfHeader(14) Then
                If _GetMpeg_Layer() = Enum_Layer.Layer1 Then
                    _GetPadding = 4
                Else
                    _GetPadding = 1
                End If
            Else
                _GetPadding = 0
            End If
        End Function

        Public Function _GetGenre(ByVal Index As Integer) As String
            Dim arGenres() As String = { _
                CStr(&H6B0C2A01), CStr(&H6B0C2A02), CStr(&H6B0C2A03), CStr(&H6B0C2A04), CStr(&H6B0C2A05), CStr(&H6B0C2A06), CStr(&H6B0C2A07), CStr(&H6B0C2A08), _
                CStr(&H6B0C2A09), CStr(&H6B0C2A0A), CStr(&H6B0C2A0B), CStr(&H6B0C2A0C), CStr(&H6B0C2A0D), CStr(&H6B0C2A0E), CStr(&H6B0C2A0F), CStr(&H6B0C2A10), _
                CStr(&H6B0C2A11), CStr(&H6B0C2A12), CStr(&H6B0C2A13), CStr(&H6B0C2A14), CStr(&H6B0C2A15), CStr(&H6B0C2A16), CStr(&H6B0C2A17), CStr(&H6B0C2A18), _
                CStr(&H6B0C2A19), CStr(&H6B0C2A1A), CStr(&H6B0C2A1B), CStr(&H6B0C2A1C), CStr(&H6B0C2A1D), CStr(&H6B0C2A1E), CStr(&H6B0C2A1F), CStr(&H6B0C2A20), _
                CStr(&H6B0C2A21), CStr(&H6B0C2A22), CStr(&H6B0C2A23), CStr(&H6B0C2A24), CStr(&H6B0C2A25), CStr(&H6B0C2A26), CStr(&H6B0C2A27), CStr(&H6B0C2A28), _
                CStr(&H6B0C2A29), CStr(&H6B0C2A2A), CStr(&H6B0C2A2B), CStr(&H6B0C2A2C), CStr(&H6B0C2A2D), CStr(&H6B0C2A2E), CStr(&H6B0C2A2F), CStr(&H6B0C2A30), _
                CStr(&H6B0C2A31), CStr(&H6B0C2A32), CStr(&H6B0C2A33), CStr(&H6B0C2A34), CStr(&H6B0C2A35), CStr(&H6B0C2A36), CStr(&H6B0C2A37), CStr(&H6B0C2A38), _
                CStr(&H6B0C2A39), CStr(&H6B0C2A3A), CStr(&H6B0C2A3B), CStr(&H6B0C2A3C), CStr(&H6B0C2A3D), CStr(&H6B0C2A3E), CStr(&H6B0C2A3F), CStr(&H6B0C2A40), _
                CStr(&H6B0C2A41), CStr(&H6B0C2A42), CStr(&H6B0C2A43), CStr(&H6B0C2A44), CStr(&H6B0C2A45), CStr(&H6B0C2A46), CStr(&H6B0C2A47), CStr(&H6B0C2A48), _
                CStr(&H6B0C2A49), CStr(&H6B0C2A4A), CStr(&H6B0C2A4B), CStr(&H6B0C2A4C), CStr(&H6B0C2A4D), CStr(&H6B0C2A4E), CStr(&H6B0C2A4F), CStr(&H6B0C2A50), _
                CStr(&H6B0C2A51), CStr(&H6B0C2A52), CStr(&H6B0C2A53), CStr(&H6B0C2A54), CStr(&H6B0C2A55), CStr(&H6B0C2A56), CStr(&H6B0C2A57), CStr(&H6B0C2A58), _
                CStr(&H6B0C2A59), CStr(&H6B0C2A5A), CStr(&H6B0C2A5B), CStr(&H6B0C2A5C), CStr(&H6B0C2A5D), CStr(&H6B0C2A5E), CStr(&H6B0C2A5F), CStr(&H6B0C2A60), _
                CStr(&H6B0C2A61), CStr(&H6B0C2A62), CStr(&H6B0C2A63), CStr(&H6B0C2A64), CStr(&H6B0C2A65), CStr(&H6B0C2A66), CStr(&H6B0C2A67), CStr(&H6B0C2A68), _
                CStr(&H6B0C2A69), CStr(&H6B0C2A6A), CStr(&H6B0C2A6B), CStr(&H6B0C2A6C), CStr(&H6B0C2A6D), CStr(&H6B0C2A6E), CStr(&H6B0C2A6F), CStr(&H6B0C2A70), _
                CStr(&H6B0C2A71), CStr(&H6B0C2A72), CStr(&H6B0C2A73), CStr(&H6B0C2A74), CStr(&H6B0C2A75), CStr(&H6B0C2A76), CStr(&H6B0C2A77), CStr(&H6B0C2A78), _
                CStr(&H6B0C2A79), CStr(&H6B0C2A7A), CStr(&H6B0C2A7B), CStr(&H6B0C2A7C), CStr(&H6B0C2A7D), CStr(&H6B0C2A7E), CStr(&H6B0C2A7F), CStr(&H6B0C2A80), _
                CStr(&H6B0C2A81), CStr(&H6B0C2A82), CStr(&H6B0C2A83), CStr(&H6B0C2A84), CStr(&H6B0C2A85), CStr(&H6B0C2A86), CStr(&H6B0C2A87), CStr(&H6B0C2A88), _
                CStr(&H6B0C2A89), CStr(&H6B0C2A8A), CStr(&H6B0C2A8B), CStr(&H6B0C2A8C), CStr(&H6B0C2A8D), CStr(&H6B0C2A8E), CStr(&H6B0C2A8F), CStr(&H6B0C2A90), _
                CStr(&H6B0C2A91), CStr(&H6B0C2A92), CStr(&H6B0C2A93)}

            ' An index outside the table, 0 to 146, throws and returns a fixed fallback string
            ' instead.
            Try
                _GetGenre = arGenres(Index)
            Catch ex As Exception
                _GetGenre = CStr(&H6F2A9C17)
            End Try
        End Function
#End Region
    End Class
#End Region

End Class
End Namespace
