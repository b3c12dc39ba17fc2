' Keeps every section in memory as a list of headers, each with its own list of name/value
' details, and serves all reads and writes from that list. Each read or write first calls
' _Execute_LoadFile, which rebuilds the list from the file only when bChanged says a reload is
' pending. Lookups go through a one-entry cache of the last header and detail position, and
' searches by name start at HeaderSelect. Each change sets bModified and ends in _Save, which
' writes the whole list through the current loader while muting file-change notices.
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

#Region "- Header -"

    ''' <summary>
    ''' Stores the index of the first header named Value, ignoring case, as the start point for
    ''' later searches by name; an empty or unknown name leaves it at 0. The current list is
    ''' searched without a reload.
    ''' </summary>
    Public Sub _HeaderSelect(ByVal Value As String)

        stPrivate.HeaderSelect = 0
        _InitFileData(EnumInitFileData.HeaderAndDetail)

        If String.IsNullOrEmpty(Value) Then Exit Sub

        Dim lHeader As Integer
        lHeader = stPrivate.vHeader.FindIndex(Function(x) String.Compare(x.Text, Value, True) = 0)

        'Tidak ada dalam daftar
        If lHeader < 0 Then Exit Sub

        stPrivate.HeaderSelect = lHeader

    End Sub

#End Region


#Region "- Load -"

    Public Sub _LoadFile()
        ' Forces a reload even when no change was seen.
        stPrivate.oFileChanged.bChanged = True
        _Execute_LoadFile()
    End Sub


    Private Sub _Execute_LoadFile()

        Dim bLoad As Boolean = True

        ' Does nothing unless a reload is pending. The flag is cleared before loading, so a change
        ' notice that arrives during the load queues another reload.
        If stPrivate.oFileChanged.bChanged = False Then Exit Sub
        stPrivate.oFileChanged.bChanged = False

        Call _DeleteAll()

        ' Loads when the name is non-empty in-memory text, or when the file exists; otherwise
        ' bLoad stays True and the list simply stays empty. A failed load returns early and leaves
        ' bModified True from _DeleteAll.
        If Not (oFile._IsFilename OrElse String.IsNullOrEmpty(stPrivate.Filename)) OrElse _File._Exist(stPrivate.Filename) Then bLoad = oFile._Load(stPrivate.Filename, stPrivate.oEncoding)
        If bLoad = False Then Exit Sub

        Call _InitFileData(EnumInitFileData.HeaderAndDetail)
        stPrivate.oFileInfo.bModified = False

    End Sub

#End Region


#Region "- Delete -"

    ''' <summary>
    ''' Empties every section and writes the empty result, returning what _Save returns.
    ''' </summary>
    Public Function _ClearAll() As Boolean

        Call _DeleteAll()

        Return _Save()

    End Function

    Private Sub _DeleteAll()

        ' HeaderSelect goes back to 0, and bModified is set so that the next _Save writes the
        ' empty state.
        stPrivate.HeaderSelect = 0

        For rHeader As Integer = 0 To stPrivate.vHeader.Count - 1

            stPrivate.vHeader(rHeader).vDetail.Clear()
            stPrivate.vHeader(rHeader).vDetail = Nothing

        Next

        stPrivate.vHeader.Clear()
        stPrivate.oFileInfo.bModified = True

        _InitFileData(EnumInitFileData.HeaderAndDetail)

    End Sub

#End Region

    ''' <summary>
    ''' Resets the chosen positions to Index -1 and an empty name, which every lookup treats as a
    ''' miss.
    ''' </summary>
    Private Sub _InitFileData(ByVal Type As EnumInitFileData)

        Dim bInitHeader As Boolean
        Dim bInitDetail As Boolean

        Select Case Type

            Case EnumInitFileData.Detail
                bInitDetail = True

            Case EnumInitFileData.Header
                bInitHeader = True


            Case EnumInitFileData.HeaderAndDetail
                bInitHeader = True
                bInitDetail = True

        End Select

        With stPrivate.oFileInfo
            If bInitHeader Then
                With .HeaderPosition
                    .Value = ""
                    .Index = -1
                End With
            End If

            If bInitDetail Then
                With .DetailPosition
                    .Value = ""
                    .Index = -1
                End With
            End If

        End With

    End Sub


