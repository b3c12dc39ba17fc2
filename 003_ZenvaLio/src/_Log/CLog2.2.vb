' Buffers log messages in memory and writes them to dated text files from a background thread.
' _Write stamps each message with the local time, adds it to a shared list under a lock and calls
' ThreadReset. ThreadReset starts ProcessQueue on a new background thread unless one is still
' alive. ProcessQueue drains the list in snapshots, groups consecutive entries that share a
' timestamp and hands each group to _WriteEntry, which builds the path from _Filename and
' GetFolder. When the worker runs out of messages it may call _ClearFolderFile to delete files
' older than _MaxDay days; Dispose aborts the worker and discards the list.
Imports ZenvaLio._Folder.modFolder
Imports ZenvaLio._Date.modDate
Imports ZenvaLio._File.modFile

Namespace _Log
Public Class CLog2
    Implements IDisposable

#Region "CTimer"
    ''' <summary>
    ''' Schedule for the old-file cleanup: _Duration is the wait in milliseconds, counted from
    ''' _DateStart, before ProcessQueue or _Run treat cleanup as due.
    ''' </summary>
    Private Structure CTimer
        Dim _DateStart As DateTime
        Dim _Duration As Long
    End Structure
#End Region

#Region "CQueue"
    ''' <summary>
    ''' One queued log entry: the fully built message text and the local time at which _Write
    ''' received it. That time picks both the target file and the line's time prefix.
    ''' </summary>
    Private Structure CItem
        Dim _Message As String
        Dim _Date As DateTime
    End Structure
#End Region

#Region "CCLQueue"
    ''' <summary>
    ''' Shared state of the logger. _Queue is filled by _Write and drained by ProcessQueue, both
    ''' locking on the list itself, and is Nothing after Dispose.
    ''' </summary>
    Private Structure CCLQueue
        Dim _Timer As CTimer
        Dim _Queue As List(Of CItem)
        Dim _FolderNameMain As String
    End Structure
