' Buffers log lines in memory and writes them to daily text files from a background thread, and
' removes files older than _MaxDay days. _Write timestamps each message, appends it to the shared
' queue under a lock and starts the worker if none is alive. _Run starts the worker only when
' lines are pending or a cleanup is due. The worker drains the queue in batches, writes runs of
' lines with equal timestamps in one call to the file of their day, and ends once the queue is
' empty, running the cleanup just before it finishes. Files go to
' root\yyyy\machine\[SubPath\]<prefix>yyyyMMdd<suffix>.txt.
Option Strict On
Option Explicit On
Imports System.Text
Imports ZenvaLio._Folder.modFolder
Imports ZenvaLio._File.modFile
Imports ZenvaLio._Date.modDate
Imports System.Threading
Namespace _Log
    ''' <summary>
    ''' Owns the queue, the worker thread and the cleanup timer; after Dispose the queue is Nothing,
    ''' so later _Write calls queue nothing and return False.
    ''' </summary>
    Public Class CLog2 : Implements IDisposable 'https://msdn.microsoft.com/en-us/library/b1yfkh5e.aspx
#Region "IDisposable"
        ''' <summary>
        ''' Set once Local_Finalize has run, so repeated Dispose calls do nothing.
        ''' </summary>
        Private disposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Local_Finalize runs whatever the value of disposing, and the disposed flag makes it run
        ''' at most once.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed Then
                If disposing Then
                End If
                Local_Finalize()
                Me.disposed = True
            End If
        End Sub

#End Region
#Region "Construcotr"
        ''' <summary>
        ''' Shared by the callers of _Write and the worker thread; in this class only oMsg is ever
        ''' guarded by a SyncLock.
        ''' </summary>
        Private stPrivate As S_Private
        Public Sub New()
            stPrivate.oMsg = New List(Of S_Msg)
            stPrivate.WriteToPath = "C:\"
            ' The first cleanup becomes due 10 seconds after construction; once a cleanup has run,
            ' the interval becomes 24 hours.
            stPrivate.oMaxDay.dStart = DateTime.UtcNow
            stPrivate.oMaxDay.Interval = 10000 '_10 Seconds
        End Sub

#End Region
#Region "Local Finalize"
        Private Sub Local_Finalize()
            ' A running worker is aborted before the queue is dropped, so lines still queued are
            ' not written.
            _ThrBackground_Remove()
            thrBackground = Nothing
            Try
                If stPrivate.oMsg IsNot Nothing Then
                    stPrivate.oMsg.Clear()
                    ' With oMsg set to Nothing, _Write stops queuing and returns False, and both
                    ' _Run and the worker find nothing to do.
                    stPrivate.oMsg = Nothing
                End If
                stPrivate.oMaxDay.dStart = Nothing
            Catch ex As Exception
            End Try
        End Sub

#End Region
#Region "Parameter"
#Region "Private ThreadState"
        Private Enum EnumThreadState
            None
            Running
            Remove
            [End]
        End Enum

#End Region
#Region "Path"
        Public Property _Path() As String
            Get
                Return stPrivate.WriteToPath
            End Get
            Set(ByVal value As String)
                Try
                    ' The compare adds a trailing backslash and ignores case, so "C:\Logs" and
                    ' "c:\logs\" count as the same path and _Create is not called again.
                    If String.Compare(stPrivate.WriteToPath, _BackslashAdd(value), True) = 0 Then
                        '_Path is equal
                    Else
                        stPrivate.WriteToPath = _BackslashAdd(value)
                        ' The new root is stored before _Create runs, so it stays set even if
                        ' _Create throws, because the exception is swallowed.
                        If Not String.IsNullOrEmpty(stPrivate.WriteToPath) Then _Create(stPrivate.WriteToPath)
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

#End Region
#Region "MaxDay"
        Private Structure S_MaxDay
            ''' <summary>
            ''' UTC start of the current cleanup interval.
            ''' </summary>
            Dim dStart As DateTime 'Date
            ''' <summary>
            ''' Length of the cleanup interval in milliseconds.
            ''' </summary>
            Dim Interval As Long
        End Structure

        ''' <summary>
        ''' Number of days of log files to keep; zero or less turns the cleanup off in both _Run and
        ''' the worker.
        ''' </summary>
        Public Property _MaxDay() As Int32

