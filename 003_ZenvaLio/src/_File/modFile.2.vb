' Wraps common file operations so that slow or hanging file system calls can be bounded by a
' timeout in milliseconds, defaulting to 1500. Existence, version, size, timestamp and listing
' queries run on a worker thread that writes into a variable captured by a lambda; if Join runs
' out of time the result is reset to False, zero or empty and the thread is aborted. Operations
' report success as a Boolean or an empty value and keep the caught exception in the shared
' _Exception, which most of them clear before they start. Copy and move first remove the target
' through _Delete, which itself checks _Exist. Path splitting, placeholder expansion and raw reads
' and writes complete the module.
#Region "Option / Imports"
Option Explicit On

Imports ZenvaLio._Error.modError
Imports ZenvaLio._Folder.modFolder

Imports System.IO
Imports System.Text
#End Region

Namespace _File
    ''' <summary>
    ''' Every member is shared module state, so _Exception is overwritten by whichever call ran
    ''' last, including the nested _Exist, _Delete and size calls.
    ''' </summary>
    Public Module modFile
#Region "Enum EnumFileDateTime"
        ''' <summary>
        ''' Each member selects one of the six System.IO.File timestamp getters in
        ''' _CurrentThread_GetInfo; the UTC members return UTC times, the others local times.
        ''' </summary>
        Public Enum EnumFileDateTime
            CreationTime = 0 'Date/Time the file or directory was created.
            LastWriteTime = 1 'Date/Time the file or directory was last written to.
            LastAccessTime = 2 'Date/Time the file or directory was last accessed.
            CreationTimeUTC = 3
            LastWriteTimeUTC = 4
            LastAccessTimeUTC = 5
        End Enum
#End Region

#Region "_Version"
        Public Function _Version(ByVal File As String) As String
            ' Uses the default 1500 ms wait, both for the existence check and for the version
            ' read.
            Return _Version(File, 1500)
        End Function
        ''' <summary>
        ''' Two waits can add up: _Exist may take up to Timeout, and the version read may take up to
        ''' Timeout again, so 1500 ms allows up to 3000 ms in all. A missing file returns an empty
        ''' string.
        ''' </summary>
        Public Function _Version(ByVal File As String, ByVal Timeout As Long) As String
            Dim oVersion As String = String.Empty

            Dim oThread As Threading.Thread = Nothing

            If _Exist(File, Timeout) = True Then
                If Timeout > 0 Then
                    ' The lambda hoists oVersion into a closure, so the ByRef write in the worker
                    ' reaches the same variable this method reads afterwards.
                    oThread = New Threading.Thread(Sub() _CurrentThread_GetVersion(File, oVersion))
                    oThread.Start()

                    ' CInt throws OverflowException for a Timeout beyond the Integer range, and
                    ' nothing here catches it.
                    If oThread.Join(CInt(Timeout)) = False Then
                        ' On timeout the result is cleared before Abort, so a late write from the
                        ' worker cannot be mistaken for a completed read.
                        oVersion = String.Empty

                        oThread.Abort()
                    End If

                    oThread = Nothing
                Else
                    ' A Timeout of zero or less reads on the calling thread with no bound.
                    _CurrentThread_GetVersion(File, oVersion)
                End If
            End If

            _Version = oVersion
            oVersion = Nothing
        End Function
        Private Sub _CurrentThread_GetVersion(ByVal sFile As String, ByRef oVersion As String)
            Try
                ' Any failure, such as a file without version information or access denied, ends
                ' up as an empty string.
                oVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(sFile).ProductVersion
            Catch ex As Exception
                oVersion = String.Empty
            End Try
        End Sub
#End Region
#Region "_Exist"
        Public Function _Exist(ByVal File As String) As Boolean
            Return _Exist(File, 1500)
        End Function
        ''' <summary>
        ''' The result starts as True. The worker replaces it with the real answer, and a timeout
        ''' replaces it with False, so a hanging network path counts as missing.
        ''' </summary>
        Public Function _Exist(ByVal File As String, ByVal Timeout As Long) As Boolean
            Dim oBoolean As Boolean = True

            Dim oThread As Threading.Thread = Nothing

            If Timeout > 0 Then
                Try
                    ' oBoolean is captured by the lambda, so the ByRef assignment in
                    ' _CurrentThread_Exist updates the value returned at the end.
                    oThread = New Threading.Thread(Sub() _CurrentThread_Exist(File, oBoolean))
                    oThread.Start()

                    If oThread.Join(CInt(Timeout)) = False Then
                        oBoolean = False

                        oThread.Abort()
                    End If
                Catch ex As Exception
                End Try
                oThread = Nothing
            Else
                ' With Timeout zero or less the check runs on the caller's thread and can block
                ' for as long as the file system takes.
                _CurrentThread_Exist(File, oBoolean)
            End If

            _Exist = oBoolean
        End Function
        Private Sub _CurrentThread_Exist(sFile As String, ByRef oBoolean As Boolean)
            Try
                ' FileExists returns False for a folder path, so only files pass.
                oBoolean = My.Computer.FileSystem.FileExists(sFile)
            Catch ex As Exception
                oBoolean = False
            End Try
        End Sub
#End Region
#Region "_Size"
        Public Function _Size(ByVal File As String) As Long
            Return _Size(File, 1500)
        End Function
        ''' <summary>
        ''' A missing file or a timed-out check returns 0. The same TimeOut applies again to the
        ''' size read, so the total wait can reach twice TimeOut.
        ''' </summary>
        Public Function _Size(ByVal File As String, ByVal TimeOut As Long) As Long
            _Size = 0

            If _Exist(File, TimeOut) = True Then
                'Die Datei existiert
                _Size = _CurrentThread_Size(File, TimeOut)
            End If
        End Function
        ''' <summary>
        ''' Shared by _Size, _DateTime_Size and _ReadBytes. A Timeout of 0, as used by _ReadBytes,
        ''' reads directly on the current thread.
        ''' </summary>
        Private Function _CurrentThread_Size(ByVal sFile As String, ByVal lTimeout As Long) As Long
            Dim oSize As Long = 0

            Dim thdThread As Threading.Thread = Nothing

            ' Cleared first so that after the call _Exception holds only a GetFileInfo failure
            ' from this read.
            _Exception = Nothing

            If lTimeout > 0 Then
                'Timeout One Thread
                thdThread = New Threading.Thread(Sub() _CurrentThread_GetSize(sFile, oSize))
                thdThread.Start()

                ' On timeout the size falls back to 0, the same value a failed read leaves, so the
                ' two cases cannot be told apart from the result alone.
                If thdThread.Join(CInt(lTimeout)) = False Then
                    oSize = 0
                    thdThread.Abort()
                End If

                thdThread = Nothing
            Else
                'Non Timeout Current Thread
                _CurrentThread_GetSize(sFile, oSize)
            End If

            _CurrentThread_Size = oSize
        End Function
        Private Sub _CurrentThread_GetSize(sFile As String, ByRef oSize As Long)
            Try
                ' On failure oSize keeps its starting value of 0 and the exception is kept for the
                ' caller.
                oSize = My.Computer.FileSystem.GetFileInfo(sFile).Length
            Catch ex As Exception
                _Exception = ex
            End Try
        End Sub
#End Region
#Region "_Run"
        ''' <summary>
        ''' Returns True only when the process runs to the end with exit code 0. A start failure,
        ''' such as an unknown file, or a nonzero exit code gives False. WaitForExit has no timeout
        ''' and blocks until the process ends.
        ''' </summary>
        Public Function _RunAndWait(ByVal Filename As String, ByVal Arguments As String, Optional ByVal iWindowStyle As ProcessWindowStyle = ProcessWindowStyle.Normal) As Boolean
            Dim oProcess As Process = Nothing
            _RunAndWait = False

            Try
                oProcess = New Process
                With oProcess
                    .StartInfo.FileName = Filename
                    .StartInfo.Arguments = Arguments
                    .StartInfo.WindowStyle = iWindowStyle
                    .Start()
                    .WaitForExit()

                    ' ExitCode is read before Close because Close releases the process
                    ' information, and ExitCode is no longer available after that.
                    Dim iError As Integer = .ExitCode
                    .Close()

                    _RunAndWait = (iError = 0)
                End With
            Catch ex As Exception
            End Try

            Try
                If oProcess IsNot Nothing Then oProcess.Dispose()
            Catch ex As Exception
            End Try
            oProcess = Nothing
        End Function
        ''' <summary>
        ''' Returns True once Start succeeds; Close only releases this component's handle and leaves
        ''' the started process running.
        ''' </summary>
        Public Function _Run(ByVal Filename As String, ByVal Arguments As String, Optional ByVal iWindowStyle As ProcessWindowStyle = ProcessWindowStyle.Normal) As Boolean
            Dim oProcess As Process = Nothing
            _Run = False

            Try
                oProcess = New Process
                With oProcess
                    .StartInfo.FileName = Filename
                    .StartInfo.Arguments = Arguments
                    .StartInfo.WindowStyle = iWindowStyle
                    .Start()
                    .Close()

                    _Run = True
                End With
            Catch ex As Exception
            End Try

            Try
                If oProcess IsNot Nothing Then oProcess.Dispose()
            Catch ex As Exception
            End Try
            oProcess = Nothing
        End Function