#Region "- Write -"

    ''' <summary>
    ''' Removes the first detail with that name from the first matching header at or after
    ''' HeaderSelect, then saves. Returns False without saving when either name is empty or not
    ''' found.
    ''' </summary>
    Public Function _DeleteDetail(ByVal Header As String, ByVal Detail As String) As Boolean

        Dim bDelete As Boolean

        If String.IsNullOrEmpty(Header) OrElse
           String.IsNullOrEmpty(Detail) Then Return bDelete

        'REM Supaya seluruh data yang ada di dalam file C.COnfig dengan seluruh nilai detail = detail item, bisa di hapus

        _Execute_LoadFile()
        _SetHeaderArrayIndex(Header)
        _SetDetailArrayIndex(Detail)

        If stPrivate.oFileInfo.DetailPosition.Index <= -1 OrElse
           stPrivate.oFileInfo.HeaderPosition.Index <= -1 Then
            Exit Function
        End If

        With stPrivate
            .vHeader(.oFileInfo.HeaderPosition.Index).vDetail.RemoveAt(.oFileInfo.DetailPosition.Index)
        End With

        stPrivate.oFileInfo.bModified = True
        ' Only the detail position is reset, because removing a detail leaves header indices
        ' unchanged.
        _InitFileData(EnumInitFileData.Detail)

        Return _Save()

    End Function

    ''' <summary>
    ''' Removes the first matching header with all its details, then saves. Both positions are reset
    ''' because later headers move down one index.
    ''' </summary>
    Public Function _DeleteHeader(ByVal Header As String) As Boolean

        Dim bDelete As Boolean

        If String.IsNullOrEmpty(Header) Then Return bDelete

        _Execute_LoadFile()
        _SetHeaderArrayIndex(Header)

        If stPrivate.oFileInfo.HeaderPosition.Index <= -1 Then Return bDelete

        stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index).vDetail.Clear()
        stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index).vDetail = Nothing

        stPrivate.vHeader.RemoveAt(stPrivate.oFileInfo.HeaderPosition.Index)

        stPrivate.oFileInfo.bModified = True
        _InitFileData(EnumInitFileData.HeaderAndDetail)

        Return _Save()

    End Function

    ''' <summary>
    ''' Receives every key/value pair a loader reads; the ByRef header index travels back to the
    ''' loader through RaiseEvent.
    ''' </summary>
    Private Sub oFile__evArrayInsert(ByVal Header As String, ByVal Detail As String, ByVal Value As String, ByRef iIndexHeader As Long, ByVal iIndexDetail As Long) Handles oFile._evArrayInsert
        _ArrayInsert(Header, Detail, Value, iIndexHeader, iIndexDetail)
    End Sub

    ''' <summary>
    ''' Appends a header when iIndexHeader is negative and writes its new index back, so the caller
    ''' can pass that index with the next detail of the same section. A negative iIndexDetail always
    ''' appends a detail, even when one of that name exists already; lookups then find the first.
    ''' Only the detail name is trimmed: " Port " becomes "Port", while header names and values are
    ''' kept as given.
    ''' </summary>
    Private Sub _ArrayInsert(ByVal Header As String, ByVal Detail As String, ByVal Value As String, ByRef iIndexHeader As Long, ByVal iIndexDetail As Long)

        'REM Insert header jika belum ada.
        If iIndexHeader < 0 Then
            stPrivate.vHeader.Add(New InterfaceConfig.C_Header(Header))
            iIndexHeader = stPrivate.vHeader.Count - 1
        End If

        'REM Insert detail jika belum ada
        If iIndexDetail < 0 Then
            stPrivate.vHeader(iIndexHeader).vDetail.Add(New InterfaceConfig.C_Detail)
            iIndexDetail = stPrivate.vHeader(iIndexHeader).vDetail.Count - 1
        End If

        With stPrivate

            With .vHeader(iIndexHeader).vDetail(iIndexDetail) : .Text = Detail.Trim : .Value = Value

            End With

        End With

    End Sub

    ''' <summary>
    ''' Returns True without writing when nothing changed or the write mode is not WriteImmediately.
    ''' Freeze is Start during the write so the watcher's notices are ignored, and End afterwards so
    ''' the first notice after the write is dropped too. In file mode, a missing target folder means
    ''' nothing is written, False is returned and bModified stays True.
    ''' </summary>
    Private Function _Save() As Boolean

        Dim bSave As Boolean = True

        If stPrivate.oFileInfo.bModified = False OrElse stPrivate.WhenWrite <> EnumWhenWriteMode.WriteImmediately Then Return bSave

        'hapus yang lama
        _Error._Exception = Nothing

        stPrivate.oFileChanged.Freeze = EnumFreeze.Start

        If oFile._IsFilename = False OrElse _Folder._Exist(_File._GetFolder(stPrivate.Filename)) Then
            bSave = oFile._Save(stPrivate.Filename, stPrivate.oEncoding, stPrivate.vHeader)
        Else
            bSave = False
        End If

        If bSave Then stPrivate.oFileInfo.bModified = False

        stPrivate.oFileChanged.Freeze = EnumFreeze.End

        Return bSave

    End Function