#End Region
        Private Structure S_Private
            Dim oMaxDay As S_MaxDay
            Dim oMsg As List(Of S_Msg)
            Dim WriteToPath As String
        End Structure

        ''' <summary>
        ''' A default Date means today. Example: root "C:\", machine "PC1", prefix "App", suffix
        ''' "_x" and no SubPath give "C:\yyyy\PC1\Appyyyymmdd_x.txt".
        ''' </summary>
        Public ReadOnly Property _Filename(Optional ByVal dDate As Date = Nothing) As String
            Get
                If dDate.Equals(Nothing) Then dDate = Now
                Return String.Format("{0}{1}{2}{3}.txt", _GetFolder(dDate), _FilePrefix, dDate.ToString("yyyyMMdd"), _FileSuffix)
            End Get
        End Property

        Public Property _FileSuffix() As String = ""

        Public Property _FilePrefix() As String = ""

        Public Property _SubPath() As String = ""

        ''' <summary>
        ''' Defaults to the local machine name and forms one folder level below the year.
        ''' </summary>
        Public Property _MachineName() As String = Environment.MachineName
#End Region
#Region "CMsg"
#Region "Sub"
        ''' <summary>
        ''' Builds root\yyyy\machine\, plus SubPath\ when it is set; the result always ends with a
        ''' backslash.
        ''' </summary>
        Private Function _GetFolder(ByVal dDate As Date) As String
            Dim Ret As String
            Dim sGet As New StringBuilder
            sGet.AppendFormat("{0}{1}\{2}\", _BackslashAdd(stPrivate.WriteToPath), dDate.Year.ToString("0000"), _MachineName)

            If Not String.IsNullOrEmpty(_SubPath) Then sGet.AppendFormat("{0}\", _SubPath)
            Ret = _BackslashAdd(sGet.ToString)
            sGet.Clear() : sGet = Nothing
            Return Ret
        End Function
#End Region
#Region "Execute_ThrBackground"
        ''' <summary>
        ''' The single worker thread; it is replaced only when it is no longer alive, and only under
        ''' SyncLock Me.
        ''' </summary>
        Dim thrBackground As Thread = Nothing
        ''' <summary>
        ''' One queued line: its text and the local time at which _Write was called.
        ''' </summary>
        Private Structure S_Msg
            Dim sValue As String
            Dim dDate As DateTime 'Date
        End Structure
        Private Sub Execute_ThrBackground()
            Dim sGet As New StringBuilder
            Dim sAppend As New StringBuilder
            Dim vMsg As New S_Msg
            Dim dLastDate As DateTime = Nothing
            Dim bEnd As Boolean
            Dim bAppendLast As Boolean
            Dim sw As New Stopwatch
            Dim iCnt As Int32
            Dim vLog As New List(Of S_Msg)
            Do
                Try
                    ' The worker ends here once the queue is empty; the next _Write or _Run starts
                    ' a new one.
                    If stPrivate.oMsg Is Nothing OrElse stPrivate.oMsg.Count = 0 Then Exit Do

                    If _Folder.modFolder._Exist(stPrivate.WriteToPath) Then
                        '_reset to Default
                        bEnd = False
                        bAppendLast = False

                        Try
                            If stPrivate.oMsg Is Nothing Then Exit Do
                            ' Everything queued is copied and exactly that many lines are removed
                            ' from the front under one lock. vLog is empty at this point, so lines
                            ' added after the lock is released stay queued for the next pass.
                            SyncLock stPrivate.oMsg
                                vLog.AddRange(stPrivate.oMsg)

                                stPrivate.oMsg.RemoveRange(0, vLog.Count)
                            End SyncLock
                        Catch ex As Exception
                            ' If the copy fails, the batch is dropped rather than half-processed.
                            vLog.Clear()
                        End Try
                        ' Starts at -1 because the counter is incremented at the top of the loop,
                        ' so the first line read has index 0.
                        iCnt = -1
                        Do
                            iCnt += 1
                            Try
                                If iCnt < vLog.Count Then
                                    vMsg = vLog(iCnt)
                                    ' The first line has no predecessor, so it never triggers a
                                    ' flush.
                                    If Not dLastDate.Equals(Nothing) Then
                                        ' Grouping compares full timestamps. Lines at t1, t1, t2
                                        ' give one write holding two lines, followed by a write
                                        ' holding one line.
                                        If Not vMsg.dDate.Equals(dLastDate) Then bAppendLast = True
                                    End If
                                Else
                                    ' Past the last line, the text still held is flushed and the
                                    ' loop ends.
                                    bAppendLast = True
                                    bEnd = True
                                End If

                            Catch ex As Exception
                            End Try
                            If bAppendLast Then
                                bAppendLast = False
                                If sAppend.Length > 0 AndAlso Not dLastDate.Equals(Nothing) Then
                                    ' Each group goes to the file for dLastDate's day, so lines on
                                    ' either side of midnight land in their own day's files.
                                    _ExecuteThread_Write(dLastDate, sAppend.ToString)
                                    sAppend.Clear()
                                End If
                            End If

                            If Not bEnd Then
                                dLastDate = Nothing
                                dLastDate = vMsg.dDate

                                ' Lines carrying the default timestamp are skipped.
                                If Not dLastDate.Equals(Nothing) Then
                                    sGet.Clear()
                                    ' Each line reads "HH:mm:ss.fff text", for example
                                    ' "08:15:02.045 (Channel:A)hello".
                                    sGet.AppendFormat("{0} {1}", dLastDate.ToString("HH:mm:ss.fff"), vMsg.sValue)
                                    sAppend.AppendLine(sGet.ToString)
                                End If
                                vMsg = Nothing
                            Else
                                Exit Do
                            End If
                        Loop
                        vLog.Clear()


                        sGet.Clear()
                        sAppend.Clear()
                        dLastDate = Nothing
                        ' A pass that found the root restarts the missing-root timer from zero.
                        sw.Reset()
                    Else
                        'Error Path or Local disk not exists

                        If Not sw.IsRunning Then
                            ' The first pass that finds the root missing starts the timer; the
                            ' lines stay queued.
                            sw.Restart()
                        Else

                            ' After 30 seconds without the root the queue is emptied, so the
                            ' worker exits at the top of the next pass.
                            If sw.ElapsedMilliseconds >= 30000 Then
                                SyncLock stPrivate.oMsg
                                    stPrivate.oMsg.Clear()
                                End SyncLock
                            End If
                        End If
                    End If

                Catch ex As Exception
                End Try
                Try
                    ' The worker waits 30 ms only while the root is missing; when it can write, it
                    ' loops again at once.
                    If sw.IsRunning Then Thread.Sleep(30)
                Catch ex As Exception
                End Try
            Loop
            sw.Reset()
            Try
                ' Cleanup runs only after the queue has drained, and only when it is enabled and
                ' due.
                If _MaxDay > 0 Then
                    If _ElapsedMilliseconds(stPrivate.oMaxDay.dStart) >= stPrivate.oMaxDay.Interval Then
                        _DeleteMaxDay()

                        ' Later cleanups run 24 hours apart, counted from this pass.
                        stPrivate.oMaxDay.Interval = 86400000 '_24hour
                        stPrivate.oMaxDay.dStart = Nothing
                        stPrivate.oMaxDay.dStart = DateTime.UtcNow
                    End If
                End If
            Catch ex As Exception
            End Try

            vMsg = Nothing : dLastDate = Nothing
            vLog.Clear() : vLog = Nothing
            sGet.Clear() : sGet = Nothing
            sAppend.Clear() : sAppend = Nothing
        End Sub

        ''' <summary>
        ''' Writes one group of lines; _Create must succeed for the file's folder first, and any
        ''' exception drops the group.
        ''' </summary>
        Private Sub _ExecuteThread_Write(ByVal dDate As DateTime, ByVal Msg As String)
            Dim sLogName As String = Nothing
            Try
                sLogName = _Filename(dDate)
                If _Create(ZenvaLio._File.modFile._GetFolder(sLogName)) Then
                    _WriteText(sLogName, Msg, False, Nothing)
                End If
            Catch ex As Exception
            End Try
            sLogName = Nothing
        End Sub

        ''' <summary>
        ''' Starts the worker when lines are waiting or a cleanup is due, so a caller can trigger
        ''' cleanup without writing anything.
        ''' </summary>
        Public Sub _Run()
            Dim bBackground As Boolean
            Try
                If stPrivate.oMsg IsNot Nothing AndAlso stPrivate.oMsg.Count > 0 Then
                    bBackground = True
                Else
                    If _MaxDay > 0 Then
                        If Not _ElapsedMilliseconds(stPrivate.oMaxDay.dStart) < stPrivate.oMaxDay.Interval Then
                            bBackground = True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            If bBackground Then _ThrBackground_Create()
        End Sub