#End Region

    ''' <summary>
    ''' Set once ManualRelease has run, so a repeated Dispose does nothing.
    ''' </summary>
    Private _Disposed As Boolean

    ''' <summary>
    ''' Held as a structure field, so its members are changed in place through this field rather
    ''' than through a copy.
    ''' </summary>
    Private vCLQueue As CCLQueue

    'Log thread
    Private _th As Threading.Thread = Nothing


    ''' <summary>
    ''' Sets an empty prefix, suffix and sub-path and the local machine name, and creates the list
    ''' before anything can queue into it. The default folder is assigned through _Path. The first
    ''' cleanup becomes due 10000 ms after construction.
    ''' </summary>
    Public Sub New()
        _FileSuffix = String.Empty
        _FilePrefix = String.Empty
        _SubPath = String.Empty
        _MachineName = Environment.MachineName

        vCLQueue._Queue = New List(Of CItem)
        ' Set through _Path, so the default folder is created as a set one is.
        Me._Path = "Log"

        vCLQueue._Timer._DateStart = DateTime.UtcNow
        vCLQueue._Timer._Duration = 10000 '10 second

    End Sub

    ''' <summary>
    ''' Release memory 
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The disposing flag is not consulted: the first call releases everything and marks the object
    ''' disposed.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not (Me._Disposed) Then

            Call ManualRelease()

            Me._Disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Stops the worker first so it no longer drains the list, then empties and drops the list.
    ''' Afterwards _Write queues nothing and returns False.
    ''' </summary>
    Private Sub ManualRelease()
        Call ClearThread()

        _th = Nothing
        Try
            If Not IsNothing(vCLQueue._Queue) Then
                vCLQueue._Queue.Clear()
                vCLQueue._Queue = Nothing
            End If
            vCLQueue._Timer._DateStart = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Main log folder, stored with a trailing backslash added by _BackslashAdd. The setter
    ''' compares case-insensitively, so setting "log" after "Log" keeps the old value and creates
    ''' nothing. A new non-empty value has its folder created at once; if creation fails, the new
    ''' value stays stored.
    ''' </summary>
    Public Property _Path() As String
        Get
            Return vCLQueue._FolderNameMain
        End Get
        Set(ByVal Value As String)
            Try
                If String.Compare(vCLQueue._FolderNameMain, _BackslashAdd(Value), True) <> 0 Then
                    vCLQueue._FolderNameMain = _BackslashAdd(Value)
                    If Not String.IsNullOrEmpty(vCLQueue._FolderNameMain) Then
                        Call _Create(vCLQueue._FolderNameMain)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Days of files to keep; zero or less turns cleanup off in both ProcessQueue and _Run.
    ''' </summary>
    Private _MaxDay_ As Integer
    Public Property _MaxDay() As Integer
        Get
            Return _MaxDay_
        End Get
        Set(ByVal Value As Integer)
            _MaxDay_ = Value
        End Set
    End Property

    ''' <summary>
    ''' File name is current
    ''' </summary>
    Public ReadOnly Property _Filename(Optional ByVal dDate As DateTime = Nothing) As String
        Get
            ' When dDate is omitted it stays at DateTime.MinValue and is replaced by the current
            ' local time.
            If dDate.Equals(DateTime.MinValue) Then dDate = DateTime.Now()

            ' Only the date part of dDate is used, so every entry of one day goes to one file.
            ' With an empty prefix and suffix and a date on day 5 of month 3, the name after
            ' GetFolder's folder is "__" + "" + "__05.03.yyyy__" + "" + ".txt".
            Return String.Format("{0}__{1}__{2}__{3}.txt", _
                                 GetFolder(dDate), _
                                 _FilePrefix, _
                                 dDate.ToString("dd.MM.yyyy"), _
                                 _FileSuffix)
        End Get
    End Property

    Private _FileSuffix_ As String
    Public Property _FileSuffix() As String
        Get
            Return _FileSuffix_
        End Get
        Set(ByVal Value As String)
            _FileSuffix_ = Value
        End Set
    End Property

    Private _FilePrefix_ As String
    Public Property _FilePrefix() As String
        Get
            Return _FilePrefix_
        End Get
        Set(ByVal Value As String)
            _FilePrefix_ = Value
        End Set
    End Property

    Private _SubPath_ As String
    Public Property _SubPath() As String
        Get
            Return _SubPath_
        End Get
        Set(ByVal Value As String)
            _SubPath_ = Value
        End Set
    End Property

    Public Property _MachineName() As String
        Get
            Return _MachineName_
        End Get
        Set(ByVal Value As String)
            _MachineName_ = Value
        End Set
    End Property
    Private _MachineName_ As String


    ''' <summary>
    ''' Builds &lt;main folder&gt;&lt;four-digit year&gt;\&lt;machine name&gt;\, with an optional
    ''' &lt;_SubPath&gt;\ level, and always ends in a backslash. _ClearFolderFile reuses it so
    ''' deletion searches the same place that writing uses.
    ''' </summary>
    Private Function GetFolder(ByVal DateTime_ As DateTime) As String
        Dim sb As New Text.StringBuilder
        Dim sFolder As String

        '//Y\_MachineName\
        sb.AppendFormat("{0}{1}\{2}", _
                        _BackslashAdd(vCLQueue._FolderNameMain), _
                        DateTime_.Year.ToString("0000"), _
                        _MachineName)
        If Not String.IsNullOrEmpty(_SubPath) Then
            sb.AppendFormat("\{0}", _SubPath)
        End If

        sFolder = _BackslashAdd(sb.ToString())

        sb.Clear()
        sb = Nothing

        Return sFolder
    End Function

    Private Sub ProcessQueue()
        Dim sbFile As New Text.StringBuilder          'Code
        Dim sbMsg As New Text.StringBuilder             'Nhieu Msg
        Dim CompletedItem As New CItem
        Dim tmp_DateTimeCurrent As DateTime = DateTime.MinValue             'Check neu thay doi ngay
        Dim _Flag As Boolean = False
        Dim _FlagProcess As Boolean = False

        Dim _Timer As New Diagnostics.Stopwatch
        Dim _Count As Integer
        Dim _CQueue As New List(Of CItem)

        While True
            Try
                'no message in queue
                If vCLQueue._Queue Is Nothing OrElse vCLQueue._Queue.Count = 0 Then
                    ' An empty or released list ends the worker; the next _Write or _Run starts a
                    ' new one.
                    Exit While
                End If

                ' Messages are written only while the main folder exists; otherwise the Else
                ' branch waits for it.
                If _Exist(vCLQueue._FolderNameMain, 0) Then

                    _Flag = False
                    _FlagProcess = False
                    Try

                        If vCLQueue._Queue Is Nothing Then Exit While

                        ' Copying and removing happen under the same lock, and exactly as many
                        ' items are removed as were copied. Entries that _Write adds after the
                        ' copy stay queued for the next pass.
                        SyncLock vCLQueue._Queue
                            _CQueue.AddRange(vCLQueue._Queue)
                            vCLQueue._Queue.RemoveRange(0, _CQueue.Count)
                        End SyncLock

                    Catch ex As Exception
                        _CQueue.Clear()

                    End Try

                    ' The index runs one step past the end. That extra step sets both flags, so
                    ' the last buffered group is flushed before the loop exits.
                    _Count = -1
                    Do
                        _Count += 1
                        Try
                            If _Count < _CQueue.Count Then
                                CompletedItem = _CQueue(_Count)

                                ' A group ends when an item's full timestamp, down to the tick,
                                ' differs from the previous one. Example: stamps A, A, B give one
                                ' write with the two A lines, then one write with the B line at
                                ' the end.
                                If Not tmp_DateTimeCurrent.Equals(DateTime.MinValue) AndAlso Not CompletedItem._Date.Equals(tmp_DateTimeCurrent) Then
                                    _FlagProcess = True
                                End If

                            Else
                                _FlagProcess = True
                                _Flag = True
                            End If
                        Catch ex As Exception

                        End Try

                        If _FlagProcess Then
                            _FlagProcess = False

                            'luu ra file
                            If sbFile.Length > 0 AndAlso Not tmp_DateTimeCurrent.Equals(DateTime.MinValue) Then
                                ' The file is chosen from the group's timestamp, so one write
                                ' never spans two days.
                                Call _WriteEntry(tmp_DateTimeCurrent, sbFile.ToString())
                                sbFile.Clear()
                            End If
                        End If

                        If _Flag Then 'all processed then exit loop
                            Exit Do
                        Else
                            tmp_DateTimeCurrent = DateTime.MinValue

                            tmp_DateTimeCurrent = CompletedItem._Date
                            ' An item stamped DateTime.MinValue adds no line.
                            If Not tmp_DateTimeCurrent.Equals(DateTime.MinValue) Then
                                'viet ra text
                                sbMsg.Clear()
                                ' Each line looks like "14:03:07.250._ [A]<text".
                                sbMsg.AppendFormat("{0}._ {1}", tmp_DateTimeCurrent.ToString("HH:mm:ss.fff"), CompletedItem._Message)
                                sbFile.AppendLine(sbMsg.ToString())
                            End If

                            'clear
                            CompletedItem = Nothing
                        End If
                    Loop

                    '//clear
                    _CQueue.Clear()

                    sbMsg.Clear()
                    sbFile.Clear()
                    tmp_DateTimeCurrent = DateTime.MinValue
                    ' Resetting the stopwatch restarts the missing-folder wait from zero and skips
                    ' the sleep before the next pass.
                    _Timer.Reset()
                Else

                    ' With the folder missing, the first miss starts the stopwatch. Once 30000 ms
                    ' have passed and the folder is still missing, all queued messages are
                    ' discarded, which empties the list and ends the worker.
                    If Not _Timer.IsRunning Then
                        _Timer.Restart()
                    ElseIf _Timer.ElapsedMilliseconds >= 30000 Then
                        SyncLock vCLQueue._Queue
                            vCLQueue._Queue.Clear()
                        End SyncLock
                    End If
                End If
            Catch ex As Exception

            End Try

            '//nghi 1 chut
            Try
                ' Sleeps only while waiting for the folder; between successful passes the loop
                ' continues at once.
                If _Timer.IsRunning Then
                    Threading.Thread.Sleep(30)
                End If
            Catch ex As Exception

            End Try

        End While
        _Timer.Reset()

        Try
            ' Cleanup runs only after the worker has nothing left to write, and only if _MaxDay is
            ' positive and the interval has passed.
            If _MaxDay > 0 _
            AndAlso _ElapsedMilliseconds(vCLQueue._Timer._DateStart) >= vCLQueue._Timer._Duration _
            Then
                'thuc hien xoa day
                Call _ClearFolderFile()

                ' After a cleanup, the next one is due 86400000 ms (one day) later, counted from
                ' now.
                vCLQueue._Timer._Duration = 86400000
                vCLQueue._Timer._DateStart = DateTime.MinValue
                vCLQueue._Timer._DateStart = DateTime.UtcNow
            End If
        Catch ex As Exception

        End Try


        CompletedItem = Nothing
        tmp_DateTimeCurrent = DateTime.MinValue
        _CQueue.Clear()
        _CQueue = Nothing
        sbMsg.Clear()
        sbMsg = Nothing
        sbFile.Clear()
        sbFile = Nothing

    End Sub

    ''' <summary>
    ''' Creates the file's folder, then passes the text to _WriteText. Any exception drops this
    ''' group's text.
    ''' </summary>
    Private Sub _WriteEntry(ByVal DateTime_ As DateTime, ByVal Msg As String)
        Dim _File As String = Nothing
        Try

            _File = _Filename(DateTime_)

            'saveFile
            If _Create(_GetFolder(_File)) Then
                Call _WriteText(_File, Msg, False, Nothing)
            End If

        Catch ex As Exception

        End Try

        _File = Nothing


    End Sub


    ''' <summary>
    ''' Starts the worker when messages are waiting or cleanup is due, and does nothing otherwise,
    ''' so it can be called repeatedly.
    ''' </summary>
    Public Sub _Run()
        Dim _FlagRun As Boolean
        Try
            If Not vCLQueue._Queue Is Nothing AndAlso vCLQueue._Queue.Count > 0 Then
                _FlagRun = True

            ElseIf _MaxDay > 0 _
            AndAlso _ElapsedMilliseconds(vCLQueue._Timer._DateStart) >= vCLQueue._Timer._Duration _
            Then
                _FlagRun = True

            End If

        Catch ex As Exception

        End Try

        If _FlagRun Then
            Call ThreadReset()

        End If

    End Sub

    ''' <summary>
    ''' Builds the stored text from its parts: with Channel "A", a Type whose value is 3 and Msg
    ''' "x", it stores "[A]&lt;[3]x". With neither Channel nor Type, it stores Msg alone. The
    ''' timestamp is taken before formatting.
    ''' </summary>
    Public Overloads Function _Write(ByVal Msg As String, Optional ByVal Channel As String = "", Optional Type As EnumElementType = EnumElementType.None) As Boolean
        Dim _Add As New Text.StringBuilder
        Dim _Item As New CItem
        Dim _Flag As Boolean = False

        _Item._Date = DateTime.Now

        Try

            If Not String.IsNullOrEmpty(Channel) Then
                _Add.AppendFormat("[{0}]<", Channel)
            End If

            If Type <> 0 Then
                _Add.AppendFormat("[{0}]", CInt(Type))
            End If

        Catch ex As Exception

        End Try

        _Add.Append(Msg)

        _Item._Message = _Add.ToString()

        ' Returns False only when Dispose has released the list; a failure inside Add is swallowed
        ' and still returns True.
        If Not vCLQueue._Queue Is Nothing Then

            Try
                SyncLock vCLQueue._Queue
                    vCLQueue._Queue.Add(_Item)
                End SyncLock
            Catch ex As Exception

            End Try

            _Flag = True
            ' Called on every write, so a worker that has already exited is started again.
            Call ThreadReset()
        End If

        _Item = Nothing
        _Add.Clear()
        _Add = Nothing

        Return _Flag
    End Function

    ''' <summary>
    ''' Deletes files dated before today minus _MaxDay days in three steps: whole earlier years,
    ''' whole earlier months of the cutoff's year, then earlier days of the cutoff's month.
    ''' </summary>
    Private Sub _ClearFolderFile()
        Dim dtTo As DateTime = DateTime.Now
        Dim dtFrom As DateTime = DateTime.MinValue
        Dim sbFileName As New Text.StringBuilder

        Dim _Name As String
        Dim _Day As Integer
        Dim vFiles() As String = Nothing

        If _MaxDay > 0 Then
            Try
                'MaxYear delete, when that whole year lies before the cutoff's year
                For _Day = 2 To 1 Step -1
                    ' Only the two calendar years before the current one are checked. A year is
                    ' cleared by wildcard only when it lies wholly before the cutoff's year; if
                    ' the cutoff falls in the previous year, only the year two back is cleared
                    ' here.
                    dtFrom = dtTo.AddYears(-_Day)

                    If dtFrom.Year < dtTo.AddDays(-_MaxDay).Year Then
                        sbFileName.Clear()
                        sbFileName.AppendFormat("{0}__{1}__*__{2}.txt", _
                                                GetFolder(dtFrom), _
                                                _FilePrefix, _
                                                _FileSuffix)
                        ZenvaLio._File.modFile._List(sbFileName.ToString(), vFiles)
                        For Each sFile As String In vFiles
                            _Delete(sFile)
                        Next
                    End If

                    dtFrom = DateTime.MinValue
                Next
                ' Cutoff date: anything dated before this day is removed by the steps below.
                dtFrom = dtTo.AddDays(-_MaxDay)

                Dim _End As Integer

                dtTo = DateTime.MinValue
                dtTo = dtFrom
                dtFrom = DateTime.MinValue

                'find sub folder
                'sub Year
                _Name = String.Empty
                _Name = Nothing
                _Name = GetFolder(dtTo) & "__" & _FilePrefix & "__"
                _End = dtTo.Month - 1
                ' For a cutoff in month 4, months 01 to 03 of the cutoff's year are removed with a
                ' wildcard on the day.
                For _Day = 1 To _End
                    sbFileName.Clear()
                    sbFileName.AppendFormat("{0}*.{1}.{2}__{3}.txt", _
                                            _Name, _
                                            _Day.ToString("00"), _
                                            dtTo.Year.ToString("0000"), _
                                            _FileSuffix)
                    ZenvaLio._File.modFile._List(sbFileName.ToString(), vFiles)
                    For Each sFile As String In vFiles
                        _Delete(sFile)
                    Next
                Next

                _Name = String.Empty
                _Name = Nothing
                _Name = GetFolder(dtTo) & "__" & _FilePrefix & "__"

                _End = dtTo.Day - 1

                ' For a cutoff on day 15, days 01 to 14 of the cutoff's month are deleted by exact
                ' name; the cutoff day itself is kept.
                For _Day = 1 To _End
                    sbFileName.Clear()
                    sbFileName.AppendFormat("{0}{1}.{2}.{3}__{4}.txt", _
                                            _Name, _
                                            _Day.ToString("00"), _
                                            dtTo.Month.ToString("00"), _
                                            dtTo.Year.ToString("0000"), _
                                            _FileSuffix)
                    _Delete(sbFileName.ToString())
                Next

            Catch ex As Exception

            End Try

        End If

        sbFileName.Clear()
        sbFileName = Nothing
        _Name = String.Empty
        _Name = Nothing
        dtFrom = DateTime.MinValue
        dtTo = DateTime.MinValue
    End Sub


#Region "Thread"

    ''' <summary>
    ''' Start thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ThreadReset()
        Try
            ' Locking the instance makes the alive check and the start one step, so concurrent
            ' writers start at most one worker at a time.
            SyncLock Me
                If _th Is Nothing _
                OrElse Not _th.IsAlive Then
                    _th = Nothing
                    Try
                        _th = New Threading.Thread(AddressOf ProcessQueue)
                        _th.IsBackground = True
                        _th.Start()
                    Catch ex As Exception
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Aborts a live worker, and any text it has buffered but not yet written is lost. Exceptions
    ''' end the method quietly.
    ''' </summary>
    Private Sub ClearThread()
        Try
            If Not _th Is Nothing AndAlso _th.IsAlive Then
                _th.Abort()
            End If
        Catch ex As Exception
            Return
        End Try

    End Sub

#End Region

End Class
End Namespace