#End Region

#Region "- Private Sub -"

    ''' <summary>
    ''' Keeps the cached header when its index is still in range and its name matches, ignoring
    ''' case; otherwise it clears the detail cache and searches from HeaderSelect. Example: after
    ''' reading Main, a read of "main" reuses the index, while a header placed before HeaderSelect
    ''' is never found.
    ''' </summary>
    Private Sub _SetHeaderArrayIndex(ByVal Header As String)

        If stPrivate.oFileInfo.HeaderPosition.Index <> -1 AndAlso
           stPrivate.oFileInfo.HeaderPosition.Index < stPrivate.vHeader.Count AndAlso
           String.Compare(stPrivate.oFileInfo.HeaderPosition.Value, Header, True) = 0 Then
            Exit Sub
        End If

        With stPrivate.oFileInfo.DetailPosition : .Index = -1 : .Value = ""

        End With

        With stPrivate.oFileInfo.HeaderPosition
            .Value = ""
            .Index = stPrivate.vHeader.FindIndex(stPrivate.HeaderSelect, Function(x) String.Compare(x.Text, Header, True) = 0)
            If .Index < 0 Then
            Else
                .Value = stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index).Text
            End If

        End With

    End Sub

    ''' <summary>
    ''' The cache is hit only when the index is the same; an index out of range leaves both
    ''' positions at -1.
    ''' </summary>
    Private Sub _SetHeaderArrayIndex(ByVal iHeader As Integer)

        If stPrivate.oFileInfo.HeaderPosition.Index <> -1 AndAlso
           stPrivate.oFileInfo.HeaderPosition.Index < stPrivate.vHeader.Count AndAlso
           stPrivate.oFileInfo.HeaderPosition.Index = iHeader Then
            Exit Sub
        End If

        With stPrivate.oFileInfo.DetailPosition : .Index = -1 : .Value = ""

        End With

        With stPrivate.oFileInfo.HeaderPosition : .Index = -1 : .Value = ""

            If iHeader < 0 OrElse iHeader >= stPrivate.vHeader.Count Then
            Else
                stPrivate.oFileInfo.HeaderPosition.Index = iHeader
                stPrivate.oFileInfo.HeaderPosition.Value = stPrivate.vHeader(iHeader).Text
            End If

        End With

    End Sub

    ''' <summary>
    ''' Needs a header position; without one, the detail position stays at the -1 that the header
    ''' lookup left. Names are compared ordinally, ignoring case.
    ''' </summary>
    Private Sub _SetDetailArrayIndex(ByVal Detail As String)

        If stPrivate.oFileInfo.HeaderPosition.Index <= -1 Then Exit Sub

        If stPrivate.oFileInfo.DetailPosition.Index <> -1 AndAlso
           stPrivate.oFileInfo.DetailPosition.Index < stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index).vDetail.Count AndAlso
           String.Compare(stPrivate.oFileInfo.DetailPosition.Value, Detail, True) = 0 Then
            Exit Sub
        End If

        With stPrivate.oFileInfo.DetailPosition : .Index = -1 : .Value = ""

        End With

        Dim oHeader As InterfaceConfig.C_Header
        oHeader = stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index)

        With stPrivate.oFileInfo.DetailPosition

            .Index = oHeader.vDetail.FindIndex(Function(x) String.Compare(x.Text, Detail, StringComparison.OrdinalIgnoreCase) = 0)
            If .Index >= 0 Then .Value = oHeader.vDetail(.Index).Text
        End With

        oHeader = Nothing

    End Sub

    ''' <summary>
    ''' Works like the name version but selects by position, leaving -1 for an index outside the
    ''' header's details.
    ''' </summary>
    Private Sub _SetDetailArrayIndex(ByVal iDetail As Integer)

        If stPrivate.oFileInfo.HeaderPosition.Index <= -1 Then Exit Sub

        If stPrivate.oFileInfo.DetailPosition.Index <> -1 AndAlso
           stPrivate.oFileInfo.DetailPosition.Index < stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index).vDetail.Count AndAlso
           stPrivate.oFileInfo.DetailPosition.Index = iDetail Then
            Exit Sub
        End If

        With stPrivate.oFileInfo.DetailPosition : .Index = -1 : .Value = ""

            Dim oHeader As InterfaceConfig.C_Header
            oHeader = stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index)

            If iDetail >= 0 AndAlso iDetail < oHeader.vDetail.Count Then
                stPrivate.oFileInfo.DetailPosition.Index = iDetail
                stPrivate.oFileInfo.DetailPosition.Value = oHeader.vDetail(iDetail).Text

            End If

            oHeader = Nothing

        End With

    End Sub