#End Region
#Region "Local"
        ''' <summary>
        ''' Returns True whenever the queue exists. The timestamp is taken here rather than at write
        ''' time, and the text becomes e.g. "(Channel:A)(Type:3)hello".
        ''' </summary>
        Public Function _Write(ByVal Msg As String, Optional ByVal Channel As String = "", Optional ByVal Type As EnumElementType = EnumElementType.None) As Boolean
            Dim bRet As Boolean : Dim sGet As New StringBuilder
            Dim vMsg As New S_Msg : bRet = False
            vMsg.dDate = Now()
            Try
                If Not String.IsNullOrEmpty(Channel) Then sGet.AppendFormat("(Channel:{0})", Channel)
                If Type <> EnumElementType.None Then sGet.AppendFormat("(Type:{0})", CInt(Type))
            Catch ex As Exception
            End Try

            sGet.Append(Msg)
            vMsg.sValue = sGet.ToString
            If stPrivate.oMsg IsNot Nothing Then
                Try
                    SyncLock stPrivate.oMsg
                        stPrivate.oMsg.Add(vMsg)
                    End SyncLock
                Catch ex As Exception
                End Try
                bRet = True
                ' Starts a worker only if none is alive, so many calls share one thread.
                _ThrBackground_Create()
            End If

            vMsg = Nothing
            sGet.Clear() : sGet = Nothing
            _Write = bRet
        End Function