#End Region

#Region "_GetExtension / _GetFolder/ _GetFileName / _GetFolderFileName"
        ''' <summary>
        ''' Returns an empty string for null, empty or extension-less input, and for any exception,
        ''' which is swallowed.
        ''' </summary>
        Public Function _GetExtension(ByVal File As String) As String
            _GetExtension = String.Empty

            If String.IsNullOrEmpty(File) = False Then
                Try
                    ' When the path has a separator, everything from the last dot of the file name is
                    ' returned, dot included. For example, "C:\x\a.txt" gives ".txt".
                    If (File.IndexOf("\") >= 0) OrElse (File.IndexOf("/") >= 0) Then
                        'Win Version ignores Dots in Path
                        Dim iPos As Integer = File.LastIndexOf(".")

                        ' Guards against dots in folder names: for "C:\x.d\readme" the last dot is
                        ' at 4 and the last separator at 6, so no extension is returned.
                        If iPos > File.LastIndexOfAny(New Char() {"\"c, "/"c}) Then
                            Dim sRight As String = File.Substring(iPos)

                            _GetExtension = sRight
                        End If
                    Else
                        ' Names without a separator go to Path.GetExtension, so "a.txt" gives
                        ' ".txt" and "a" gives an empty string.
                        _GetExtension = Path.GetExtension(File)
                    End If
                Catch ex As Exception
                End Try
            End If
        End Function
        ''' <summary>
        ''' Returns the folder part of a path, passed through _BackslashAdd. Null, empty or failing
        ''' input gives an empty string.
        ''' </summary>
        Public Function _GetFolder(ByVal File As String) As String
            _GetFolder = String.Empty

            If String.IsNullOrEmpty(File) = False Then
                Try
                    ' Either separator selects this branch, but only the backslash is searched
                    ' below, so a path with forward slashes only, such as "x/a.txt", gives an
                    ' empty string.
                    If (File.IndexOf("\") >= 0) OrElse (File.IndexOf("/") >= 0) Then
                        'Win Version ignores Dots in Path
                        Dim iPos As Integer = File.LastIndexOf("\")

                        ' A backslash at position 0, as in "\a.txt", also gives an empty string.
                        ' For "C:\x\a.txt" iPos is 4 and the folder part is "C:\x".
                        If iPos > 0 Then
                            Dim sLeft As String = File.Substring(0, iPos)

                            _GetFolder = _BackslashAdd(sLeft)
                        End If
                    Else
                        ' Without a separator, GetDirectoryName of a bare name like "a.txt" yields
                        ' an empty string, which is then handed to _BackslashAdd.
                        _GetFolder = _BackslashAdd(Path.GetDirectoryName(File))
                    End If
                Catch ex As Exception
                End Try
            End If
        End Function
        ''' <summary>
        ''' Returns the last backslash segment, with or without its extension. For example,
        ''' "C:\x\a.b.txt" with bWithExtension False gives "a.b", because only the part after the
        ''' last dot is dropped.
        ''' </summary>
        Public Function _GetFileName(ByVal File As String, Optional ByVal bWithExtension As Boolean = True) As String
            _GetFileName = String.Empty

            If String.IsNullOrEmpty(File) = False Then
                Try
                    If (File.IndexOf("\") >= 0) OrElse (File.IndexOf("/") >= 0) Then
                        'Win Version ignores Dots in Path
                        Dim iPos As Integer = File.LastIndexOf("\")

                        ' If only forward slashes are present, iPos is -1 and the whole input is
                        ' kept as the name.
                        If iPos >= 0 Then
                            Dim sRight As String = File.Substring(iPos + 1)

                            File = sRight
                        End If

                        If bWithExtension = True Then
                            _GetFileName = File
                        Else
                            iPos = File.LastIndexOf(".")

                            If iPos > 0 Then
                                File = File.Substring(0, iPos)
                            ElseIf iPos = 0 Then
                                File = String.Empty
                            End If

                            _GetFileName = File
                        End If
                    Else
                        If bWithExtension = True Then
                            _GetFileName = Path.GetFileName(File)
                        Else
                            _GetFileName = Path.GetFileNameWithoutExtension(File)
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End Function
        ''' <summary>
        ''' Joins the folder (via _GetFolder) with the name minus its extension. For "C:\x\a.txt"
        ''' the result is whatever _GetFolder returns followed by "a".
        ''' </summary>
        Public Function _GetFolderFileName(ByVal File As String) As String
            Return _GetFolder(File) & _GetFileName(File, False)
        End Function
#End Region

#Region "_Move / _MoveWithProgressbar"
        ''' <summary>
        ''' Moves a file to a new location in the file system.
        ''' </summary>
        Public Function _Move(ByVal Source As String, ByVal Target As String) As Boolean
            Return _Move(Source, Target, 1500)
        End Function
        ''' <summary>
        ''' TimeOut bounds the existence checks of both source and target. The result of _Delete is
        ''' ignored: if the old target could not be removed, MoveFile fails and that exception ends
        ''' up in _Exception.
        ''' </summary>
        Public Function _Move(ByVal Source As String, ByVal Target As String, ByVal TimeOut As Long) As Boolean
            _Move = False

            ' MoveFile does not overwrite, so an existing target is removed first, once the source
            ' is found. A missing source returns False with _Exception left as it was.
            If _Exist(Source, TimeOut) = True Then
                Call _Delete(Target, TimeOut)
                ' Clears whatever _Delete may have stored, so that _Exception afterwards reflects
                ' only the move itself.
                _Exception = Nothing
                Try
                    Call My.Computer.FileSystem.MoveFile(Source, Target)
                    Return True
                Catch ex As Exception
                    _Exception = ex
                    Return False
                End Try
            End If
        End Function
        ''' <summary>
        ''' Moves a file to a new location in the file system.
        ''' </summary>
        Public Function _MoveWithProgressBar(ByVal Source As String, ByVal Target As String, ByVal showUI As Microsoft.VisualBasic.FileIO.UIOption, ByVal onUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption) As Boolean
            Return _MoveWithProgressBar(Source, Target, 1500, showUI, onUserCancel)
        End Function
        ''' <summary>
        ''' Unlike _Move, the target is deleted before the source is checked, so a missing source
        ''' still removes an existing target and returns False.
        ''' </summary>
        Public Function _MoveWithProgressBar(ByVal Source As String, ByVal Target As String, ByVal TimeOut As Long, ByVal showUI As Microsoft.VisualBasic.FileIO.UIOption, ByVal onUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption) As Boolean
            _MoveWithProgressBar = False

            Call _Delete(Target, TimeOut)

            If _Exist(Source, TimeOut) = True Then
                _Exception = Nothing
                Try
                    ' With the UI options a user cancel is handled as onUserCancel specifies;
                    ' ThrowException lands in the catch below and returns False.
                    Call My.Computer.FileSystem.MoveFile(Source, Target, showUI, onUserCancel)
                    Return True
                Catch ex As Exception
                    _Exception = ex
                    Return False
                End Try
            End If
        End Function
#End Region
#Region "_List / _ListWithSubFolder"
        ''' <summary>
        ''' File combines a folder and a search pattern, for example "C:\logs\*.txt". The default
        ''' timeout 0 lists on the calling thread.
        ''' </summary>
        Public Sub _List(ByVal File As String, ByRef vArray() As String)
            Call _List(File, vArray, 0)
        End Sub
        Public Sub _List(ByVal File As String, ByRef vArray() As String, ByVal TimeOut As Long)
            Call _CurrentThread_List(File, vArray, TimeOut, False)
        End Sub
        Public Sub _ListWithSubFolder(ByVal File As String, ByRef vArray() As String)
            Call _ListWithSubFolder(File, vArray, 0)
        End Sub
        ''' <summary>
        ''' Same as _List but also searches every subfolder below the folder part of File.
        ''' </summary>
        Public Sub _ListWithSubFolder(ByVal File As String, ByRef vArray() As String, ByVal TimeOut As Long)
            Call _CurrentThread_List(File, vArray, TimeOut, True)
        End Sub
        ''' <summary>
        ''' Splits File into the folder (_GetFolder) and the pattern (_GetFileName) for
        ''' Directory.GetFiles. Errors such as a missing folder or denied access are swallowed and
        ''' leave oList unchanged.
        ''' </summary>
        Private Sub _CurrentThread_List_GetItems(ByVal File As String, ByVal bWithSubFolder As Boolean, ByRef oList As List(Of String))
            Dim vArray() As String = New String() {}

            Try
                If bWithSubFolder = True Then
                    vArray = Directory.GetFiles(_GetFolder(File), _GetFileName(File), SearchOption.AllDirectories)
                Else
                    vArray = Directory.GetFiles(_GetFolder(File), _GetFileName(File), SearchOption.TopDirectoryOnly)
                End If

                ' Items are added in one AddRange after GetFiles has returned, so the list gets
                ' either every match or nothing.
                oList.AddRange(vArray)
            Catch ex As Exception
            End Try

            vArray = Nothing
        End Sub
        ''' <summary>
        ''' vArray is always replaced with a new empty array first, so callers get an empty array
        ''' rather than Nothing for empty input, no matches, errors or a timeout.
        ''' </summary>
        Private Sub _CurrentThread_List(ByVal File As String, ByRef vArray() As String, ByVal lTimeout As Long, ByVal bWithSubFolder As Boolean)
            Dim oThread As Threading.Thread = Nothing

            Dim oList As New List(Of String)

            Erase vArray
            vArray = Nothing
            vArray = New String() {}

            _Exception = Nothing

            If String.IsNullOrEmpty(File) = False Then
                If lTimeout > 0 Then
                    'Timeout One Thread
                    Dim oWorkList As List(Of String) = oList
                    oThread = New Threading.Thread(Sub() _CurrentThread_List_GetItems(File, bWithSubFolder, oWorkList))
                    oThread.Start()

                    If oThread.Join(CInt(lTimeout)) = False Then
                        oList = New List(Of String)

                        oThread.Abort()
                    End If

                    oThread = Nothing
                Else
                    'Non Timeout Current Thread
                    _CurrentThread_List_GetItems(File, bWithSubFolder, oList)
                End If

                ' ToArray runs only when something was found; otherwise the empty array set at the
                ' start is kept.
                If oList.Count > 0 Then
                    vArray = oList.ToArray
                End If
            End If

            oList.Clear()
            oList = Nothing
        End Sub
#End Region
#Region "_Datetime / _DateTime_Size"
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String)
            _DateTime_Size(File, Size, DateTime, EnumFileDateTime.LastWriteTimeUTC, 1500)
        End Sub
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String, ByVal TimeOut As Long)
            _DateTime_Size(File, Size, DateTime, EnumFileDateTime.LastWriteTimeUTC, TimeOut)
        End Sub
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String, ByVal Type As EnumFileDateTime)
            _DateTime_Size(File, Size, DateTime, Type, 1500)
        End Sub
        ''' <summary>
        ''' The String result has the form "yyyy.MM.dd HH:mm:ss". TimeOut is applied separately to
        ''' the existence, size and timestamp reads, so the default 1500 ms can add up to 4500 ms. A
        ''' missing file gives 0 and an empty string.
        ''' </summary>
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String, ByVal Type As EnumFileDateTime, ByVal TimeOut As Long)
            Dim dTime As Date = Date.MinValue

            If _Exist(File, TimeOut) = True Then
                Size = _CurrentThread_Size(File, TimeOut)
                ' dTime is only a slot for the Date output here; the caller receives only the
                ' formatted text.
                DateTime = _CurrentThread_GetFileDateTime(File, Type, dTime, TimeOut)
            Else
                Size = 0
                DateTime = String.Empty
            End If

            dTime = Date.MinValue
        End Sub

        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date)
            _DateTime_Size(File, Size, dDateTime, EnumFileDateTime.LastWriteTimeUTC, 1500)
        End Sub
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date, ByVal TimeOut As Long)
            _DateTime_Size(File, Size, dDateTime, EnumFileDateTime.LastWriteTimeUTC, TimeOut)
        End Sub
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date, ByVal Type As EnumFileDateTime)
            _DateTime_Size(File, Size, dDateTime, Type, 1500)
        End Sub
        ''' <summary>
        ''' The existence check here calls _Exist(File), which always uses 1500 ms whatever TimeOut
        ''' is; TimeOut applies only to the size and timestamp reads. A missing file gives 0 and
        ''' Date.MinValue.
        ''' </summary>
        Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date, ByVal Type As EnumFileDateTime, ByVal TimeOut As Long)
            If _Exist(File) = True Then
                Size = _CurrentThread_Size(File, TimeOut)
                _CurrentThread_GetFileDateTime(File, Type, dDateTime, TimeOut)
            Else
                Size = 0
                dDateTime = Date.MinValue
            End If
        End Sub

        Public Function _DateTime(ByVal File As String) As String
            Return _DateTime(File, EnumFileDateTime.LastWriteTimeUTC, 1500)
        End Function
        Public Function _DateTime(ByVal File As String, ByVal TimeOut As Long) As String
            Return _DateTime(File, EnumFileDateTime.LastWriteTimeUTC, TimeOut)
        End Function
        Public Function _DateTime(ByVal File As String, ByVal Type As EnumFileDateTime) As String
            Return _DateTime(File, Type, 1500)
        End Function
        ''' <summary>
        ''' Returns the formatted timestamp, or an empty string when the file is missing, the read
        ''' times out or fails.
        ''' </summary>
        Public Function _DateTime(ByVal File As String, ByVal Type As EnumFileDateTime, ByVal TimeOut As Long) As String
            _DateTime = String.Empty
            Dim dTime As Date = Date.MinValue

            If _Exist(File, TimeOut) = True Then
                _DateTime = _CurrentThread_GetFileDateTime(File, Type, dTime, TimeOut)
            End If

            dTime = Date.MinValue
        End Function
        ''' <summary>
        ''' The lambda cannot use the ByRef parameter dDateTime, because VB does not allow ByRef
        ''' parameters inside lambdas. The date therefore travels in a one-element List(Of Date),
        ''' which both threads reference, and is copied back into dDateTime at the end.
        ''' </summary>
        Private Function _CurrentThread_GetFileDateTime(ByVal sFile As String, ByVal Type As EnumFileDateTime, ByRef dDateTime As Date, ByVal TimeOut As Long) As String
            Dim oDateTime As String = String.Empty

            Dim thdThread As Threading.Thread = Nothing

            Dim oList As New List(Of Date)
            oList.Add(dDateTime)

            If TimeOut > 0 Then
                'Timeout One Thread
                thdThread = New Threading.Thread(Sub() _CurrentThread_GetInfo(sFile, Type, oList, oDateTime))
                thdThread.Start()

                ' On timeout both outputs are reset: the text becomes empty and the date becomes
                ' Date.MinValue.
                If thdThread.Join(CInt(TimeOut)) = False Then
                    oDateTime = String.Empty
                    oList(0) = Date.MinValue
                    thdThread.Abort()
                End If

                thdThread = Nothing
            Else
                'Non Timeout Current Thread
                _CurrentThread_GetInfo(sFile, Type, oList, oDateTime)
            End If

            ' Copied back on every path, so dDateTime ends up as either the read value, its
            ' starting value (if the read threw), or MinValue (on timeout).
            dDateTime = oList(0)
            _CurrentThread_GetFileDateTime = oDateTime

            oList.Clear()
            oList = Nothing

            oDateTime = Nothing
        End Function
        ''' <summary>
        ''' Writes the date into oList(0) and its text into oInfo. If the getter throws, oList(0)
        ''' keeps what it held and oInfo becomes an empty string.
        ''' </summary>
        Private Sub _CurrentThread_GetInfo(ByVal File As String, Type As EnumFileDateTime, ByRef oList As List(Of Date), ByRef oInfo As String)
            Dim sbInfo As New System.Text.StringBuilder
            Dim dDateTime As Date = Date.MinValue

            Try
                ' A Type outside the six members matches no Case and leaves Date.MinValue, which
                ' is still stored and formatted.
                Select Case Type
                    Case EnumFileDateTime.CreationTime
                        dDateTime = System.IO.File.GetCreationTime(File)
                    Case EnumFileDateTime.LastWriteTime
                        dDateTime = System.IO.File.GetLastWriteTime(File)
                    Case EnumFileDateTime.LastAccessTime
                        dDateTime = System.IO.File.GetLastAccessTime(File)
                    Case EnumFileDateTime.CreationTimeUTC
                        dDateTime = System.IO.File.GetCreationTimeUtc(File)
                    Case EnumFileDateTime.LastWriteTimeUTC
                        dDateTime = System.IO.File.GetLastWriteTimeUtc(File)
                    Case EnumFileDateTime.LastAccessTimeUTC
                        dDateTime = System.IO.File.GetLastAccessTimeUtc(File)
                End Select

                oList(0) = dDateTime
                ' The date uses literal dots. The ":" in the time pattern is the current culture's
                ' time separator, so the text depends on the culture.
                sbInfo.AppendFormat("{0} {1}", dDateTime.ToString("yyyy.MM.dd"), dDateTime.ToString("HH:mm:ss"))
            Catch ex As Exception
            End Try

            oInfo = sbInfo.ToString
            sbInfo.Clear()
            sbInfo = Nothing

            dDateTime = Date.MinValue
        End Sub
#End Region

#Region "_Delete"
        Public Function _Delete(ByVal File As String) As Boolean
            Return _Delete(File, 1500)
        End Function
        ''' <summary>
        ''' Returns True both when the file is gone afterwards and when it never existed. Only a
        ''' failing DeleteFile gives False, with the exception in _Exception. A missing file leaves
        ''' _Exception as it was.
        ''' </summary>
        Public Function _Delete(ByVal File As String, ByVal TimeOut As Long) As Boolean
            _Delete = True

            If _Exist(File, TimeOut) = True Then
                _Exception = Nothing
                Try
                    Call My.Computer.FileSystem.DeleteFile(File)
                Catch ex As Exception
                    Dim bReturn As Boolean = False

                    _Exception = ex
                    Return bReturn
                End Try
            End If
        End Function
#End Region

#Region "_CustomizeParametrics"
        Public Function _CustomizeParametrics(ByVal sFile As String) As String
            Return _CustomizeParametrics(sFile, Date.Now)
        End Function
        ''' <summary>
        ''' Expands placeholders in sFile from dDateTime, which defaults to Date.Now and is a ByVal
        ''' copy, so the caller's date is not changed. The first pass records each match and applies
        ''' any date offsets. The second pass replaces each recorded text. All offsets are therefore
        ''' in place before any replacement, and every placeholder shows the same adjusted date.
        ''' </summary>
        Public Function _CustomizeParametrics(ByVal sFile As String, ByVal dDateTime As Date) As String
            Dim sValue As String = sFile

            Dim I As Integer
            Dim iType As Integer
            Dim iCount, iValue, iStart, iEnd, iValueStart As Integer
            Dim sSearch As String = String.Empty
            Dim vFormats() As String = New String() {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
            Dim vFound(vFormats.Length - 1) As String
            Dim vIndex(vFormats.Length - 1) As Integer

            iCount = -1

            Try
                ' Type 2 searches for a backslash, the format and a closing slash. Types 0 and 1
                ' search for the backslash and the format, then read a signed number up to the
                ' next slash.
                For iType = 0 To 2
                    For I = 0 To vFormats.Length - 1
                        Select Case iType
                            Case 0
                                sSearch = "\" & vFormats(I) & ""
                            Case 1
                                sSearch = "\" & vFormats(I) & ""
                            Case 2
                                sSearch = "\" & vFormats(I) & "/"
                        End Select

                        iValue = 0
                        ' Only the first occurrence is examined, but the later Replace changes
                        ' every identical copy of the recorded text.
                        iStart = sValue.IndexOf(sSearch)

                        If iStart >= 0 Then
                            If iType <= 1 Then
                                ' If no slash follows, iEnd is -1 and Substring throws. The catch
                                ' then ends the whole scan, but matches recorded so far are still
                                ' replaced.
                                iEnd = sValue.IndexOf("/", iStart)
                                iValueStart = iStart + 1 + vFormats(I).Length
                                ' Val reads the leading number, so a segment "-2" gives -2 and
                                ' shifts the date two units back. Text that does not start with a
                                ' number gives 0 and causes no shift.
                                iValue = CInt(Val(sValue.Substring(iValueStart, iEnd - iValueStart)))
                                ' The recorded text covers the backslash through the closing
                                ' slash, so the number is removed together with the placeholder.
                                sSearch = sValue.Substring(iStart, iEnd - iStart + 1)
                            End If

                            iCount += 1
                            vFound(iCount) = sSearch
                            vIndex(iCount) = I

                            ' The format of the match selects which unit of the date is shifted by
                            ' iValue.
                            If iValue <> 0 Then
                                Select Case vFormats(I)
                                    Case "", ""
                                        dDateTime = dDateTime.AddYears(iValue)
                                    Case "", "", "", ""
                                        dDateTime = dDateTime.AddMonths(iValue)
                                    Case "", "", "", ""
                                        dDateTime = dDateTime.AddDays(iValue)
                                    Case "", ""
                                        dDateTime = dDateTime.AddHours(iValue)
                                    Case "", ""
                                        dDateTime = dDateTime.AddMinutes(iValue)
                                    Case "", ""
                                        dDateTime = dDateTime.AddSeconds(iValue)
                                End Select
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
            End Try

            Try
                ' Formats with their own Case are written as numbers with the given numeric
                ' format; the weekday as its integer value, counting Sunday as 0. All other
                ' formats go through Date.ToString. An exception stops the remaining replacements.
                For I = 0 To iCount
                    Select Case vFormats(vIndex(I))
                        Case ""
                            sValue = sValue.Replace(vFound(I), dDateTime.Month.ToString(""))
                        Case ""
                            sValue = sValue.Replace(vFound(I), dDateTime.Day.ToString(""))
                        Case ""
                            sValue = sValue.Replace(vFound(I), dDateTime.Hour.ToString(""))
                        Case ""
                            sValue = sValue.Replace(vFound(I), dDateTime.Minute.ToString(""))
                        Case ""
                            sValue = sValue.Replace(vFound(I), dDateTime.Second.ToString(""))
                        Case "", ""
                            sValue = sValue.Replace(vFound(I), CInt(dDateTime.DayOfWeek).ToString(""))
                        Case Else
                            sValue = sValue.Replace(vFound(I), dDateTime.ToString(vFormats(vIndex(I))))
                    End Select
                Next
            Catch ex As Exception
            End Try

            vFormats = Nothing
            vFound = Nothing
            vIndex = Nothing

            _CustomizeParametrics = sValue
            sValue = Nothing
        End Function
#End Region

#Region "_ReadBytes"
        Public Function _ReadBytes(ByVal File As String, ByRef vBytes() As Byte) As Boolean
            Return _ReadBytes(File, vBytes, 1500)
        End Function
        ''' <summary>
        ''' Returns True with the whole file in vBytes, or an empty array for a zero-length file. A
        ''' missing file returns False, leaves vBytes untouched and _Exception Nothing.
        ''' FileShare.ReadWrite lets the read go ahead while another process has the file open for
        ''' writing.
        ''' </summary>
        Public Function _ReadBytes(ByVal File As String, ByRef vBytes() As Byte, ByVal TimeOut As Long) As Boolean
            Dim oFileStream As FileStream = Nothing
            Dim oBinaryReader As BinaryReader = Nothing

            _ReadBytes = False
            Dim lSize As Long

            _Exception = Nothing
            If _Exist(File, TimeOut) = True Then
                Try
                    oFileStream = System.IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Try
                        oBinaryReader = New BinaryReader(oFileStream)
                    Catch ex As Exception
                        _Exception = ex
                    End Try

                    If oBinaryReader IsNot Nothing Then
                        Try
                            ' Cleared before reading, so a failed read leaves Nothing instead of
                            ' the caller's earlier content.
                            vBytes = Nothing
                        Catch ex As Exception
                        End Try

                        Try
                            ' Timeout 0 runs the size read on this thread, and it clears
                            ' _Exception again. The length comes from the file system rather than
                            ' the stream.
                            lSize = _CurrentThread_Size(File, 0)

                            If lSize > 0 Then
                                ' CInt throws for files beyond the Integer range; the catch
                                ' records it and the result stays False.
                                vBytes = oBinaryReader.ReadBytes(CInt(lSize))
                            Else
                                vBytes = New Byte() {}
                            End If
                            _ReadBytes = True
                        Catch ex As Exception
                            _Exception = ex
                        End Try

                        oBinaryReader.Close()
                    End If

                    oFileStream.Close()
                Catch ex As Exception
                    _Exception = ex
                End Try
            End If

            ' Close was already called on success; Dispose here also covers the paths where an
            ' exception skipped Close, and its errors are ignored.
            If oBinaryReader IsNot Nothing Then
                Try
                    oBinaryReader.Dispose()
                Catch ex As Exception
                End Try
            End If
            oBinaryReader = Nothing

            If oFileStream IsNot Nothing Then
                Try
                    oFileStream.Dispose()
                Catch ex As Exception
                End Try
            End If
            oFileStream = Nothing
        End Function
#End Region

#Region "_ReadText"
        Public Function _ReadText(ByVal File As String, ByRef Value As String) As Boolean
            Dim oEncoding As System.Text.Encoding = Nothing

            Return _ReadText(File, Value, oEncoding, 1500)
        End Function
        Public Function _ReadText(ByVal File As String, ByRef Value As String, ByVal TimeOut As Long) As Boolean
            Dim oEncoding As System.Text.Encoding = Nothing

            Return _ReadText(File, Value, oEncoding, TimeOut)
        End Function
        Public Function _ReadText(ByVal File As String, ByRef Value As String, ByVal oEncoding As System.Text.Encoding) As Boolean
            Return _ReadText(File, Value, oEncoding, 1500)
        End Function
        ''' <summary>
        ''' A Nothing encoding falls back to Encoding.Default. This StreamReader constructor also
        ''' detects a byte order mark, which overrides the given encoding. Value is reset to empty
        ''' only when the file exists, so a missing file leaves the caller's Value unchanged and
        ''' returns False.
        ''' </summary>
        Public Function _ReadText(ByVal File As String, ByRef Value As String, ByVal oEncoding As System.Text.Encoding, ByVal TimeOut As Long) As Boolean
            _ReadText = False
            Dim bDefaultEncoding As Boolean = False

            Dim oFileStream As FileStream = Nothing
            Dim oStreamReader As StreamReader = Nothing

            _Exception = Nothing
            If _Exist(File, TimeOut) = True Then
                Value = String.Empty
                Try
                    If oEncoding Is Nothing Then
                        oEncoding = System.Text.Encoding.Default
                        bDefaultEncoding = True
                    End If

                    Try
                        ' Opened for reading with FileShare.ReadWrite, so files still held open
                        ' for writing by others can be read.
                        oFileStream = System.IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Try
                            oStreamReader = New StreamReader(oFileStream, oEncoding)
                        Catch ex As Exception
                            _Exception = ex
                        End Try

                        If oStreamReader IsNot Nothing Then
                            Try
                                Value = oStreamReader.ReadToEnd
                                _ReadText = True
                            Catch ex As Exception
                                _Exception = ex
                            End Try

                            oStreamReader.Close()
                        End If

                        oFileStream.Close()
                    Catch ex As Exception
                        _Exception = ex
                    End Try
                Catch ex As Exception
                    _Exception = ex
                End Try

                If bDefaultEncoding = True Then oEncoding = Nothing
            End If

            ' Releases the reader and stream on every path, including when an exception skipped
            ' the Close calls above.
            If oStreamReader IsNot Nothing Then
                Try
                    oStreamReader.Dispose()
                Catch ex As Exception
                End Try
            End If
            oStreamReader = Nothing

            If oFileStream IsNot Nothing Then
                Try
                    oFileStream.Dispose()
                Catch ex As Exception
                End Try
            End If
            oFileStream = Nothing
        End Function
#End Region
#Region "_Update / _Copy"
        ''' <summary>
        ''' Paths that differ only in letter case count as the same file and return True with no
        ''' copy. Only the text is compared, so two different spellings of one file are not
        ''' detected. The existence checks use a fixed 1500 ms.
        ''' </summary>
        Public Function _Copy(ByVal Source As String, ByVal Target As String, Optional ByVal showUI As Microsoft.VisualBasic.FileIO.UIOption = Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Optional ByVal onUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption = Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException) As Boolean
            _Copy = True

            If String.Compare(Source, Target, True) <> 0 Then
                _Copy = False

                ' The target is deleted once the source is found, so a missing source leaves an
                ' existing target and returns False.
                If _Exist(Source, 1500) = True Then
                    Call _Delete(Target, 1500)
                    _Exception = Nothing

                    Try
                        ' The target was removed just before, so CopyFile without overwrite does
                        ' not fail on an old target, unless that deletion failed.
                        Call My.Computer.FileSystem.CopyFile(Source, Target, showUI, onUserCancel)
                        Return True
                    Catch ex As Exception
                        _Exception = ex
                    End Try
                End If
            End If
        End Function
#End Region

#Region "_WriteBytes"
        ''' <summary>
        ''' bDeleteFile True truncates or creates the file; False appends, also creating it if
        ''' needed. lengthArray limits how many leading bytes are written: for a 10-byte array, 4
        ''' writes 4, 20 writes 10, and -1 writes all 10.
        ''' </summary>
        Public Function _WriteBytes(ByVal File As String, ByVal vBytes() As Byte, Optional ByVal bDeleteFile As Boolean = True, Optional ByVal lengthArray As Integer = -1) As Boolean
            Dim oFileStream As FileStream = Nothing

            Try
                _Exception = Nothing

                Try
                    Dim iMode As FileMode
                    If bDeleteFile = True Then
                        iMode = FileMode.Create
                    Else
                        iMode = FileMode.Append
                    End If

                    ' Any failure, including a Nothing vBytes, lands in a catch, sets _Exception
                    ' and returns the default False.
                    oFileStream = System.IO.File.Open(File, iMode, FileAccess.Write, FileShare.ReadWrite)
                    Try
                        Dim len_Array As Integer
                        If lengthArray < 0 Then
                            len_Array = vBytes.Length
                        Else
                            len_Array = Math.Min(vBytes.Length, lengthArray)
                        End If

                        oFileStream.Write(vBytes, 0, len_Array)
                        _WriteBytes = True
                    Catch ex As Exception
                        _Exception = ex
                    End Try

                    ' The outer Dispose below still runs when Write or Open threw and this Close
                    ' was skipped.
                    oFileStream.Close()
                Catch ex As Exception
                    _Exception = ex
                End Try
            Catch ex As Exception
                _Exception = ex
            End Try

            If oFileStream IsNot Nothing Then
                Try
                    oFileStream.Dispose()
                Catch ex As Exception
                End Try
                oFileStream = Nothing
            End If
        End Function
#End Region

#Region "_WriteText"
        ''' <summary>
        ''' Writes Value to File, replacing it when bDeleteFile is True and appending otherwise. A
        ''' Nothing encoding falls back to Encoding.Default. Returns True only after Write and Flush
        ''' both succeed.
        ''' </summary>
        Public Function _WriteText(ByVal File As String, ByVal Value As String, Optional ByVal bDeleteFile As Boolean = True, Optional ByVal oEncoding As System.Text.Encoding = Nothing) As Boolean
            _WriteText = False
            Dim bDefaultEncoding As Boolean = False

            Dim oFileStream As FileStream = Nothing
            Dim oStreamWriter As StreamWriter = Nothing

            Try
                _Exception = Nothing

                If oEncoding Is Nothing Then
                    bDefaultEncoding = True
                    oEncoding = System.Text.Encoding.Default
                End If

                Try
                    Dim iMode As FileMode
                    If bDeleteFile = True Then
                        iMode = FileMode.Create
                    Else
                        iMode = FileMode.Append
                    End If

                    ' FileShare.ReadWrite lets other readers and writers keep the file open during
                    ' the write.
                    oFileStream = System.IO.File.Open(File, iMode, FileAccess.Write, FileShare.ReadWrite)
                    Try
                        oStreamWriter = New StreamWriter(oFileStream, oEncoding)
                    Catch ex As Exception
                        _Exception = ex
                    End Try

                    If oStreamWriter IsNot Nothing Then
                        Try
                            oStreamWriter.Write(Value)
                            ' Flush pushes the text to the stream before Close, so success is
                            ' reported only once the data has reached the file stream.
                            oStreamWriter.Flush()
                            _WriteText = True
                        Catch ex As Exception
                        End Try

                        oStreamWriter.Close()
                    End If

                    oFileStream.Close()
                Catch ex As Exception
                    _Exception = ex
                End Try
            Catch ex As Exception
                _Exception = ex
            End Try

            If bDefaultEncoding = True Then oEncoding = Nothing

            ' Dispose runs on every path, also when an exception skipped the Close calls; its
            ' errors are ignored.
            If oStreamWriter IsNot Nothing Then
                Try
                    oStreamWriter.Dispose()
                Catch ex As Exception
                End Try
            End If
            oStreamWriter = Nothing

            If oFileStream IsNot Nothing Then
                Try
                    oFileStream.Dispose()
                Catch ex As Exception
                End Try
            End If
            oFileStream = Nothing
        End Function
#End Region

        ''' <summary>
        ''' bAll True returns every character that Path.GetInvalidFileNameChars reports for the
        ''' platform. False drops the control characters with codes 0 to 31 and keeps only the
        ''' printable ones.
        ''' </summary>
        Public Function _GetInvalidChars(ByVal bAll As Boolean) As Char()
            Dim iChars As New List(Of Char)

            iChars.AddRange(IO.Path.GetInvalidFileNameChars)

            If bAll = False Then
                'Entferne Sonderzeichen:
                For I As Integer = iChars.Count - 1 To 0 Step -1
                    If Asc(iChars(I)) <= 31 Then iChars.RemoveAt(I)
                Next
            End If

            _GetInvalidChars = iChars.ToArray

            iChars.Clear()
            iChars = Nothing
        End Function

    End Module
End Namespace