#End Region

#Region "- Read -"

    Public Function _Read(ByVal Header As String, ByVal Detail As String) As String
        Return _Read(Header, Detail, "")
    End Function

    ''' <summary>
    ''' Empty names return DefaultValue without touching the file. Otherwise the value is found
    ''' through the cached positions, and DefaultValue also covers a missing header or detail.
    ''' </summary>
    Public Function _Read(ByVal Header As String, ByVal Detail As String, ByVal DefaultValue As String) As String

        If String.IsNullOrEmpty(Header) OrElse
           String.IsNullOrEmpty(Detail) Then Return DefaultValue

        _Execute_LoadFile()

        _SetHeaderArrayIndex(Header)
        _SetDetailArrayIndex(Detail)
        Return _Execute_Read(DefaultValue)

    End Function

    Public Function _Read(ByVal iHeader As Integer, ByVal Detail As String) As String
        Return _Read(iHeader, Detail, "")
    End Function

    Public Function _Read(ByVal iHeader As Integer, ByVal Detail As String, ByVal DefaultValue As String) As String

        ' The bound is checked against the list before the reload; _SetHeaderArrayIndex checks it
        ' again afterwards, so a list that shrank on reload gives DefaultValue.
        If iHeader < 0 OrElse iHeader >= stPrivate.vHeader.Count OrElse
           String.IsNullOrEmpty(Detail) Then Return DefaultValue

        _Execute_LoadFile()

        _SetHeaderArrayIndex(iHeader)
        _SetDetailArrayIndex(Detail)
        Return _Execute_Read(DefaultValue)

    End Function

    Private Function _Execute_Read(ByVal DefaultValue As String) As String

        If stPrivate.oFileInfo.HeaderPosition.Index > -1 AndAlso
           stPrivate.oFileInfo.DetailPosition.Index > -1 Then
            Return stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index).vDetail(stPrivate.oFileInfo.DetailPosition.Index).Value
        Else
            Return DefaultValue
        End If

    End Function

    Public Function _MaxHeaders() As Integer
        _Execute_LoadFile()
        Return stPrivate.vHeader.Count
    End Function

    ''' <summary>
    ''' Returns section names in list order, repeats included.
    ''' </summary>
    Public Function _ReadHeaders() As String()

        '<Ambil Header Block>

        Dim vList As New List(Of String)
        Dim iHeader As Integer

        _Execute_LoadFile()

        For iHeader = 0 To stPrivate.vHeader.Count - 1

            vList.Add(stPrivate.vHeader(iHeader).Text)
        Next

        _ReadHeaders = vList.ToArray

        vList.Clear()
        vList = Nothing

    End Function

    ''' <summary>
    ''' Returns detail names in their stored case; an empty or unknown header gives an empty array,
    ''' not Nothing.
    ''' </summary>
    Public Function _ReadDetails(ByVal Header As String) As String()
        '<Ambil Detail Data Berdasarkan index Header >

        Dim vList As New List(Of String)
        Dim lDetail As Long

        If String.IsNullOrEmpty(Header) Then GoTo exit_sub

        _Execute_LoadFile()
        _SetHeaderArrayIndex(Header)
        If stPrivate.oFileInfo.HeaderPosition.Index <= -1 Then GoTo exit_sub

        With stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index)

            For lDetail = 0 To .vDetail.Count - 1

                vList.Add(.vDetail(lDetail).Text)

            Next
        End With

exit_sub: _ReadDetails = vList.ToArray

        vList.Clear()
        vList = Nothing

    End Function

    ''' <summary>
    ''' This overload uppercases the names; vValue receives the values at matching positions.
    ''' </summary>
    Public Function _ReadDetails(ByVal Header As String, ByRef vValue() As String) As String()
        '<Ambil Detail Data Berdasarkan index Header >
        Return _Execute_ReadDetails(Header, True, vValue)
    End Function

    Public Function _ReadDetails(ByVal Header As String, ByRef vValue() As String, ByVal bUppercase As Boolean) As String()
        '<Ambil Detail Data Berdasarkan index Header >
        Return _Execute_ReadDetails(Header, bUppercase, vValue)
    End Function

    Private Function _Execute_ReadDetails(ByVal Header As String, ByVal bUpperCase As Boolean, ByRef vValue() As String) As String()
        '<Ambil Detail Data Berdasarkan index Header >

        Dim vList As New List(Of String)
        Dim vValueList As New List(Of String)
        Dim lDetail As Long

        ' vValue is always replaced, with an empty array when the header is empty or not found.
        If String.IsNullOrEmpty(Header) Then GoTo exit_sub

        _Execute_LoadFile()
        _SetHeaderArrayIndex(Header)

        If stPrivate.oFileInfo.HeaderPosition.Index <= -1 Then GoTo exit_sub

        With stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index)

            For lDetail = 0 To .vDetail.Count - 1

                If bUpperCase Then
                    vList.Add(.vDetail(lDetail).Text.ToUpper)
                Else
                    vList.Add(.vDetail(lDetail).Text)
                End If

                vValueList.Add(.vDetail(lDetail).Value)
            Next

        End With

