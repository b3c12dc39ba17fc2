' Keeps a configuration as an ordered list of named sections, each holding key/value pairs, and
' reads and writes it through one of three format objects: XML, INI-style sections, or delimited
' rows whose column names come from a separate schema. Setting the format and then the name
' triggers a load, in which the format object raises ItemRead once per value and AddItem builds
' the section list. Reads and writes first reload if a reload is pending, then locate the section
' and key through a cached selection. Changes mark the data dirty and are saved at once while the
' write mode is immediate. An optional file watcher flags a reload when the file changes, and the
' save stage fields keep the object's own writes from counting as outside changes.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports FileIO = Microsoft.VisualBasic.FileIO

Imports ZenvaLio._Error.modError
Imports ZenvaLio._File
Imports ZenvaLio._Folder


Namespace _Config
  Partial Public Class CConfig
    Implements IDisposable


    ''' <summary>
    ''' Per-instance settings and loaded data; every public member reads or changes this one value
    ''' through the state field.
    ''' </summary>
    Private Structure ConfigState
      Public FileName As String
      Public FileType As EnumFileType
      ''' <summary>
      ''' Only WriteImmediately makes SaveIfDirty write; under any other mode changes stay in memory
      ''' until the mode is set back.
      ''' </summary>
      Public WhenWrite As EnumWhenWriteMode
      ''' <summary>
      ''' Reset by the _FileType setter: UTF-8 for XML, the system default code page for INI and
      ''' CSV.
      ''' </summary>
      Public TextEncoding As System.Text.Encoding
      ''' <summary>
      ''' Index from which SelectHeader searches by name, so a repeated section name can be reached
      ''' past its first occurrence; a new name and ClearData reset it to 0.
      ''' </summary>
      Public HeaderStart As Long
      ''' <summary>
      ''' Sections in the order the loader reported them; names may repeat, because each section
      ''' line or element in the source adds a new entry.
      ''' </summary>
      Public Headers As List(Of IConfigFile.HeaderItem)
      Public Flags As FileFlags
      ''' <summary>
      ''' Cached result of the last lookup, reused while the requested names still match.
      ''' </summary>
      Public Selection As SelectionState
      ''' <summary>
      ''' Handed to the CFileWatcher constructor, together with WatchInterval, when the watcher is
      ''' first created.
      ''' </summary>
      Public WatchMode As CFileWatcher.EnumMode
      Public WatchInterval As Long
      ''' <summary>
      ''' Field separator for CSV rows; copied into the CSV format object when it is created and on
      ''' every change.
      ''' </summary>
      Public Delimiter As String
    End Structure

    Private Structure SelectionState
      ''' <summary>
      ''' True when Headers differ from what was last loaded or saved; SaveIfDirty clears it only
      ''' after a successful write.
      ''' </summary>
      Public Dirty As Boolean
      ''' <summary>
      ''' Index -1 means nothing is selected; Name holds the matched name so later lookups can
      ''' compare against it case-insensitively.
      ''' </summary>
      Public HeaderPos As Position
      Public DetailPos As Position
    End Structure

    ''' <summary>
    ''' CheckChanged mirrors the watcher switch, Reload asks the next access to re-read the source,
    ''' and Stage tracks a save for the watcher handler.
    ''' </summary>
    Private Structure FileFlags : Public CheckChanged, Reload As Boolean : Public Stage As SaveStage : End Structure
    Private Structure Position : Public Index As Long : Public Name As String : End Structure
    ''' <summary>
    ''' Signature of the _evFileChanged notification raised from the watcher handler when a change
    ''' is not attributed to this object's own save.
    ''' </summary>
    Public Delegate Sub _evFileChangedEventHandler(ByVal Type As WatcherChangeTypes)
    Private state As ConfigState


    ''' <summary>
    ''' Releases once through Dispose(True); finalization is suppressed because the resources are
    ''' already dropped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True) : GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposed flag makes repeated calls do nothing; the disposing argument is not consulted.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
      If Me.disposed = False Then Me.ReleaseResources() : Me.disposed = True
    End Sub


    ''' <summary>
    ''' Turning it on creates the watcher lazily from WatchMode and WatchInterval and points it at
    ''' the current name; turning it off disposes the watcher and drops it.
    ''' </summary>
    Public Property _CheckFileChanged() As Boolean
      Get
        Return Me.state.Flags.CheckChanged
      End Get

      Set(ByVal value As Boolean)
        ' Repeating the current value returns early, so an existing watcher is not recreated or
        ' retargeted.
        If Me.state.Flags.CheckChanged = value Then Return
        Me.state.Flags.CheckChanged = value

        Try
          If Me.state.Flags.CheckChanged Then
            If Me.oFileCheck Is Nothing Then Me.oFileCheck = New CFileWatcher(Me.state.WatchMode, CInt(Me.state.WatchInterval))
            Me.oFileCheck._FileName = Me.state.FileName
          Else
            If Me.oFileCheck Is Nothing = False Then Me.oFileCheck.Dispose()
            Me.oFileCheck = Nothing
          End If
        Catch
        End Try
      End Set
    End Property


    ''' <summary>
    ''' A name differing only in letter case counts as unchanged and nothing happens. Otherwise the
    ''' write mode is forced to WriteImmediately, the search start resets, IsFile is derived from
    ''' the name's form, an enabled watcher is retargeted and the source is loaded at once.
    ''' </summary>
    Public Property _FileName() As String
      Get
        Return Me.state.FileName
      End Get

      Set(ByVal value As String)
        If String.Compare(Me.state.FileName, value, True) = 0 Then Return
        Me.state.WhenWrite = EnumWhenWriteMode.WriteImmediately

        Me.state.FileName = value
        Me.state.HeaderStart = 0

        ' Without a format object the name is stored but no load runs, and setting _FileType later
        ' does not load either.
        If Me.oFile Is Nothing Then Return
        Try
          ' Empty names, names starting ".\" or "\\" and names with a drive letter ("C:\…") count
          ' as files. Anything else sets IsFile False. XmlConfigFile then reads the name as XML text,
          ' and LoadIfRequested and SaveIfDirty skip their existence checks. A name shorter than
          ' three characters makes Substring throw, and the catch treats it as a file.
          If String.IsNullOrEmpty(value) OrElse value.StartsWith((".\")) OrElse value.StartsWith("\\") OrElse (value.Substring(1, 2) = ":\") = True Then
            Me.oFile.IsFile = True
          Else
            Me.oFile.IsFile = False
          End If
        Catch ex As Exception
          Me.oFile.IsFile = True
        End Try
        ' Only an already enabled watcher is retargeted; enabling it later goes through
        ' _CheckFileChanged, which reads the stored name.
        If Me.state.Flags.CheckChanged Then
          If Me.oFileCheck Is Nothing Then Me.oFileCheck = New CFileWatcher(Me.state.WatchMode, CInt(Me.state.WatchInterval))
          Me.oFileCheck._FileName = Me.state.FileName
        End If
        ' Loading clears the current sections first, so unsaved changes made under the old name
        ' are lost.
        Me._LoadFile()
      End Set
    End Property


    ''' <summary>
    ''' Switching to WriteImmediately flushes pending changes at once when a name is set; any other
    ''' mode leaves them in memory. Example: set another mode, call _Write three times, then set
    ''' WriteImmediately to write the source once.
    ''' </summary>
    Public Property _WhenWrite() As EnumWhenWriteMode
      Get
        Return Me.state.WhenWrite
      End Get

      Set(ByVal value As EnumWhenWriteMode)
        Me.state.WhenWrite = value

        Select Case value
          Case EnumWhenWriteMode.WriteImmediately
            If String.IsNullOrEmpty(Me.state.FileName) = False Then Me.SaveIfDirty()
        End Select
      End Set
    End Property


    ''' <summary>
    ''' Replaces the format object with a fresh one of the chosen kind and picks the matching
    ''' encoding; sections already in memory stay. The new object's IsFile starts False, and
    ''' _FileName recomputes it only when the name actually changes, so the type must be set before
    ''' the name.
    ''' </summary>
    Public Property _FileType() As EnumFileType
      Get
        Return Me.state.FileType
      End Get

      Set(ByVal value As EnumFileType)
        If Me.state.FileType = value Then Return
        Me.state.FileType = value

        Try
          Me.oFile = Nothing

          Select Case Me.state.FileType
            Case EnumFileType.Xml
              Me.state.TextEncoding = System.Text.Encoding.UTF8
              Me.oFile = New XmlConfigFile
            Case EnumFileType.Windows
              Me.state.TextEncoding = System.Text.Encoding.Default
              Me.oFile = New IniConfigFile
            Case EnumFileType.CSVWithSchema
              Me.state.TextEncoding = System.Text.Encoding.Default
              Me.oFile = New CsvConfigFile
              ' Of the three formats only CsvConfigFile reads the delimiter, so only it receives
              ' the current one here.
              Me.oFile.Delimiter = Me._Delimiter
          End Select
        Catch ex As Exception

        End Try
      End Set
    End Property
    ''' <summary>
    ''' Sets the starting defaults: XML format with UTF-8, a '|' delimiter, no name, immediate
    ''' writes, nothing selected and an empty section list.
    ''' </summary>
    Private Sub Initialize(ByVal mode As CFileWatcher.EnumMode, ByVal interval As Long)
      Me.state.FileType = EnumFileType.Xml
      Me.state.Delimiter = "|"

      Me.oFile = New XmlConfigFile
      Me.state.WatchMode = mode
      Me.state.WatchInterval = interval
      Me.state.TextEncoding = System.Text.Encoding.UTF8
      Me.state.FileName = String.Empty
      Me.state.WhenWrite = EnumWhenWriteMode.WriteImmediately

      Me.ResetSelection(ResetScope.All)

      Try
        Me.state.Headers = New List(Of IConfigFile.HeaderItem)
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Drops the format object, empties each section and then the list, disposes the watcher and
    ''' clears the selection. Afterwards Headers is Nothing, so any method that walks it would
    ''' throw.
    ''' </summary>
    Private Sub ReleaseResources()
      Me.oFile = Nothing

      Try
        If Me.state.Headers Is Nothing = False Then
          For index As Integer = 0 To Me.state.Headers.Count - 1
            If Me.state.Headers(index).Details Is Nothing = False Then
              Me.state.Headers(index).Details.Clear()
              Me.state.Headers(index).Details = Nothing
            End If
          Next

          Me.state.Headers.Clear()
          Me.state.Headers = Nothing
        End If
      Catch ex As Exception

      End Try
      Me.state.TextEncoding = Nothing

      Try
        If Me.oFileCheck Is Nothing = False Then Me.oFileCheck.Dispose()
      Catch ex As Exception

      End Try
      Me.oFileCheck = Nothing
      ' Assigning Nothing to a structure resets it to default values, which leaves index 0 rather
      ' than -1 in both positions.
      Me.state.Selection = Nothing
    End Sub


    ''' <summary>
    ''' Also pushes the value to the current format object; the XML and INI objects only store it.
    ''' </summary>
    Public Property _Delimiter() As String
      Get
        Return Me.state.Delimiter
      End Get

      Set(ByVal value As String)
        If Me.state.Delimiter <> value Then
          Me.state.Delimiter = value
          Me.oFile.Delimiter = value
        End If
      End Set
    End Property


    ''' <summary>
    ''' Sets where name lookups start; negative values become 0. The value must not exceed the
    ''' section count, because SelectHeader passes it to FindIndex, which rejects a start beyond the
    ''' list. A matching cached selection is kept regardless.
    ''' </summary>
    Public Sub _HeaderSelect([Value] As Long)
      Me.state.HeaderStart = Math.Max(0, [Value])
    End Sub

    ''' <summary>
    ''' Makes name lookups start at the first section with this name, compared case-insensitively,
    ''' or at 0 when the name is empty or absent. Example: for sections [Main, Data, Main], 'main'
    ''' gives start 0, so reaching the second Main needs the numeric overload with 2.
    ''' </summary>
    Public Sub _HeaderSelect([Value] As String)
      Me.state.HeaderStart = 0

      If String.IsNullOrEmpty([Value]) = False Then
        Dim found As Integer = Me.state.Headers.FindIndex(Function(h) String.Compare(h.Name, [Value], True) = 0)
        If found >= 0 Then Me.state.HeaderStart = found
      End If
    End Sub


    ''' <summary>
    ''' Forces a re-read of the source now, discarding the sections in memory.
    ''' </summary>
    Public Sub _LoadFile()
      Me.state.Flags.Reload = True

      Me.LoadIfRequested()
    End Sub

    ''' <summary>
    ''' Runs only while Reload is set by _LoadFile or the watcher. When the file is missing, loaded
    ''' stays True and the empty state counts as a clean load. When the loader returns False
    ''' (nothing found or an error), the data stays cleared with Dirty still True from ClearData,
    ''' and the selection stays reset.
    ''' </summary>
    Private Sub LoadIfRequested()
      Dim loaded As Boolean = True

      If Me.state.Flags.Reload Then
        Me.state.Flags.Reload = False

        Me.ClearData()

        If (Me.oFile.IsFile = False AndAlso String.IsNullOrEmpty(Me.state.FileName) = False) OrElse modFile._Exist(Me.state.FileName) Then loaded = Me.oFile.Load(Me.state.FileName, Me.state.TextEncoding)

        If loaded Then
          Me.ResetSelection(ResetScope.All)
          Me.state.Selection.Dirty = False
        End If
      End If
    End Sub

    ''' <summary>
    ''' Empties all sections, marks them dirty and returns SaveIfDirty's result, which is True
    ''' without writing anything when the write mode defers saving.
    ''' </summary>
    Public Function _ClearAll() As Boolean
      Me.ClearData()
      Dim saved As Boolean = Me.SaveIfDirty()

      Return saved
    End Function

    ''' <summary>
    ''' Requires Headers to exist. Each section's key list is cleared and released before the
    ''' section list itself; the selection is reset and Dirty set because memory no longer matches
    ''' the source.
    ''' </summary>
    Private Sub ClearData()
      Me.state.HeaderStart = 0

      For index As Integer = 0 To Me.state.Headers.Count - 1
        Me.state.Headers(index).Details.Clear()
        Me.state.Headers(index).Details = Nothing
      Next

      Me.state.Headers.Clear()
      Me.state.Selection.Dirty = True
      Me.ResetSelection(ResetScope.All)
    End Sub

    ''' <summary>
    ''' Index -1 is the 'nothing selected' marker that every lookup and CurrentValue test for; a
    ''' scope outside the enum resets nothing.
    ''' </summary>
    Private Sub ResetSelection(ByVal scope As ResetScope)
      Dim resetHeader As Boolean, resetDetail As Boolean

      Select Case scope
        Case ResetScope.Detail
          resetDetail = True
        Case ResetScope.Header
          resetHeader = True
        Case ResetScope.All
          resetHeader = True
          resetDetail = True
        Case Else
      End Select

      With Me.state.Selection
        If resetHeader Then
          With .HeaderPos
            .Name = String.Empty
            .Index = -1
          End With
        End If

        If resetDetail Then
          With .DetailPos
            .Name = String.Empty
            .Index = -1
          End With
        End If
      End With
    End Sub


    ''' <summary>
    ''' Returns False when either name is empty or either lookup fails; otherwise it returns the
    ''' save result, which is True when the write mode defers saving. Only the first matching key in
    ''' the selected section is removed.
    ''' </summary>
    Public Function _DeleteDetail(ByVal Header As String, ByVal Detail As String) As Boolean
      Dim deleted As Boolean

      If String.IsNullOrEmpty(Header) = False AndAlso String.IsNullOrEmpty(Detail) = False Then
        Me.LoadIfRequested()
        Me.SelectHeader(Header)
        Me.SelectDetail(Detail)

        If Me.state.Selection.DetailPos.Index > -1 AndAlso Me.state.Selection.HeaderPos.Index > -1 Then
          With Me.state
            ' Removal shifts later keys down, so the cached key position is reset below.
            .Headers(.Selection.HeaderPos.Index).Details.RemoveAt(.Selection.DetailPos.Index)
          End With
          Me.state.Selection.Dirty = True
          Me.ResetSelection(ResetScope.Detail)
          deleted = Me.SaveIfDirty()
        End If
      End If

      Dim result As Boolean = deleted

      Return result
    End Function

    ''' <summary>
    ''' Removes the section found from HeaderStart onward, together with its keys; other sections
    ''' with the same name remain. Both positions are reset because every later index has shifted.
    ''' </summary>
    Public Function _DeleteHeader(ByVal Header As String) As Boolean
      Dim deleted As Boolean

      If String.IsNullOrEmpty(Header) = False Then
        Me.LoadIfRequested()
        Me.SelectHeader(Header)

        If Me.state.Selection.HeaderPos.Index > -1 Then
          Me.state.Headers(Me.state.Selection.HeaderPos.Index).Details.Clear()
          Me.state.Headers(Me.state.Selection.HeaderPos.Index).Details = Nothing
          Me.state.Headers.RemoveAt(Me.state.Selection.HeaderPos.Index)
          Me.state.Selection.Dirty = True
          Me.ResetSelection(ResetScope.All)
          deleted = Me.SaveIfDirty()
        End If
      End If

      Dim result As Boolean = deleted

      Return result
    End Function

    ''' <summary>
    ''' Bridge from the format object's ItemRead event. headerIndex is ByRef, so the section index
    ''' AddItem creates flows back to the loader, which passes it along with the section's next
    ''' item.
    ''' </summary>
    Private Sub oFile_ItemRead(ByVal header As String, ByVal key As String, ByVal value As String, ByRef headerIndex As Long, ByVal detailIndex As Long) Handles oFile.ItemRead
      Me.AddItem(header, key, value, headerIndex, detailIndex)
    End Sub

    ''' <summary>
    ''' A headerIndex below 0 appends a new section and returns its index through the ByRef
    ''' argument; a detailIndex below 0 appends an empty key entry. Example: INI lines '[Main]',
    ''' 'A=1', 'B=2' make the A call create section 0 and set the loader's headerIndex to 0, so B
    ''' lands in the same section. The key is trimmed; the value is kept as is.
    ''' </summary>
    Private Sub AddItem(ByVal header As String, ByVal key As String, ByVal value As String, ByRef headerIndex As Long, ByVal detailIndex As Long)
      If headerIndex < 0 Then
        Me.state.Headers.Add(New IConfigFile.HeaderItem(header))
        headerIndex = Me.state.Headers.Count - 1
      End If

      If detailIndex < 0 Then
        Me.state.Headers(CInt(headerIndex)).Details.Add(New IConfigFile.DetailItem())
        detailIndex = Me.state.Headers(CInt(headerIndex)).Details.Count - 1
      End If

      With Me.state.Headers(CInt(headerIndex)).Details(CInt(detailIndex))
        .Key = key.Trim()
        .Value = value
      End With
    End Sub

    ''' <summary>
    ''' Returns True when nothing is pending or the mode defers writing. Stage is Writing during the
    ''' save and Written afterwards, whether or not it succeeded, so the watcher handler ignores
    ''' events during the write and one event after it. For in-memory XML, Save writes the generated
    ''' text back into state.FileName through its ByRef target.
    ''' </summary>
    Private Function SaveIfDirty() As Boolean
      Dim saved As Boolean = True

      If Me.state.Selection.Dirty Then
        If Me.state.WhenWrite = EnumWhenWriteMode.WriteImmediately Then
          ' Cleared first so _Exception reflects only this save.
          _Exception = Nothing
          Me.state.Flags.Stage = SaveStage.Writing

          If Me.oFile.IsFile = False OrElse modFolder._Exist(modFile._GetFolder(Me.state.FileName)) Then
            saved = Me.oFile.Save(Me.state.FileName, Me.state.TextEncoding, Me.state.Headers)
          Else
            saved = False
          End If

          If saved Then Me.state.Selection.Dirty = False
          Me.state.Flags.Stage = SaveStage.Written
        End If
      End If

      Dim result As Boolean = saved

      Return result
    End Function

    ''' <summary>
    ''' Reuses the cached position when it is set, still in range and its name matches
    ''' case-insensitively. Otherwise it searches from HeaderStart and clears the key position,
    ''' which belonged to the old section. Example: for sections [Main, Data, Main] with HeaderStart
    ''' 1, 'MAIN' selects index 2.
    ''' </summary>
    Private Sub SelectHeader(ByVal headerName As String)
      If Me.state.Selection.HeaderPos.Index = -1 OrElse (Me.state.Selection.HeaderPos.Index >= Me.state.Headers.Count OrElse String.Compare(Me.state.Selection.HeaderPos.Name, headerName, True) <> 0) Then
        Me.state.Selection.DetailPos.Index = -1
        Me.state.Selection.DetailPos.Name = String.Empty

        Me.state.Selection.HeaderPos.Name = String.Empty
        Me.state.Selection.HeaderPos.Index = Me.state.Headers.FindIndex(CInt(Me.state.HeaderStart), Function(h) String.Compare(h.Name, headerName, True) = 0)
        If Me.state.Selection.HeaderPos.Index >= 0 Then
          Me.state.Selection.HeaderPos.Name = Me.state.Headers(CInt(Me.state.Selection.HeaderPos.Index)).Name
        End If
      End If
    End Sub

    ''' <summary>
    ''' Positional counterpart of SelectHeader; an index outside 0 to Count-1 leaves nothing
    ''' selected.
    ''' </summary>
    Private Sub SelectHeaderAt(ByVal index As Integer)
      If Me.state.Selection.HeaderPos.Index = -1 OrElse Me.state.Selection.HeaderPos.Index >= Me.state.Headers.Count OrElse Me.state.Selection.HeaderPos.Index <> index Then
        Me.state.Selection.DetailPos.Index = -1
        Me.state.Selection.DetailPos.Name = String.Empty
        Me.state.Selection.HeaderPos.Index = -1
        Me.state.Selection.HeaderPos.Name = String.Empty

        If index >= 0 AndAlso index < Me.state.Headers.Count Then
          Me.state.Selection.HeaderPos.Index = index
          Me.state.Selection.HeaderPos.Name = Me.state.Headers(index).Name
        End If
      End If
    End Sub

    ''' <summary>
    ''' Does nothing unless a section is selected, and finds the first matching key. Keys are
    ''' compared ordinal ignoring case, while section names use the culture-aware case-insensitive
    ''' compare.
    ''' </summary>
    Private Sub SelectDetail(ByVal detailName As String)
      If Me.state.Selection.HeaderPos.Index > -1 Then
        If Me.state.Selection.DetailPos.Index = -1 OrElse Me.state.Selection.DetailPos.Index >= Me.state.Headers(CInt(Me.state.Selection.HeaderPos.Index)).Details.Count OrElse String.Compare(Me.state.Selection.DetailPos.Name, detailName, True) <> 0 Then
          Me.state.Selection.DetailPos.Index = -1
          Me.state.Selection.DetailPos.Name = String.Empty

          With Me.state.Headers(CInt(Me.state.Selection.HeaderPos.Index))
            Me.state.Selection.DetailPos.Index = .Details.FindIndex(Function(d) String.Compare(d.Key, detailName, StringComparison.OrdinalIgnoreCase) = 0)
            If Me.state.Selection.DetailPos.Index >= 0 Then
              Me.state.Selection.DetailPos.Name = .Details(CInt(Me.state.Selection.DetailPos.Index)).Key
            End If
          End With
        End If
      End If
    End Sub

    ''' <summary>
    ''' An index outside the selected section's keys leaves no key selected.
    ''' </summary>
    Private Sub SelectDetailAt(ByVal index As Integer)
      If Me.state.Selection.HeaderPos.Index > -1 Then
        If Me.state.Selection.DetailPos.Index = -1 OrElse Me.state.Selection.DetailPos.Index >= Me.state.Headers(CInt(Me.state.Selection.HeaderPos.Index)).Details.Count OrElse Me.state.Selection.DetailPos.Index <> index Then
          Me.state.Selection.DetailPos.Index = -1
          Me.state.Selection.DetailPos.Name = String.Empty

          With Me.state.Headers(CInt(Me.state.Selection.HeaderPos.Index))
            If index >= 0 Then
              If index < .Details.Count Then
                Me.state.Selection.DetailPos.Index = index
                Me.state.Selection.DetailPos.Name = .Details(index).Key
              End If
            End If
          End With
        End If
      End If
    End Sub


    ''' <summary>
    ''' Returns String.Empty when the section or key is missing.
    ''' </summary>
    Public Function _Read([Header] As String, [Detail] As String) As String
      Dim result As String = Me._Read([Header], [Detail], String.Empty)

      Return result
    End Function


    ''' <summary>
    ''' Empty section or key names return DefaultValue without loading. A key that exists with an
    ''' empty value returns that value, not the default.
    ''' </summary>
    Public Function _Read([Header] As String, [Detail] As String, ByVal DefaultValue As String) As String
      Dim result As String
      If String.IsNullOrEmpty([Header]) = False AndAlso String.IsNullOrEmpty([Detail]) = False Then
        Me.LoadIfRequested()
        Me.SelectHeader([Header])
        Me.SelectDetail([Detail])

        result = Me.CurrentValue(DefaultValue)
      Else
        result = DefaultValue
      End If

      Return result
    End Function


    Public Function _Read(ByVal iHeader As Integer, ByVal Detail As String) As String
      Dim result As String = Me._Read(iHeader, Detail, String.Empty)

      Return result
    End Function


    ''' <summary>
    ''' The range check runs before LoadIfRequested, so it is made against the sections already in
    ''' memory.
    ''' </summary>
    Public Function _Read(ByVal iHeader As Integer, ByVal Detail As String, ByVal DefaultValue As String) As String
      Dim result As String
      If iHeader >= 0 AndAlso iHeader < Me.state.Headers.Count AndAlso String.IsNullOrEmpty(Detail) = False Then
        Me.LoadIfRequested()
        Me.SelectHeaderAt(iHeader)
        Me.SelectDetail(Detail)

        result = Me.CurrentValue(DefaultValue)
      Else
        result = DefaultValue
      End If

      Return result
    End Function

    ''' <summary>
    ''' Uses whatever both cached positions point at, so a header and a key selection must run
    ''' first.
    ''' </summary>
    Private Function CurrentValue(ByVal defaultValue As String) As String
      Dim result As String

      If Me.state.Selection.HeaderPos.Index > -1 AndAlso Me.state.Selection.DetailPos.Index > -1 Then
        result = Me.state.Headers(Me.state.Selection.HeaderPos.Index).Details(Me.state.Selection.DetailPos.Index).Value
      Else
        result = defaultValue
      End If

      Return result
    End Function

    ''' <summary>
    ''' Counts entries, so a section name that appears twice counts twice.
    ''' </summary>
    Public Function _MaxHeaders() As Integer
      Me.LoadIfRequested()

      Return Me.state.Headers.Count
    End Function


    ''' <summary>
    ''' Names in stored order, repeats included; ToArray gives the caller its own array, separate
    ''' from the internal list.
    ''' </summary>
    Public Function _ReadHeaders() As String()
      Dim names As New List(Of String)
      Me.LoadIfRequested()

      For index As Integer = 0 To Me.state.Headers.Count - 1
        names.Add(Me.state.Headers(index).Name)
      Next

      Dim result As String() = names.ToArray
      names.Clear() : names = Nothing

      Return result
    End Function

    ''' <summary>
    ''' Keys in stored order with their original case; an empty or unknown section name gives an
    ''' empty array.
    ''' </summary>
    Public Function _ReadDetails([Header] As String) As String()
      Dim keys As New List(Of String)

      If String.IsNullOrEmpty([Header]) = False Then
        Me.LoadIfRequested()
        Me.SelectHeader([Header])

        If Me.state.Selection.HeaderPos.Index > -1 Then
          With Me.state.Headers(Me.state.Selection.HeaderPos.Index)
            For index As Long = 0 To .Details.Count - 1
              keys.Add(.Details(index).Key)
            Next
          End With
        End If
      End If

      Dim result As String() = keys.ToArray
      keys.Clear() : keys = Nothing

      Return result
    End Function

    ''' <summary>
    ''' This overload upper-cases the returned keys.
    ''' </summary>
    Public Function _ReadDetails([Header] As String, ByRef vValue As String()) As String()
      Dim result As String() = Me.ReadDetailsCore([Header], True, vValue)

      Return result
    End Function
    Public Function _ReadDetails([Header] As String, ByRef vValue As String(), ByVal bUppercase As Boolean) As String()
      Dim result As String() = Me.ReadDetailsCore([Header], bUppercase, vValue)

      Return result
    End Function

    ''' <summary>
    ''' Keys and values come back as parallel arrays, so values(i) belongs to the i-th key.
    ''' Upper-casing uses ToUpper with the current culture and changes only the returned keys.
    ''' values is always assigned, and is empty when the section is not found.
    ''' </summary>
    Private Function ReadDetailsCore(ByVal headerName As String, ByVal upperCase As Boolean, ByRef values As String()) As String()
      Dim keys As New List(Of String)
      Dim items As New List(Of String)

      If String.IsNullOrEmpty(headerName) = False Then
        Me.LoadIfRequested()
        Me.SelectHeader(headerName)

        If Me.state.Selection.HeaderPos.Index > -1 Then
          With Me.state.Headers(Me.state.Selection.HeaderPos.Index)
            For index As Long = 0 To .Details.Count - 1
              If upperCase Then
                keys.Add(.Details(index).Key.ToUpper())
              Else
                keys.Add(.Details(index).Key)
              End If
              items.Add(.Details(index).Value)
            Next
          End With
        End If
      End If

      values = items.ToArray
      Dim result As String() = keys.ToArray
      items.Clear() : items = Nothing
      keys.Clear() : keys = Nothing

      Return result
    End Function

    ''' <summary>
    ''' An empty Value deletes the key and returns True whatever the delete did. Otherwise an
    ''' existing key is updated, a missing key is appended to the selected section, or a missing
    ''' section is created with the key. In each case the data is marked dirty and the save result
    ''' returned, so rewriting an equal value still writes. Empty section or key names return False.
    ''' </summary>
    Public Function _Write(ByVal Header As String, ByVal Detail As String, ByVal Value As String) As Boolean
      Dim headerIndex As Long
      Dim done As Boolean = False

      If String.IsNullOrEmpty(Header) = False Then
        If String.IsNullOrEmpty(Detail) = False Then
          If String.IsNullOrEmpty(Value) = False Then
            Me.LoadIfRequested()
            Me.SelectHeader(Header)
            Me.SelectDetail(Detail)

            If Me.state.Selection.HeaderPos.Index > -1 Then
              If Me.state.Selection.DetailPos.Index > -1 Then
                With Me.state.Headers(CInt(Me.state.Selection.HeaderPos.Index))
                  Try
                    ' The compare is case-sensitive, so a change of letter case counts as a new
                    ' value.
                    If String.Compare(.Details(CInt(Me.state.Selection.DetailPos.Index)).Value, Value) <> 0 Then
                      .Details(CInt(Me.state.Selection.DetailPos.Index)).Value = Value
                    End If
                    done = True
                  Catch ex As Exception

                  End Try
                End With
              End If

              ' Reached when the section exists but the key does not, or when the update above
              ' threw; the key is then appended as a new entry.
              If done = False Then
                headerIndex = Me.state.Selection.HeaderPos.Index
                Me.AddItem(Header, Detail, Value, headerIndex, -1)
                done = True
              End If
            End If

            If done = False Then
              headerIndex = -1
              Me.AddItem(Header, Detail, Value, headerIndex, -1)
              ' Points the cache at the new section, but its name stays empty, so the next
              ' SelectHeader searches again instead of trusting the cache.
              Me.state.Selection.HeaderPos.Index = Me.state.Headers.Count - 1
              done = True
            End If

            If done Then
              Me.state.Selection.Dirty = True
              done = Me.SaveIfDirty()
            End If
          Else
            Me._DeleteDetail(Header, Detail)
            done = True
          End If
        End If
      End If

      Dim result As Boolean = done

      Return result
    End Function

    ''' <summary>
    ''' While Writing, the event is this object's own save and is ignored. When Written, the first
    ''' event after a save only returns the stage to Idle. When Idle, Reload is set so the next
    ''' access re-reads, and _evFileChanged is raised with handler exceptions swallowed; no data is
    ''' read here.
    ''' </summary>
    Private Sub oFileCheck_evFileChanged(ByVal path As String, ByVal changeType As IO.WatcherChangeTypes, ByVal oldPath As String) Handles oFileCheck._evFileChanged
      Select Case Me.state.Flags.Stage
        Case SaveStage.Writing

        Case SaveStage.Written
          Me.state.Flags.Stage = SaveStage.Idle
        Case Else
          Me.state.Flags.Reload = True

          Try
            RaiseEvent _evFileChanged(changeType)
          Catch ex As Exception

          End Try
      End Select
    End Sub

    Private Enum ResetScope As Byte
      Header = 0
      Detail = 1
      All = 2
    End Enum

    ''' <summary>
    ''' The cycle runs Idle, Writing, Written, back to Idle, and the last step happens only in the
    ''' watcher handler, so without a watcher Stage stays Written.
    ''' </summary>
    Private Enum SaveStage
      Idle = 0
      Writing = 1
      Written = 2
    End Enum


    Partial Friend Interface IConfigFile
      ''' <summary>
      ''' Load raises this once per value read. Implementations pass -1 as headerIndex at each new
      ''' section and reuse the same variable for later items, so the handler's write-back groups
      ''' them.
      ''' </summary>
      Event ItemRead As ItemReadHandler
      Property Delimiter() As String
      Property IsFile() As Boolean
      Function Load(ByVal source As String, ByVal textEncoding As Encoding) As Boolean
      ''' <summary>
      ''' target is ByRef: the in-memory XML form returns the generated text through it.
      ''' </summary>
      Function Save(ByRef target As String, ByVal textEncoding As Encoding, ByVal headers As List(Of HeaderItem)) As Boolean

      ''' <summary>
      ''' Details is created together with the item, so a new section starts with an empty, usable
      ''' key list.
      ''' </summary>
      NotInheritable Class HeaderItem
        Public Name As String
        Public Details As New List(Of DetailItem)

        Public Sub New()
        End Sub

        Public Sub New(ByVal headerName As String)
          Me.Name = headerName
        End Sub
      End Class

      Partial NotInheritable Class DetailItem
        Public Key As String
        Public Value As String

        Public Sub New(ByVal keyName As String, ByVal keyValue As String)
          Me.Key = keyName
          Me.Value = keyValue
        End Sub
      End Class

      ''' <summary>
      ''' Only headerIndex is ByRef; detailIndex is always passed as -1 by the loaders, so every key
      ''' read becomes a new entry, duplicates included.
      ''' </summary>
      Delegate Sub ItemReadHandler(ByVal header As String, ByVal key As String, ByVal value As String, ByRef headerIndex As Long, ByVal detailIndex As Long)
    End Interface


    ''' <summary>
    ''' Each non-empty line becomes one section named from a running row counter, and each field
    ''' becomes a key named after the schema column at the same position.
    ''' </summary>
    Private NotInheritable Class CsvConfigFile
      Implements IConfigFile

      Private delimiterValue As String
      Private isFileValue As Boolean

      Public Event ItemRead As IConfigFile.ItemReadHandler Implements IConfigFile.ItemRead

      Public Property Delimiter() As String Implements IConfigFile.Delimiter
        Get
          Return Me.delimiterValue
        End Get
        Set(ByVal value As String)
          Me.delimiterValue = value
        End Set
      End Property

      Public Property IsFile() As Boolean Implements IConfigFile.IsFile
        Get
          Return Me.isFileValue
        End Get
        Set(ByVal value As Boolean)
          Me.isFileValue = value
        End Set
      End Property

      ''' <summary>
      ''' Column names come from a companion INI-style configuration: a CConfig whose name is built
      ''' from modFile._GetFolder(source), read in the section named by _GetFileName(source, True),
      ''' with details looked up by names built from 1, 2, 3 and so on. The first part of each value
      ''' becomes the next column, so list order is column order.
      ''' </summary>
      Private Sub ReadSchema(ByVal source As String, ByRef columns As List(Of String))
        Dim schema As New CConfig
        Dim values As String() = {}
        Dim names As String() = {}
        Dim parts As String() = {}

        ' Format before name, so the name setter sets IsFile on the INI object and then loads it.
        schema._FileType = EnumFileType.Windows
        schema._FileName = modFile._GetFolder(source) & ""

        Dim position As Integer, number As Integer
        Dim section As String = modFile._GetFileName(source, True)
        names = schema._ReadDetails(section, values)
        schema._FileName = String.Empty
        schema.Dispose()

        number = 0
        ' Stops at the first gap: entries 1, 2 and 4 yield two columns.
        Do
          number += 1
          position = Array.IndexOf(names, "" & CStr(number))
          If position < 0 Then Exit Do

          parts = Nothing
          parts = {}
          parts = Split(values(position), "", 2)
          columns.Add(parts(0))
        Loop

        names = Nothing
        values = Nothing
        parts = Nothing
        section = Nothing
      End Sub

      ''' <summary>
      ''' Turns CRLF into LF and splits lines on LF; empty lines are skipped without advancing the
      ''' row counter. Fields are split on the delimiter with no quoting; fields past the last
      ''' schema column are dropped, and a short line lacks the trailing keys. Returns True only if
      ''' a field was reported; an exception ends the load, and items already reported stay.
      ''' </summary>
      Public Function Load(ByVal source As String, ByVal textEncoding As Encoding) As Boolean Implements IConfigFile.Load
        Dim result As Boolean
        Dim found As Boolean = False
        Dim text As String = String.Empty
        Dim lineIndex, rowNumber As Long
        Dim header As String = String.Empty
        Dim headerIndex As Long = -1
        Dim fields As String() = {}
        Dim lines As String() = {}
        Dim columns As New List(Of String)

        Try
          Me.ReadSchema(source, columns)

          If modFile._ReadText(source, text, textEncoding) Then
            lines = Split(text.Replace(vbCrLf, vbLf), vbLf)
            text = String.Empty
            rowNumber = 0

            For lineIndex = 0 To lines.Length - 1
              If String.IsNullOrEmpty(lines(lineIndex)) = False Then
                fields = Nothing
                fields = Split(lines(lineIndex), Me.Delimiter)
                rowNumber += 1
                header = "" & CStr(rowNumber)
                ' Reset for each row, so the first field creates a new section and the rest follow
                ' it through the ByRef write-back.
                headerIndex = -1

                For column As Integer = 0 To fields.Length - 1
                  If column >= columns.Count Then Exit For

                  found = True
                  RaiseEvent ItemRead(header, columns(column), fields(column), headerIndex, -1)
                Next
              End If
            Next
          End If
        Catch ex As Exception

        End Try

        result = found
        fields = Nothing
        lines = Nothing
        columns.Clear()
        columns = Nothing
        header = Nothing

        Return result
      End Function

      ''' <summary>
      ''' Writes one line per named section in list order, with one field per schema column,
      ''' matching keys case-insensitively. Section names are not written, so reloading numbers the
      ''' rows afresh.
      ''' </summary>
      Public Function Save(ByRef target As String, ByVal textEncoding As Encoding, ByVal headers As List(Of IConfigFile.HeaderItem)) As Boolean Implements IConfigFile.Save
        Dim result As Boolean
        Dim headerIndex As Long
        Dim detailIndex, columnIndex As Integer
        Dim buffer As New StringBuilder
        Dim attempt As Integer
        Dim tries As Integer = 2
        Dim path As String
        Dim saved As Boolean
        Dim tempFolder As String
        Dim columns As New List(Of String)

        saved = False

        If String.IsNullOrEmpty(target) = False Then
          Me.ReadSchema(target, columns)
          tempFolder = modFolder._Name(modFolder.EnumFolder._TemporaryWeldaRix)
          path = target

          Try
            For headerIndex = 0 To headers.Count - 1
              If String.IsNullOrEmpty(headers(headerIndex).Name) = False Then
                For columnIndex = 0 To columns.Count - 1
                  ' When no key matches, the For loop leaves detailIndex equal to Details.Count,
                  ' which the check below turns into an empty field. Example: columns [Id, Name],
                  ' keys {Name=Bob} and delimiter '|' give '|Bob'.
                  For detailIndex = 0 To headers(headerIndex).Details.Count - 1
                    If String.Compare(columns(columnIndex), headers(headerIndex).Details(detailIndex).Key, True) = 0 Then Exit For
                  Next

                  If columnIndex > 0 Then buffer.Append(Me.Delimiter)
                  If detailIndex < headers(headerIndex).Details.Count Then
                    buffer.Append(headers(headerIndex).Details(detailIndex).Value)
                  End If
                Next

                buffer.AppendLine()
              End If
            Next
          Catch ex As Exception
            _Exception = ex
          End Try

          ' Up to two attempts. Success on the first sets attempt to tries, so the Case 2 step
          ' finds path equal to target and does nothing. A failed first write to a path with the
          ' \\?\ prefix redirects the second attempt to a file of the same name in the temporary
          ' folder, which is then copied over target and deleted; other paths retry in place. A
          ' failed temporary-folder creation ends the loop with saved False.
          For attempt = 1 To tries
            Try
              saved = modFile._WriteText(path, buffer.ToString, True, textEncoding)
              If saved Then attempt = tries
            Catch ex As Exception
              _Exception = ex
            End Try

            Select Case attempt
              Case 1
                If path.ToUpper.StartsWith("\\?\") Then
                  If modFolder._Create(tempFolder) = False Then Exit For
                  ' Plain concatenation, so the folder value must end with a path separator.
                  path = tempFolder & modFile._GetFileName(path, True)
                End If

              Case 2
                If saved AndAlso (String.Compare(path, target, True) <> 0) Then
                  If modFile._Copy(path, target, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
                    modFile._Delete(path) : _Exception = Nothing
                  Else
                    saved = False
                  End If
                End If
              Case Else
            End Select
          Next
        End If

        result = saved
        columns.Clear()
        columns = Nothing
        path = Nothing
        buffer.Clear() : buffer = Nothing

        Return result
      End Function
    End Class


    ''' <summary>
    ''' Reads and writes sections as elements with one child element per key, and can also read a
    ''' form where sections and keys are attributes. The source is a file path, or the XML text
    ''' itself when IsFile is False.
    ''' </summary>
    Private NotInheritable Class XmlConfigFile
      Implements IConfigFile

      ''' <summary>
      ''' Shape of the last loaded document; Save reuses it to decide on the wrapper element and its
      ''' name.
      ''' </summary>
      Private layout As XmlLayout
      Private delimiterValue As String
      Private isFileValue As Boolean

      Public Event ItemRead As IConfigFile.ItemReadHandler Implements IConfigFile.ItemRead

      Public Property Delimiter() As String Implements IConfigFile.Delimiter
        Get
          Return Me.delimiterValue
        End Get

        Set(ByVal value As String)
          Me.delimiterValue = value
        End Set
      End Property

      Public Property IsFile() As Boolean Implements IConfigFile.IsFile
        Get
          Return Me.isFileValue
        End Get

        Set(ByVal value As Boolean)
          Me.isFileValue = value
        End Set
      End Property

      ''' <summary>
      ''' ReadLayout runs first and chooses between the attribute reader and the element reader
      ''' below. With SingleRoot the document element is stepped over as a wrapper, so its children
      ''' are sections; otherwise the document element itself is the one section. Returns True once
      ''' a value or a closed section is seen; a parse error stops reading and keeps the items
      ''' reported so far.
      ''' </summary>
      Private Function Load(ByVal source As String, ByVal textEncoding As Encoding) As Boolean Implements IConfigFile.Load
        Dim found As Boolean, inValue As Boolean
        Dim result As Boolean
        Dim reader As XmlTextReader = Nothing
        Dim key As String = String.Empty
        Dim depth As Integer
        Dim header As String = String.Empty
        Dim headerIndex As Long = -1
        Dim nodeType As XmlNodeType
        Dim fileReader As StreamReader = Nothing
        Dim textReader As StringReader = Nothing

        Me.ReadLayout(source, textEncoding)

        If Me.layout.Root.UsesAttributes Then
          found = Me.LoadAttributes(source, textEncoding)
        Else
          Try
            If Me.IsFile Then
              fileReader = New StreamReader(source, textEncoding, True)
              reader = New XmlTextReader(fileReader)
            Else
              textReader = New StringReader(source)
              reader = New XmlTextReader(textReader)
            End If
            ' No external resources are resolved while reading.
            reader.XmlResolver = Nothing

            Try
              If Me.layout.Root.Kind = XmlRootKind.SingleRoot Then reader.MoveToContent()

              depth = -1
              ' depth counts open elements below the starting point: 0 is a section and 1 a key.
              ' Indentation arrives as Whitespace nodes, not Text, so it never becomes a value.
              Do While reader.Read = True
                nodeType = reader.NodeType

                Select Case nodeType
                  Case XmlNodeType.Element
                    ' An Element arriving while inValue is still set closes the open key first. An
                    ' empty key element such as <Size/> gives no EndElement: its level is undone
                    ' below, and it adds no item.
                    If inValue Then
                      inValue = False
                      depth -= 1
                      If depth = -1 Then
                        found = True
                        headerIndex = -1
                        header = String.Empty
                      End If
                      key = String.Empty
                    End If

                    depth += 1
                    If depth = 0 Then
                      header = reader.Name
                      headerIndex = -1
                    ElseIf depth = 1 Then
                      key = reader.Name
                      inValue = True
                    End If
                    If reader.IsEmptyElement AndAlso depth = 1 Then
                      inValue = False
                      depth -= 1
                    End If

                  Case XmlNodeType.Text, XmlNodeType.CDATA
                    If inValue Then
                      found = True
                      RaiseEvent ItemRead(header, key, reader.Value, headerIndex, -1)
                    End If

                  ' Closes a key or a section; depth -1 means a section ended, so the next element
                  ' starts a new section entry.
                  Case XmlNodeType.EndElement
                    inValue = False
                    depth -= 1
                    If depth = -1 Then
                      found = True
                      headerIndex = -1
                      header = String.Empty
                    End If
                    key = String.Empty
                End Select
              Loop
            Catch ex As Exception

            End Try
            reader.Close()
          Catch ex As Exception

          End Try

          Try
            If fileReader Is Nothing = False Then
              fileReader.Close()
              fileReader.Dispose()
            End If
            If textReader Is Nothing = False Then
              textReader.Close()
              textReader.Dispose()
            End If
          Catch ex As Exception

          End Try
        End If

        result = found
        header = Nothing
        key = Nothing
        reader = Nothing
        fileReader = Nothing
        textReader = Nothing

        Return result
      End Function

      ''' <summary>
      ''' Writes only the element form, whatever form was loaded. In file mode the document is
      ''' indented by three spaces; otherwise the XML is built in a string that replaces target.
      ''' </summary>
      Public Function Save(ByRef target As String, ByVal textEncoding As Encoding, ByVal headers As List(Of IConfigFile.HeaderItem)) As Boolean Implements IConfigFile.Save
        Dim result As Boolean
        Dim headerIndex As Long
        Dim attempt As Integer
        Dim tries As Integer = 2
        Dim path As String
        Dim saved As Boolean
        Dim tempFolder As String
        Dim fileWriter As XmlTextWriter = Nothing
        Dim textWriter As XmlWriter = Nothing
        Dim buffer As New StringBuilder
        Dim bufferWriter As StringWriter = Nothing

        saved = False

        If String.IsNullOrEmpty(target) = False Then
          tempFolder = modFolder._Name(modFolder.EnumFolder._TemporaryWeldaRix)

          ' The wrapper may not reuse the first section's name. Example:
          ' <Main><Size>3</Size></Main> loads with RootName 'Main'; once a second section Window
          ' exists, the wrapper is renamed, giving <Root><Main>…</Main><Window>…</Window></Root>.
          If String.IsNullOrEmpty(Me.layout.Root.RootName) Then
            Me.layout.Root.RootName = "Root"
          ElseIf headers.Count > 0 AndAlso String.Compare(headers(0).Name, Me.layout.Root.RootName, True) = 0 AndAlso String.Compare(headers(0).Name, "Root", True) <> 0 Then
            Me.layout.Root.RootName = "Root"
          End If

          path = target
          ' Same two-attempt scheme as the other formats; in-memory output skips the
          ' temporary-folder steps.
          For attempt = 1 To tries
            Try
              If Me.IsFile Then
                fileWriter = New XmlTextWriter(path, textEncoding)
                fileWriter.Formatting = Formatting.Indented
                fileWriter.Indentation = 3
                fileWriter.WriteStartDocument()

                ' A wrapper is written unless there is exactly one section and the loaded file had
                ' none: that single section becomes the document element itself.
                If headers.Count <> 1 OrElse Me.layout.Root.Kind = XmlRootKind.SingleRoot Then
                  fileWriter.WriteStartElement(Me.layout.Root.RootName)
                End If
                For headerIndex = 0 To headers.Count - 1
                  If String.IsNullOrEmpty(headers(headerIndex).Name) = False Then
                    fileWriter.WriteStartElement(headers(headerIndex).Name)
                    For detailIndex As Integer = 0 To headers(headerIndex).Details.Count - 1
                      fileWriter.WriteElementString(headers(headerIndex).Details(detailIndex).Key, headers(headerIndex).Details(detailIndex).Value)
                    Next
                    fileWriter.WriteEndElement()
                  End If
                Next

                If headers.Count <> 1 OrElse Me.layout.Root.Kind = XmlRootKind.SingleRoot Then
                  fileWriter.WriteEndElement()
                End If
                fileWriter.WriteEndDocument()

                fileWriter.Flush()
                fileWriter.Close()
              Else
                buffer.Clear()
                bufferWriter = New StringWriter(buffer)
                ' The writer fills buffer directly; target receives buffer's text after the
                ' attempt.
                textWriter = XmlWriter.Create(buffer)

                textWriter.WriteStartDocument()

                If headers.Count <> 1 OrElse Me.layout.Root.Kind = XmlRootKind.SingleRoot Then textWriter.WriteStartElement(Me.layout.Root.RootName)
                For headerIndex = 0 To headers.Count - 1
                  If String.IsNullOrEmpty(headers(headerIndex).Name) = False Then
                    textWriter.WriteStartElement(headers(headerIndex).Name)
                    For detailIndex As Integer = 0 To headers(headerIndex).Details.Count - 1
                      textWriter.WriteElementString(headers(headerIndex).Details(detailIndex).Key, headers(headerIndex).Details(detailIndex).Value)
                    Next
                    textWriter.WriteEndElement()
                  End If
                Next

                If headers.Count <> 1 OrElse Me.layout.Root.Kind = XmlRootKind.SingleRoot Then textWriter.WriteEndElement()
                textWriter.WriteEndDocument()

                textWriter.Flush()
                textWriter.Close()
              End If

              saved = True
              ' Ends the loop after this pass.
              attempt = tries
            Catch ex As Exception
              _Exception = ex
              If fileWriter IsNot Nothing Then fileWriter.Close()
            End Try
            fileWriter = Nothing : textWriter = Nothing

            If Me.IsFile Then
              Select Case attempt
                Case 1
                  If path.ToUpper.StartsWith("\\?\") Then
                    If modFolder._Create(tempFolder) = False Then Exit For
                    path = tempFolder & modFile._GetFileName(path, True)
                  End If

                Case 2
                  If saved AndAlso (String.Compare(path, target, True) <> 0) Then
                    If modFile._Copy(path, target, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
                      modFile._Delete(path) : _Exception = Nothing
                    Else
                      saved = False
                    End If
                  End If
                Case Else
              End Select
            Else
              ' Because target is ByRef, the caller's variable, which is state.FileName, now holds
              ' the written document.
              target = buffer.ToString

              Try
                If bufferWriter Is Nothing = False Then
                  bufferWriter.Close()
                  bufferWriter.Dispose()
                  bufferWriter = Nothing
                End If
              Catch ex As Exception
              End Try
            End If
          Next
        End If

        result = saved
        Try
          If bufferWriter Is Nothing = False Then
            bufferWriter.Close()
            bufferWriter.Dispose()
          End If
        Catch ex As Exception
        End Try
        buffer.Clear()
        path = String.Empty
        buffer = Nothing
        path = Nothing

        Return result
      End Function

      ''' <summary>
      ''' Scans only until the first decisive node, and RootName becomes the first element's name.
      ''' An element with attributes selects the attribute form, marked SingleRoot unless it is the
      ''' document element; otherwise the first text decides. Example:
      ''' &lt;Root&gt;&lt;Main&gt;&lt;Size&gt;3&lt;/Size&gt;&lt;/Main&gt;&lt;/Root&gt; reaches text
      ''' at depth 2, giving SingleRoot, while &lt;Main&gt;&lt;Size&gt;3&lt;/Size&gt;&lt;/Main&gt;
      ''' reaches it at depth 1 and leaves None. An unreadable source keeps the defaults.
      ''' </summary>
      Private Sub ReadLayout(ByVal source As String, ByVal textEncoding As Encoding)
        Dim reader As XmlTextReader = Nothing

        Dim isFirst As Boolean = True
        Dim name As String
        Dim depth As Integer
        Dim nodeType As XmlNodeType
        Dim fileReader As StreamReader = Nothing
        Dim textReader As StringReader = Nothing

        Me.layout.Root.RootName = "Root"
        Me.layout.Root.UsesAttributes = False
        Me.layout.Root.Kind = XmlRootKind.None

        Try
          If Me.IsFile Then
            fileReader = New StreamReader(source, textEncoding, True)
            reader = New XmlTextReader(fileReader)
          Else
            textReader = New StringReader(source)
            reader = New XmlTextReader(textReader)
          End If
          reader.XmlResolver = Nothing

          Try
            reader.WhitespaceHandling = WhitespaceHandling.None

            depth = -1
            Do While reader.Read = True
              nodeType = reader.NodeType

              Select Case nodeType
                Case XmlNodeType.Element
                  depth += 1

                  name = reader.Name
                  If isFirst AndAlso String.IsNullOrEmpty(name) = False Then
                    isFirst = False
                    Me.layout.Root.RootName = name
                  End If

                  If reader.HasAttributes Then
                    If depth > 0 Then Me.layout.Root.Kind = XmlRootKind.SingleRoot
                    Me.layout.Root.UsesAttributes = True
                    Exit Do
                  End If

                Case XmlNodeType.Text, XmlNodeType.CDATA
                  If depth > 1 Then Me.layout.Root.Kind = XmlRootKind.SingleRoot
                  Exit Do

                Case XmlNodeType.EndElement
                  depth -= 1
              End Select
            Loop
          Catch ex As Exception

          End Try
          reader.Close()
        Catch ex As Exception

        End Try

        Try
          If fileReader Is Nothing = False Then
            fileReader.Close()
            fileReader.Dispose()
          End If
          If textReader Is Nothing = False Then
            textReader.Close()
            textReader.Dispose()
          End If
        Catch ex As Exception

        End Try

        name = Nothing
        reader = Nothing
        fileReader = Nothing
        textReader = Nothing
      End Sub

      ''' <summary>
      ''' Example: &lt;Config&gt;&lt;Section name="Main"&gt;&lt;Item
      ''' Size="3"/&gt;&lt;/Section&gt;&lt;/Config&gt; passes over Config, names the section Main
      ''' from Section's attribute, and reports Size=3 from Item. Returns True once any
      ''' attribute-bearing element is seen.
      ''' </summary>
      Private Function LoadAttributes(ByVal source As String, ByVal textEncoding As Encoding) As Boolean
        Dim result As Boolean
        Dim header As String = String.Empty
        Dim reader As XmlTextReader = Nothing
        Dim level As Integer
        Dim found As Boolean
        Dim headerIndex As Long = -1
        Dim nodeType As Xml.XmlNodeType
        Dim isHeader As Boolean
        Dim fileReader As StreamReader = Nothing
        Dim textReader As StringReader = Nothing

        Try
          If Me.IsFile Then
            fileReader = New System.IO.StreamReader(source, textEncoding, True)
            reader = New XmlTextReader(fileReader)
          Else
            textReader = New System.IO.StringReader(source)
            reader = New XmlTextReader(textReader)
          End If
          reader.XmlResolver = Nothing

          Try
            Do While reader.Read = True
              nodeType = reader.NodeType

              Select Case nodeType
                Case XmlNodeType.Element
                  ' Elements without attributes do not change level, so a bare wrapper is passed
                  ' over.
                  If reader.HasAttributes = False Then Continue Do

                  found = True
                  level += 1

                  ' Level 1 is a section whose attribute value names it, the last attribute
                  ' winning if there are several; deeper elements report each attribute as a key
                  ' and value.
                  isHeader = level = 1
                  Do While reader.MoveToNextAttribute = True
                    If isHeader Then
                      header = reader.Value : headerIndex = -1
                    Else
                      RaiseEvent ItemRead(header, reader.Name, reader.Value, headerIndex, -1)
                    End If
                  Loop

                ' Any closing tag ends the current section. A section written as an empty element
                ' gives no closing tag, so the next attribute-bearing element is read as its item.
                Case XmlNodeType.EndElement
                  headerIndex = -1 : header = String.Empty
                  If level > 0 Then found = True
                  level = 0
              End Select
            Loop
          Catch ex As Exception

          End Try
          reader.Close()
        Catch ex As Exception

        End Try

        Try
          If fileReader Is Nothing = False Then
            fileReader.Close()
            fileReader.Dispose()
          End If
          If textReader Is Nothing = False Then
            textReader.Close()
            textReader.Dispose()
          End If
        Catch ex As Exception

        End Try

        result = found
        header = Nothing
        reader = Nothing
        fileReader = Nothing
        textReader = Nothing

        Return result
      End Function

      ''' <summary>
      ''' SingleRoot means the document element wraps the sections; None means the document element
      ''' is the only section.
      ''' </summary>
      Friend Enum XmlRootKind
        None = 0
        SingleRoot = 1
      End Enum

      Friend Structure XmlRootInfo
        Public RootName As String
        Public Kind As XmlRootKind
        Public UsesAttributes As Boolean
      End Structure

      Friend Structure XmlLayout
        Public Root As XmlRootInfo
      End Structure
    End Class


    ''' <summary>
    ''' Sections appear as '[name]' lines followed by 'key=value' lines.
    ''' </summary>
    Private NotInheritable Class IniConfigFile
      Implements IConfigFile

      Private delimiterValue As String
      Private isFileValue As Boolean

      Public Event ItemRead As IConfigFile.ItemReadHandler Implements IConfigFile.ItemRead

      Public Property Delimiter() As String Implements IConfigFile.Delimiter
        Get
          Return Me.delimiterValue
        End Get
        Set(ByVal value As String)
          Me.delimiterValue = value
        End Set
      End Property

      Public Property IsFile() As Boolean Implements IConfigFile.IsFile
        Get
          Return Me.isFileValue
        End Get
        Set(ByVal value As Boolean)
          Me.isFileValue = value
        End Set
      End Property

      ''' <summary>
      ''' Lines are trimmed only to recognise section headers. Key lines are split at the first '='
      ''' of the untrimmed line, so values keep their spaces and any later '=' signs, and AddItem
      ''' trims the key. Lines before the first section, lines without '=', and lines after an empty
      ''' '[]' are ignored, and no comment syntax is recognised.
      ''' </summary>
      Public Function Load(ByVal source As String, ByVal textEncoding As Encoding) As Boolean Implements IConfigFile.Load
        Dim result, found, inSection As Boolean
        Dim text As String = String.Empty
        Dim lineIndex As Long
        Dim section As String = String.Empty
        Dim headerIndex As Long = -1
        Dim parts As String() = {}
        Dim lines As String() = {}

        Try
          If modFile._ReadText(source, text, textEncoding) Then
            lines = Split(text.Replace(vbCrLf, vbLf), vbLf)
            text = String.Empty

            For lineIndex = 0 To lines.Length - 1
              If String.IsNullOrEmpty(lines(lineIndex)) = False Then
                text = lines(lineIndex).Trim
                If String.IsNullOrEmpty(text) = False Then
                  ' Every section line, even a repeated name, resets headerIndex and so opens a
                  ' new section entry.
                  If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                    section = String.Empty
                    inSection = False
                    headerIndex = -1

                    If text.Length > 2 Then section = text.Substring(1, text.Length - 2) : inSection = True
                  ElseIf inSection Then
                    parts = Nothing
                    parts = Split(lines(lineIndex), "=", 2)
                    If parts.Length >= 2 Then
                      found = True
                      RaiseEvent ItemRead(section, parts(0), parts(1), headerIndex, -1)
                    End If
                  End If
                End If
              End If
            Next
          End If
        Catch ex As Exception

        End Try

        result = found
        parts = Nothing
        lines = Nothing
        section = Nothing

        Return result
      End Function

      ''' <summary>
      ''' Example: section Main with Size=3 becomes '[Main]', 'Size=3' and a blank line. Sections
      ''' with empty names are skipped together with their keys.
      ''' </summary>
      Public Function Save(ByRef target As String, ByVal textEncoding As Encoding, ByVal headers As List(Of IConfigFile.HeaderItem)) As Boolean Implements IConfigFile.Save
        Dim result As Boolean
        Dim headerIndex As Long
        Dim buffer As New StringBuilder

        Dim attempt As Integer
        Dim tries As Integer = 2
        Dim path As String
        Dim saved As Boolean = False

        If String.IsNullOrEmpty(target) = False Then
          Dim tempFolder As String = modFolder._Name(modFolder.EnumFolder._TemporaryWeldaRix)

          path = target

          Try
            For headerIndex = 0 To headers.Count - 1
              If String.IsNullOrEmpty(headers(headerIndex).Name) = False Then
                buffer.AppendLine(("[") & headers(headerIndex).Name & ("]"))

                For detailIndex As Integer = 0 To headers(headerIndex).Details.Count - 1
                  buffer.AppendFormat(("{0}={1}"), headers(headerIndex).Details(detailIndex).Key, headers(headerIndex).Details(detailIndex).Value)
                  buffer.AppendLine()
                Next

                buffer.AppendLine()
              End If
            Next
          Catch ex As Exception
            _Exception = ex
          End Try

          ' Same two-attempt scheme as CsvConfigFile.Save, including the temporary-folder copy for
          ' \\?\ paths.
          For attempt = 1 To tries
            Try
              saved = modFile._WriteText(path, buffer.ToString, True, textEncoding)
              If saved Then attempt = tries
            Catch ex As Exception
              _Exception = ex
            End Try

            Select Case attempt
              Case 1
                If path.ToUpper.StartsWith("\\?\") Then
                  If modFolder._Create(tempFolder) = False Then Exit For
                  path = tempFolder & modFile._GetFileName(path, True)
                End If

              Case 2
                If saved AndAlso (String.Compare(path, target, True) <> 0) Then
                  If modFile._Copy(path, target, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
                    modFile._Delete(path) : _Exception = Nothing
                  Else
                    saved = False
                  End If
                End If
              Case Else
            End Select
          Next
        End If

        result = saved
        path = String.Empty
        path = Nothing
        buffer.Clear() : buffer = Nothing

        Return result
      End Function
    End Class

  End Class
End Namespace
