' Watches one file name or wildcard pattern and raises _evFileChanged with the instance key,
' change type and full path. FileSystem mode relies on a FileSystemWatcher, whose handlers only
' record the latest change. Timer mode polls the matching files and diffs each snapshot against
' the stored list. A background thread, started when a non-empty _FileName is set, loops about
' every 30 ms. It handles start, stop and restart requests passed as flags, runs the polling or
' folder check, then calls _Execute_TmrMain, which raises events once _NotifyAfterMilliseconds
' have passed since a change was noticed.
Imports ZenvaLio._File
Imports ZenvaLio._Folder
Imports System.IO
Imports ZenvaLio._Misc
Imports System.Diagnostics
Imports System.Threading

Namespace _File
Public Class CFileWatcher : Implements IDisposable
    Private disposed As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If

            Local_Finalize()
            Me.disposed = True
        End If
    End Sub

    ''' <summary>
    ''' The mode is fixed in the constructor; Normal is the same value as Timer, while the
    ''' constructor's default is FileSystem.
    ''' </summary>
    Public Enum EnumMode
        FileSystem = 0
        Timer = 1
        Normal = Timer
    End Enum
    ''' <summary>
    ''' Holds the pending notification. In FileSystem mode each event overwrites it, so a Created
    ''' followed by a Changed within the delay is reported once, as Changed.
    ''' </summary>
    Private Structure S_Change
        Public Type As IO.WatcherChangeTypes
        Public File As String
        Public bExecute As Boolean
        Public swDateTime As Stopwatch
        Public bNotify As Boolean
    End Structure
    Private Structure S_Private
        Public CheckFolder As Long
        Public Filename As String
        Public bMultiFile As Boolean

        Public Change As S_Change

        Public swCheck As Stopwatch
        Public bFolderExist As Boolean

        Public Mode As EnumMode

        ''' <summary>
        ''' Request flags set by the property setter, the error handler or the folder check, and
        ''' consumed by the background loop, so the watcher is only created and disposed there.
        ''' </summary>
        Public bRestart As Boolean
        Public bForceStartWatch As Boolean
        Public bForceStopWatch As Boolean
        Public bFreezeTimer As Boolean
    End Structure
    Private stPrivate As S_Private
    ''' <summary>
    ''' Raised from the background thread, so handlers run on it and must marshal to a UI thread
    ''' themselves; Key lets one handler tell several watchers apart.
    ''' </summary>
    Public Event _evFileChanged(ByVal Key As String, ByVal Type As System.IO.WatcherChangeTypes, ByVal Filename As String)

    ''' <summary>
    ''' Timeout handed to the existence and date/size reads during each Timer-mode poll.
    ''' </summary>
    Public Property _TimeoutCheckFile As Long = 1000L
    ''' <summary>
    ''' Milliseconds between Timer-mode polls, measured from the end of the previous poll.
    ''' </summary>
    Public Property _CheckFile As Long = 1000L
    Public Property _Key As String
    ''' <summary>
    ''' Quiet time before a recorded change is raised.
    ''' </summary>
    Public Property _NotifyAfterMilliseconds As Long = 200L
    ''' <summary>
    ''' Milliseconds between folder-existence checks in FileSystem mode; zero or less turns the
    ''' check off. The constructor sets 2000.
    ''' </summary>
    Public Property _CheckFolder As Long
        Get
            Return stPrivate.CheckFolder
        End Get
        Set(value As Long)
            stPrivate.CheckFolder = value
        End Set
    End Property
    Public Property _FileName As String
        Get
            Return stPrivate.Filename
        End Get
        Set(value As String)
            Dim iCnt As Integer
            Dim sList() As String = {}

            ' Case-insensitive, so a name differing only in case changes nothing and keeps the
            ' current watch.
            If String.Compare(stPrivate.Filename, value, True) <> 0 Then
                stPrivate.Filename = value
                Try
                    If String.IsNullOrEmpty(stPrivate.Filename) = False Then
                        'Start watch
                        Try
                            Select Case stPrivate.Mode
                                Case EnumMode.FileSystem
                                    ' Only a request: the background thread creates the watcher on
                                    ' its next pass.
                                    stPrivate.bForceStartWatch = True
                                Case EnumMode.Timer
                                    SyncLock vFileData
                                        ' Drops any notification still pending for the old name.
                                        stPrivate.Change.bNotify = False
                                        ' Only the new name is watched: the entries of the one before go.
                                        vFileData.Clear()
                                        vFileType.Clear()
                                        If stPrivate.Filename.IndexOfAny(New Char() {"?"c, "*"c}) >= 0 Then
                                            stPrivate.bMultiFile = True
                                            ' A pattern is expanded to its current matches; later
                                            ' polls re-expand it, so files added afterwards become
                                            ' Created entries.
                                            _List(stPrivate.Filename, sList, 0)

                                            For iCnt = 0 To sList.Length - 1
                                                vFileData.Add(New CFileData())
                                                vFileData(vFileData.Count - 1).Filename = sList(iCnt)
                                            Next
                                        Else
                                            stPrivate.bMultiFile = False

                                            ' A single name that does not exist yet is reported Created
                                            ' once it appears, as a wildcard's new file is.
                                            If modFile._Exist(stPrivate.Filename) Then
                                                vFileData.Add(New CFileData())
                                                vFileData(vFileData.Count - 1).Filename = stPrivate.Filename
                                            End If
                                        End If

                                        ' Every entry starts as Created, so in Timer mode each
                                        ' file present when watching starts is reported Created
                                        ' once the first notification delay has passed.
                                        For iCnt = 0 To vFileData.Count - 1
                                            vFileType.Add(System.IO.WatcherChangeTypes.Created)
                                            With vFileData(iCnt)
                                                _DateTime_Size(.Filename, .Size, .DateTime)
                                            End With
                                        Next
                                    End SyncLock
                            End Select
                        Catch ex As Exception

                        End Try

                        ' One thread serves every name change; it is only created when none is
                        ' running, because its loop never ends on its own.
                        If thrBackground Is Nothing OrElse thrBackground.IsAlive = False Then 'Thread load information
                            Try
                                thrBackground = Nothing
                                thrBackground = New Thread(AddressOf _Execute_ThrBackground)
                                thrBackground.IsBackground = True
                                thrBackground.Start()
                            Catch ex As Exception
                                Dim ex2 As Exception = ex
                                ex2 = ex
                            End Try
                        End If
                    Else
                        'Stop watch
                        Select Case stPrivate.Mode
                            Case EnumMode.FileSystem
                                stPrivate.bForceStopWatch = True
                            Case EnumMode.Timer
                        End Select

                        Try
                            If thrBackground IsNot Nothing AndAlso thrBackground.IsAlive Then
                                ' The loop has no exit condition, so clearing the name ends it by
                                ' aborting the thread.
                                thrBackground.Abort()
                            End If
                        Catch ex As Exception

                        End Try
                        thrBackground = Nothing
                    End If
                Catch ex As Exception
                    Dim ex2 As Exception = ex
                    ex2 = ex
                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' WithEvents binds the Handles clauses below to whichever watcher the field holds, so
    ''' replacing the instance rebinds them.
    ''' </summary>
    Private WithEvents fsw As FileSystemWatcher = Nothing
    Private thrBackground As Thread = Nothing
    ''' <summary>
    ''' vFileData and vFileType are parallel: index i in vFileType is the pending change for file i,
    ''' and All means nothing is pending.
    ''' </summary>
    Private vFileData As New List(Of CFileData)
    ''' <summary>
    ''' Names found gone since the last notification, reported as Deleted.
    ''' </summary>
    Private vFileMissing As New List(Of String)
    Private vFileType As New List(Of System.IO.WatcherChangeTypes)
    Private Class CFileData
        Public Filename As String
        Public DateTime As String
        Public Size As Long
    End Class

    ''' <summary>
    ''' Only sets the key and mode; nothing is watched and no thread runs until _FileName is set to
    ''' a non-empty name.
    ''' </summary>
    Public Sub New(Optional ByVal iMode As EnumMode = EnumMode.FileSystem, Optional ByVal iTimerInterval As Integer = 200)
        _Key = _Guid_Get()

        stPrivate.CheckFolder = 2000L

        stPrivate.Filename = ""

        stPrivate.Mode = iMode
        stPrivate.swCheck = New Stopwatch()
        stPrivate.Change.swDateTime = New Stopwatch()
    End Sub
    Private Sub Local_Finalize()
        Try
            vFileData.Clear()
            vFileType.Clear()
            vFileMissing.Clear()
        Catch ex As Exception

        End Try
        vFileData = Nothing
        vFileType = Nothing
        vFileMissing = Nothing

        Try
            stPrivate.swCheck.Stop()
            stPrivate.Change.swDateTime.Stop()
        Catch ex As Exception

        End Try

        Try
            If thrBackground IsNot Nothing AndAlso thrBackground.IsAlive Then
                thrBackground.Abort()
            End If
        Catch ex As Exception

        End Try
        thrBackground = Nothing

        Try
            If fsw IsNot Nothing Then
                fsw.Dispose()
            End If
            fsw = Nothing
        Catch ex As Exception

        End Try

        stPrivate.Change.File = Nothing
        stPrivate.Change.swDateTime = Nothing
        stPrivate.Filename = Nothing
        stPrivate.swCheck = Nothing
    End Sub
    ''' <summary>
    ''' Called once per background-loop pass, so it never runs on the watcher's own event threads.
    ''' </summary>
    Private Sub _Execute_TmrMain()  'Must run on thread
        Dim iCnt As Integer
        Dim sDateTime As String = ""


        Try
            Select Case stPrivate.Mode
                Case EnumMode.FileSystem

                    If (stPrivate.Change.bNotify) Then
                        ' With the default 200 ms, an event recorded at t=0 is skipped on a tick
                        ' at 150 ms and raised on the first tick at 200 ms or later.
                        If stPrivate.Change.swDateTime.ElapsedMilliseconds < _NotifyAfterMilliseconds Then
                            Exit Try
                        Else
                            stPrivate.Change.bNotify = False
                            stPrivate.Change.swDateTime.Reset()

                            Try
                                RaiseEvent _evFileChanged(_Key, stPrivate.Change.Type, stPrivate.Change.File)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Case EnumMode.Timer
                    ' If no entry is pending, the loop ends with iCnt equal to vFileType.Count,
                    ' and the test below treats that as "no change".
                    For iCnt = 0 To vFileType.Count - 1 'Search changes
                        If vFileType(iCnt) <> WatcherChangeTypes.All Then
                            Exit For
                        End If
                    Next

                    ' A first detection only starts the delay and returns, so changes found while
                    ' waiting join the same round of events.
                    If Not stPrivate.Change.bNotify AndAlso (iCnt < vFileType.Count OrElse vFileMissing.Count > 0) Then
                        stPrivate.Change.bNotify = True
                        stPrivate.Change.swDateTime.Restart()
                        Exit Try
                    End If

                    If (stPrivate.Change.bNotify) Then
                        If stPrivate.Change.swDateTime.ElapsedMilliseconds < _NotifyAfterMilliseconds Then
                            Exit Try
                        Else
                            stPrivate.Change.bNotify = False
                            stPrivate.Change.swDateTime.Reset()

                            If vFileMissing.Count > 0 Then
                                ' The names are copied before raising, and exactly that many are
                                ' removed from the front, so names queued meanwhile stay for the
                                ' next round.
                                Dim sMissing() As String = vFileMissing.ToArray 'Fire deleted events
                                vFileMissing.RemoveRange(0, sMissing.Length)

                                For iCnt = 0 To sMissing.Length - 1
                                    Try
                                        stPrivate.Change.File = sMissing(iCnt)
                                        stPrivate.Change.Type = System.IO.WatcherChangeTypes.Deleted
                                        RaiseEvent _evFileChanged(_Key, stPrivate.Change.Type, stPrivate.Change.File)
                                    Catch ex As Exception

                                    End Try
                                Next
                            End If

                            For iCnt = 0 To vFileType.Count - 1 'Fire changed events
                                If vFileType(iCnt) <> WatcherChangeTypes.All Then
                                    Try
                                        stPrivate.Change.File = vFileData(iCnt).Filename
                                        stPrivate.Change.Type = vFileType(iCnt)
                                        ' Reset before raising, so each change is reported once
                                        ' even if the handler throws.
                                        vFileType(iCnt) = WatcherChangeTypes.All
                                        RaiseEvent _evFileChanged(_Key, stPrivate.Change.Type, stPrivate.Change.File)
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Handles Created, Changed, Deleted and Renamed; for a rename FullPath is the new name. It
    ''' only records the change and restarts the delay, leaving the raising to _Execute_TmrMain.
    ''' </summary>
    Private Sub fsw_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles fsw.Created, fsw.Changed, fsw.Deleted, fsw.Renamed 'Must run on thread
        Try
            stPrivate.Change.Type = e.ChangeType
            stPrivate.Change.File = e.FullPath
            stPrivate.Change.swDateTime.Restart()
            stPrivate.Change.bNotify = True
        Catch ex As Exception

        End Try
    End Sub
    Private Sub fsw_Error(sender As Object, e As System.IO.ErrorEventArgs) Handles fsw.Error
        ' Asks the background loop to dispose the watcher and build a new one.
        stPrivate.bRestart = True
    End Sub
    ''' <summary>
    ''' On any failure, such as a folder that does not exist, the watcher is dropped and
    ''' bFolderExist cleared, so a later folder check can request a fresh start.
    ''' </summary>
    Private Sub _StartWatchFile() 'Must run on thread
        If String.IsNullOrEmpty(stPrivate.Filename) = False Then
            Try
                ' Under Mono a Filter changed on a running watcher is ignored, so a new name gets
                ' a new watcher.
                If fsw IsNot Nothing Then
                    fsw.Dispose()
                End If
                fsw = New FileSystemWatcher()
                ' The folder becomes Path and the file part becomes Filter, so wildcards in the
                ' file name act as the filter. Path takes no trailing separator: Mono's watcher
                ' reports nothing for a folder given with a trailing backslash.
                fsw.Path = Path.GetDirectoryName(stPrivate.Filename)
                fsw.Filter = _GetFileName(stPrivate.Filename, True)
                fsw.IncludeSubdirectories = False
                ' Attribute and security changes are not watched; names, size, last write and
                ' creation time are.
                fsw.NotifyFilter = System.IO.NotifyFilters.FileName Or System.IO.NotifyFilters.Size Or System.IO.NotifyFilters.LastWrite Or IO.NotifyFilters.CreationTime
                fsw.EnableRaisingEvents = True
                ' Recorded so the folder check only requests a stop when the folder vanishes after
                ' a successful start.
                stPrivate.bFolderExist = True
            Catch ex As Exception
                _StopWatchFile()
            End Try
        End If
    End Sub
    Private Sub _StopWatchFile() 'Must run on thread
        Try
            If fsw IsNot Nothing Then
                fsw.Dispose()
            End If
        Catch ex As Exception

        End Try
        fsw = Nothing

        stPrivate.bFolderExist = False
    End Sub
    ''' <summary>
    ''' The thread's body. Its order matters: a restart clears pending start and stop requests
    ''' because it covers both, and a stop runs before a start, so a pass with both ends with a
    ''' running watcher.
    ''' </summary>
    Private Sub _Execute_ThrBackground()
        Dim vCheckFileData As New List(Of CFileData)


        Do
            Try
                Select Case stPrivate.Mode
                    Case EnumMode.FileSystem
                        If stPrivate.bRestart Then
                            stPrivate.bRestart = False
                            stPrivate.bForceStopWatch = False
                            stPrivate.bForceStartWatch = False

                            _StopWatchFile()
                            _StartWatchFile()
                        End If

                        If stPrivate.bForceStopWatch Then
                            stPrivate.bForceStopWatch = False
                            _StopWatchFile()
                        End If

                        If stPrivate.bForceStartWatch Then
                            stPrivate.bForceStartWatch = False
                            _StartWatchFile()
                        End If

                        If _CheckFolder > 0 Then
                            ' The stopwatch starts stopped, so the first pass checks at once;
                            ' after that, checks come every _CheckFolder ms.
                            If stPrivate.swCheck.IsRunning = False OrElse stPrivate.swCheck.ElapsedMilliseconds >= _CheckFolder Then
                                Dim bFolderExist As Boolean
                                If String.IsNullOrEmpty(stPrivate.Filename) = False Then
                                    bFolderExist = modFolder._Exist(_GetFolder(stPrivate.Filename), 0)
                                Else
                                    bFolderExist = False
                                End If
                                ' Only transitions act: a folder that appears requests a start,
                                ' and one that disappears requests a stop. For example, a deleted
                                ' and re-created folder gets a new watcher at the next check after
                                ' it returns.
                                If bFolderExist Then
                                    If stPrivate.bFolderExist = False Then
                                        stPrivate.bForceStartWatch = True
                                    End If
                                Else
                                    If stPrivate.bFolderExist Then
                                        stPrivate.bForceStopWatch = True
                                    End If
                                End If
                                stPrivate.bFolderExist = bFolderExist
                                If stPrivate.swCheck IsNot Nothing Then
                                    stPrivate.swCheck.Restart()
                                End If
                            End If
                        End If
                    Case EnumMode.Timer
                        Try
                            ' The polling pass. It builds a fresh snapshot, then compares it with
                            ' the stored list while holding the same lock the property setter
                            ' uses.
                            If stPrivate.swCheck.IsRunning = False OrElse stPrivate.swCheck.ElapsedMilliseconds >= _CheckFile Then
                                Dim iCnt As Integer
                                Dim bData As Boolean
                                Dim iData As Long = 0L
                                Dim sDateTime As String = ""

                                SyncLock vFileData
                                    Try
                                        vCheckFileData.Clear()

                                        If stPrivate.bMultiFile Then
                                            Dim sList() As String = {}
                                            _List(stPrivate.Filename, sList, 0)
                                            For iCnt = 0 To sList.Length - 1
                                                vCheckFileData.Add(New CFileData())
                                                vCheckFileData(vCheckFileData.Count - 1).Filename = sList(iCnt)
                                            Next
                                        ElseIf modFile._Exist(stPrivate.Filename, _TimeoutCheckFile) Then
                                            vCheckFileData.Add(New CFileData())
                                            vCheckFileData(vCheckFileData.Count - 1).Filename = stPrivate.Filename
                                        End If

                                        For iCnt = 0 To vCheckFileData.Count - 1
                                            _DateTime_Size(vCheckFileData(iCnt).Filename, iData, sDateTime, _TimeoutCheckFile)

                                            bData = True
                                            ' A size of 0 with an empty date is taken as a failed
                                            ' read, and the snapshot entry keeps its defaults
                                            ' (Size 0, DateTime Nothing).
                                            If iData = 0L AndAlso String.IsNullOrEmpty(sDateTime) Then
                                                bData = False
                                            End If

                                            If bData Then
                                                vCheckFileData(iCnt).Size = iData
                                                vCheckFileData(iCnt).DateTime = sDateTime
                                            End If
                                        Next

                                        ' Walks backwards so RemoveAt does not shift entries not
                                        ' yet visited. Removing at the same index in both lists
                                        ' keeps them aligned.
                                        For iCnt = vFileData.Count - 1 To 0 Step -1 'Check deleted files
                                            If vCheckFileData.FindIndex(Function(x) x.Filename.Equals(vFileData(iCnt).Filename, StringComparison.OrdinalIgnoreCase)) < 0 Then
                                                vFileMissing.Add(vFileData(iCnt).Filename)
                                                vFileData.RemoveAt(iCnt)
                                                vFileType.RemoveAt(iCnt)
                                            End If
                                        Next

                                        For iCnt = 0 To vCheckFileData.Count - 1
                                            Dim iFind As Integer = vFileData.FindIndex(Function(x) x.Filename.Equals(vCheckFileData(iCnt).Filename, StringComparison.OrdinalIgnoreCase))
                                            If iFind >= 0 Then
                                                ' The size is compared numerically and the date text
                                                ' without regard to case. A file growing from 100 to
                                                ' 150 bytes is marked Changed.
                                                If vCheckFileData(iCnt).Size <> vFileData(iFind).Size OrElse String.Compare(vCheckFileData(iCnt).DateTime, vFileData(iFind).DateTime, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                                    vFileType(iFind) = System.IO.WatcherChangeTypes.Changed

                                                    ' Storing the new values keeps the same change from
                                                    ' being marked again on the next poll.
                                                    vFileData(iFind).Size = vCheckFileData(iCnt).Size
                                                    vFileData(iFind).DateTime = vCheckFileData(iCnt).DateTime
                                                End If
                                            Else
                                                vFileData.Add(New CFileData())
                                                With vFileData(vFileData.Count - 1)
                                                    .Filename = vCheckFileData(iCnt).Filename
                                                    .Size = vCheckFileData(iCnt).Size
                                                    .DateTime = vCheckFileData(iCnt).DateTime
                                                End With
                                                ' Files matching the pattern that were not known
                                                ' before are appended to both lists as Created.
                                                vFileType.Add(WatcherChangeTypes.Created)
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try
                                End SyncLock

                                ' Restarted after the pass, so the _CheckFile interval counts from
                                ' the end of the previous poll.
                                If stPrivate.swCheck IsNot Nothing Then
                                    stPrivate.swCheck.Restart()
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                End Select
            Catch ex As Exception

            End Try

            ' Runs on every pass, whether or not a poll happened, so pending notifications go out
            ' about every 30 ms.
            _Execute_TmrMain()
            ' Sets the loop's granularity: delays and intervals are effectively rounded up to the
            ' next ~30 ms pass.
            Thread.Sleep(30)
        Loop
    End Sub

End Class
End Namespace