exit_sub: vValue = vValueList.ToArray
        _Execute_ReadDetails = vList.ToArray

        vValueList.Clear()
        vValueList = Nothing

        vList.Clear()
        vList = Nothing

    End Function

#End Region


#Region "- Write -"

    ''' <summary>
    ''' Returns False for an empty header or detail name. An empty Value deletes the detail instead
    ''' and returns True whatever the delete did. Otherwise an existing detail gets the new value, a
    ''' known header gets a new detail, and an unknown name gets a new header holding that detail.
    ''' Every one of these paths then marks the data modified and returns what _Save returns.
    ''' </summary>
    Public Function _Write(ByVal Header As String, ByVal Detail As String, ByVal Value As String) As Boolean

        Dim lHeader As Long
        Dim bInsert As Boolean = False
        Dim bDeleted As Boolean = False

        If String.IsNullOrEmpty(Header) Then GoTo exit_sub
        If String.IsNullOrEmpty(Detail) Then GoTo exit_sub

        'REM Supaya seluruh data yang ada di dalam file C.COnfig dengan seluruh nilai detail = detail item, bisa di hapus
        If String.IsNullOrEmpty(Value) Then
            _DeleteDetail(Header, Detail)
            bInsert = True
            GoTo exit_sub
        End If

        _Execute_LoadFile()
        _SetHeaderArrayIndex(Header)
        _SetDetailArrayIndex(Detail)

        If stPrivate.oFileInfo.HeaderPosition.Index > -1 Then

            'REM BUG - V5.2.7: Generate error jika value & detail yang ditulis sama.
            'REM BUG sudah diperbaiki, tapi masih bisa muncul bug baru. Dengan adanya bug ini, abaikan
            'REM Event Change File. Hal ini terjadi karena kita melakukan hapus (Reset) dengan data yang
            'REM kosong, setelah itu melakukan insert dengan Array item yang sama, karena pada Header yang
            'REM Sama, maka tidak prlu melakukan load data lagi. Satu-satunya penyebab adalah Event Change 
            'REM File masih terjadi. Ini bentrok dengan proses write File. Karena saat proses Write  terjadi, 
            'REM kita juga membuat file temporary yang akan di Save ke User File. Sehingga proses ini
            'REM dianggap sebagai perubahan file. Hal ini bisa memicu proses Reload file GP2 yang akan 
            'REM menghilangkan data yg baru kita masukkan sehingga kita mencoba memberikan Dimension baru 
            'REM untuk write data yang valuenya sama.

            If stPrivate.oFileInfo.DetailPosition.Index > -1 Then
                'tidak perlu menambahkan header baru lagi. Update caculating or input value
                With stPrivate.vHeader(stPrivate.oFileInfo.HeaderPosition.Index)

                    Try
                        ' An equal value is left in place, yet bInsert still becomes True, so the
                        ' data is marked modified and saved anyway.
                        If String.Compare(.vDetail(stPrivate.oFileInfo.DetailPosition.Index).Value, Value) = 0 Then
                        Else
                            .vDetail(stPrivate.oFileInfo.DetailPosition.Index).Value = Value

                        End If

                        bInsert = True

                    Catch ex As Exception
                        '<do nothing when no header and detail found>
                    End Try


                End With

            End If

            If bInsert = False Then
                lHeader = stPrivate.oFileInfo.HeaderPosition.Index
                _ArrayInsert(Header, Detail, Value, lHeader, -1)
                bInsert = True

            End If

        End If

        ' Reached when no header of that name exists from HeaderSelect onward, so a header of that
        ' name placed earlier in the list gets a second entry. Only the new index is cached below;
        ' its name stays empty, so the next lookup by name searches again.
        If bInsert = False Then
            lHeader = -1
            _ArrayInsert(Header, Detail, Value, lHeader, -1)
            stPrivate.oFileInfo.HeaderPosition.Index = stPrivate.vHeader.Count - 1
            bInsert = True
        End If

        If bInsert Then
            stPrivate.oFileInfo.bModified = True
            bInsert = _Save()
        End If

exit_sub:
        Return bInsert

    End Function

#End Region

End Class
End Namespace