#Region "MaxDay"
        ''' <summary>
        ''' Deletes files older than _MaxDay days before local now, by year, then month, then day.
        ''' </summary>
        Private Sub _DeleteMaxDay()
            Dim dNow As DateTime = [Date].Now
            Dim dMaxDate As DateTime = Nothing
            Dim sGet As New System.Text.StringBuilder
            Dim iCntDay As Int32
            Dim sFolder As String
            Dim vFiles() As String = Nothing
            If _MaxDay > 0 Then
                Const _PrepareYears As Int32 = 2

                Try
                    'Delete foder 1 to "_PrepareYears" when that whole year lies before the cutoff's year
                    iCntDay = _PrepareYears
                    Do
                        dMaxDate = dNow.AddYears(-iCntDay)
                        ' A year one or two back is removed whole only if it is earlier than the
                        ' cutoff's year. For example, with _MaxDay 30 and a cutoff still in the
                        ' current year, both earlier years' files are deleted.
                        If dMaxDate.Year < dNow.AddDays(-_MaxDay).Year Then
                            sGet.Clear()
                            ' The wildcard between prefix and suffix matches every day file in
                            ' that year's folder.
                            sGet.AppendFormat("{0}{1}*{2}.txt", _GetFolder(dMaxDate), _FilePrefix, _FileSuffix)
                            _File.modFile._List(sGet.ToString, vFiles)
                            For Each sFile As String In vFiles
                                _File.modFile._Delete(sFile)
                            Next
                        End If
                        dMaxDate = Nothing

                        iCntDay -= 1 : If iCntDay < 1 Then Exit Do
                    Loop

                    'Delete day folder for last year
                    dMaxDate = dNow.AddDays(-_MaxDay)
                    dNow = Nothing
                    ' From here on, dNow holds the cutoff date, not the current time.
                    dNow = dMaxDate

                    dMaxDate = Nothing

                    sFolder = "" : sFolder = Nothing
                    ' The prefix is followed by yyyy here, so appending a two-digit month and "*"
                    ' matches a whole month.
                    sFolder = _GetFolder(dNow) & _FilePrefix & dNow.Year.ToString("0000")
                    'Delete month folder "_iMaxDay"
                    For iCntDay = 1 To dNow.Month - 1
                        sGet.Clear()
                        ' A cutoff in month 3, day 10 deletes months 01 and 02 here and days 01 to
                        ' 09 of month 03 below; the cutoff day itself is kept.
                        sGet.AppendFormat("{0}{1}*{2}.txt", sFolder, iCntDay.ToString("00"), _FileSuffix)
                        _File.modFile._List(sGet.ToString, vFiles)
                        For Each sFile As String In vFiles
                            _File.modFile._Delete(sFile)
                        Next
                    Next
                    'Delete Day Break
                    sFolder = "" : sFolder = Nothing
                    sFolder = _GetFolder(dNow) & _FilePrefix & dNow.Year.ToString("0000") & dNow.Month.ToString("00")
                    For iCntDay = 1 To dNow.Day - 1
                        sGet.Clear()
                        sGet.AppendFormat("{0}{1}{2}.txt", sFolder, iCntDay.ToString("00"), _FileSuffix)
                        ' Exact day names are deleted directly, with no listing needed.
                        _File.modFile._Delete(sGet.ToString)
                    Next
                Catch ex As Exception
                End Try
            End If
            sGet.Clear() : sGet = Nothing
            sFolder = ""
            sFolder = Nothing
            dMaxDate = Nothing
            dNow = Nothing
        End Sub
#End Region
#Region "Background"
        ''' <summary>
        ''' SyncLock Me keeps two callers from both seeing no live thread and each starting a
        ''' worker.
        ''' </summary>
        Private Sub _ThrBackground_Create()
            Try
                SyncLock Me
                    If thrBackground Is Nothing OrElse Not thrBackground.IsAlive Then
                        thrBackground = Nothing
                        Try
                            thrBackground = New Thread(AddressOf Execute_ThrBackground)
                            ' As a background thread, the worker does not keep the process alive.
                            thrBackground.IsBackground = True
                            thrBackground.Start()
                        Catch ex As Exception
                        End Try
                    End If
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        Private Sub _ThrBackground_Remove()
            Try
                If thrBackground IsNot Nothing AndAlso thrBackground.IsAlive Then
                    thrBackground.Abort()
                End If
            Catch ex As Exception
            End Try
        End Sub
#End Region
#End Region
#End Region
    End Class
End Namespace
