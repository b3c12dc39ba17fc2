' Buffers log messages in memory and writes them from a background worker into daily text files
' grouped by year and machine name, and periodically deletes files older than a configured number
' of days. Callers add lines through _Write, which stamps each message with local time, appends it
' to a shared list under SyncLock and raises a pending flag. The worker polls every 30 ms. When
' the flag is set and the base folder exists, it drains the list and appends text to the file
' named by _Filename; otherwise it runs the retention pass, first after about ten seconds and then
' once a day. Dispose cancels the worker and discards whatever is still queued.
Option Explicit On
Option Strict On
Option Infer Off

Imports ZenvaLio._File
Imports ZenvaLio._Date
Imports ZenvaLio._Folder
Imports ZenvaLio._Sync

Namespace _Log
''' <summary>
''' None has value 0, so _Write treats it the same as an omitted Type argument and adds no type tag;
''' any other member is written as its integer value.
''' </summary>
Public Enum EnumElementType
    None = 0
End Enum
''' <summary>
''' Logging system:<br/>
''' <b>Generate log:</b><br/> 
''' All events<br/>
''' Time<br/>
''' The description of the cause<br/>
''' <b>Delete old logs:</b><br/>
''' Automatically delete old logs after a period of time (user-selectable)<br/>
''' </summary>
Public Class CLog
    Implements IDisposable

#Region "I-Dispose"
    ''' <summary>
    ''' Set once cleanup has run, so repeated Dispose calls do nothing further.
    ''' </summary>
    Private disposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If
            ' Cleanup runs whether disposing is True or False; the managed branch above is empty.
            Call Local_Finalize()
            Me.disposed = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' State shared between callers of _Write and the background worker; the message list is
    ''' guarded by SyncLock on the list itself.
    ''' </summary>
    Private Structure S_Private
        Public oMaxDay As S_MaxDay
        Public oMsg As List(Of S_Msg)
        ''' <summary>
        ''' Raised by _Write after each enqueue and lowered by the worker once it has copied the
        ''' list; the worker only writes while it is set.
        ''' </summary>
        Public bQueueFull As Boolean
        ''' <summary>
        ''' Base folder for all log files; it defaults to C:\ and is changed only through _Path.
        ''' </summary>
        Public WriteToPath As String
    End Structure
    Private stPrivate As S_Private
    '----------------------------------------------------------------------------------------------------
    Private Structure S_MaxDay
        ''' <summary>
        ''' Start of the current retention wait in UTC, paired with its length in milliseconds:
        ''' 10000 before the first cleanup and 86400000 (one day) afterwards.
        ''' </summary>
        Public dStart As Date
        Public Interval As Long
    End Structure
    Private Structure S_Msg
        Public sValue As String
        ''' <summary>
        ''' Local time when _Write was called; it picks the day's file and the HH:mm:ss.fff prefix
        ''' of the line.
        ''' </summary>
        Public dDate As Date
    End Structure
    '----------------------------------------------------------------------------------------------------
    Private WithEvents bgw_Background As System.ComponentModel.BackgroundWorker = Nothing

    Private Enum EnumThreadState
        None
        [Running]
        Remove
        [End]
    End Enum
    Private oSyncLock As New CLock
    '----------------------------------------------------------------------------------------------------
    Sub New()
        'Set value for oSyncLock
        oSyncLock.TimeOutMS = 100
        stPrivate.oMsg = New List(Of S_Msg)
        stPrivate.WriteToPath = "C:\"
        stPrivate.oMaxDay.dStart = Date.UtcNow
        ' The first retention pass therefore runs about ten seconds after construction rather than
        ' a full day later.
        stPrivate.oMaxDay.Interval = 10000

        bgw_Background = New System.ComponentModel.BackgroundWorker
        bgw_Background.WorkerSupportsCancellation = True
        ' The worker starts at once and runs until cancelled, so messages can be queued straight
        ' after construction.
        bgw_Background.RunWorkerAsync()
    End Sub

    Private Sub Local_Finalize()
        Try
            ' CancelAsync only requests a stop; the DoWork loop sees CancellationPending on its
            ' next pass or on the next step of the write loop.
            If Me.bgw_Background.IsBusy = True Then
                Me.bgw_Background.CancelAsync()
            End If
            Me.bgw_Background.Dispose()
        Catch ex As Exception
        End Try
        bgw_Background = Nothing
        Try
            If Not stPrivate.oMsg Is Nothing Then
                ' Messages still queued but not yet drained by the worker are discarded here, not
                ' written.
                stPrivate.oMsg.Clear()
                stPrivate.oMsg = Nothing
            End If
            stPrivate.oMaxDay.dStart = Nothing
        Catch ex As Exception
        End Try
        oSyncLock = Nothing
    End Sub
    '----------------------------------------------------------------------------------------------------
    Public Property _Path As String
        Get
            Return stPrivate.WriteToPath
        End Get
        Set(ByVal Value As String)
            Try
                ' The comparison is case-insensitive against the normalized value, so setting the
                ' same folder again skips the create call. Any failure is swallowed, including one
                ' from folder creation after the new path was stored.
                If String.Compare(stPrivate.WriteToPath, _BackslashAdd(Value), True) <> 0 Then
                    stPrivate.WriteToPath = _BackslashAdd(Value)
                    If Not String.IsNullOrEmpty(stPrivate.WriteToPath) Then
                        Call modFolder._Create(stPrivate.WriteToPath)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Property _MaxDay As Integer
    ''' <summary>
    ''' Builds the full file name for a day. With prefix App_ and suffix _err, a message goes to the
    ''' _GetFolder folder for that date plus App_&lt;yyyyMMdd&gt;_err.txt. Omitting dDate uses the
    ''' current local time.
    ''' </summary>
    Public ReadOnly Property _Filename(Optional ByVal dDate As Date = Nothing) As String
        Get
            ' A Date default of Nothing equals DateTime.MinValue, so passing MinValue explicitly
            ' is also replaced by now.
            If dDate.Equals(Nothing) = True Then
                dDate = DateTime.Now
            End If

            Return String.Format("{0}{1}{2}{3}.txt", _
                                 _GetFolder(dDate), _FilePrefix, dDate.ToString("yyyyMMdd"), _FileSuffix)
        End Get
    End Property
    Public Property _FileSuffix As String = ""
    Public Property _FilePrefix As String = ""
    Public Property _SubPath As String = ""
    Public Property _MachineName As String = System.Environment.MachineName
    '----------------------------------------------------------------------------------------------------
    Private Function _GetFolder(ByVal dDate As Date) As String
        Dim sResult As String

        Dim sbs As New System.Text.StringBuilder
        ' The folder layout is base path, then four-digit year, then machine name. For example,
        ' base D:\Logs\ on machine PC1 gives D:\Logs\<yyyy>\PC1\.
        sbs.AppendFormat("{0}{1}\{2}\", _BackslashAdd(stPrivate.WriteToPath), dDate.Year.ToString("0000"), _MachineName)

        ' Optional subfolder below the machine folder; when it is empty, files sit directly in the
        ' machine folder.
        If Not String.IsNullOrEmpty(_SubPath) Then
            sbs.AppendFormat("{0}\", _SubPath)
        End If

        sResult = _BackslashAdd(sbs.ToString)

        sbs.Clear()
        sbs = Nothing

        Return sResult
    End Function
    '----------------------------------------------------------------------------------------------------
    Private Sub bgw_Background_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Background.DoWork
        Dim sbWrite As New System.Text.StringBuilder
        Dim sbTemp As New System.Text.StringBuilder
        Dim oMsg As S_Msg = New S_Msg
        Dim oldDate As Date = Nothing
        Dim bDateChange As Boolean
        Dim bIgnoreMsg As Boolean
        Dim iWriteIdx As Integer
        Dim lstMsg As List(Of S_Msg) = New List(Of S_Msg)
        '----------------------------------------------------------------------------------------------------
        Do
            Try
                If Me.bgw_Background Is Nothing = True OrElse Me.bgw_Background.CancellationPending = True Then
                    Exit Do
                End If
            Catch ex As Exception
            End Try

            If stPrivate.bQueueFull = True Then
                ' Messages are drained only while the base folder exists; otherwise they stay
                ' queued and are trimmed below.
                If modFolder._Exist(stPrivate.WriteToPath, 0) = True Then
                    bIgnoreMsg = False
                    bDateChange = False
                    Try
                        ' The list is copied and cleared in one locked step, so _Write can keep
                        ' adding while the copy is written without holding the lock.
                        SyncLock stPrivate.oMsg
                            lstMsg.AddRange(stPrivate.oMsg)
                            stPrivate.oMsg.Clear()
                        End SyncLock
                        stPrivate.bQueueFull = False
                    Catch ex As Exception
                        ' If copying fails, the batch is dropped rather than retried.
                        lstMsg.Clear()
                    End Try

                    ' Consecutive messages are grouped while their full timestamps are equal; a
                    ' different timestamp or the end of the list flushes the text gathered so far
                    ' to the file for the previous message's date. Example: A and B share a
                    ' millisecond and C comes later. A and B are written together when C is
                    ' reached, and C is written when the index passes the end, which also exits
                    ' this loop.
                    iWriteIdx = -1
                    Do
                        Try
                            If Me.bgw_Background Is Nothing = True OrElse Me.bgw_Background.CancellationPending = True Then
                                Exit Do
                            End If
                        Catch ex As Exception
                        End Try

                        iWriteIdx += 1
                        Try
                            If iWriteIdx < lstMsg.Count Then
                                oMsg = lstMsg(iWriteIdx)
                                ' oldDate is Nothing only for the first message of a batch, so
                                ' nothing is flushed before anything has been collected.
                                If oldDate.Equals(Nothing) = False Then
                                    If oMsg.dDate.Equals(oldDate) = False Then
                                        bDateChange = True
                                    End If
                                End If
                            Else
                                bDateChange = True
                                bIgnoreMsg = True
                            End If
                        Catch ex As Exception
                        End Try

                        If bDateChange = True Then
                            bDateChange = False
                            ' A flush needs both text and a known date, since the date picks the
                            ' target file.
                            If sbWrite.Length > 0 AndAlso oldDate.Equals(Nothing) = False Then
                                _ExecuteThread_Write(oldDate, sbWrite.ToString)
                                sbWrite.Clear()
                            End If
                        End If

                        If bIgnoreMsg = False Then
                            oldDate = Nothing

                            oldDate = oMsg.dDate
                            If oldDate.Equals(Nothing) = False Then
                                sbTemp.Clear()
                                sbTemp.AppendFormat("{0} {1}", oldDate.ToString("HH:mm:ss.fff"), oMsg.sValue)
                                sbWrite.AppendLine(sbTemp.ToString)
                            End If
                            oMsg = Nothing
                        Else
                            Exit Do
                        End If
                    Loop

                    ' Batch state is reset so the next drain starts with no previous date and an
                    ' empty buffer.
                    lstMsg.Clear()
                    sbTemp.Clear()
                    sbWrite.Clear()

                    oldDate = Nothing
                Else
                    ' With the folder missing, the queue is capped. Above 1000 entries, the oldest
                    ' 500 are replaced by one notice that keeps the 500th message's timestamp and
                    ' reports the count before trimming. From 1001 entries this leaves 502, so
                    ' each pass shrinks the queue by 499.
                    If stPrivate.oMsg.Count > 1000 Then
                        SyncLock stPrivate.oMsg
                            oMsg = stPrivate.oMsg(499)
                            oMsg.sValue = "..... Removed 500 messages from queue (" & stPrivate.oMsg.Count & " messages) : Folder " & stPrivate.WriteToPath & " not exist ......"
                            stPrivate.oMsg.RemoveRange(0, 500)
                            stPrivate.oMsg.Insert(0, oMsg)
                        End SyncLock
                    End If
                End If
            Else
                ' Retention runs only on passes with nothing pending, so a steady stream of
                ' messages can postpone it.
                If _ElapsedMilliseconds(stPrivate.oMaxDay.dStart) >= stPrivate.oMaxDay.Interval Then
                    Call _DeleteMaxDay()
                    ' After the first pass the wait becomes one day, measured from the UTC time
                    ' this pass finished.
                    stPrivate.oMaxDay.Interval = 86400000
                    stPrivate.oMaxDay.dStart = Nothing
                    stPrivate.oMaxDay.dStart = Date.UtcNow
                End If
            End If

            System.Threading.Thread.Sleep(30)
        Loop

        oMsg = Nothing
        oldDate = Nothing
        lstMsg.Clear()
        lstMsg = Nothing

        sbTemp.Clear()
        sbTemp = Nothing

        sbWrite.Clear()
        sbWrite = Nothing

        Try
            If Me.bgw_Background Is Nothing = False Then
                If Me.bgw_Background.CancellationPending = False Then
                    Me.bgw_Background.CancelAsync()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes one flushed block to the file for that date, creating the year and machine folder
    ''' first. If the folder can't be created the block is dropped, and errors are swallowed so the
    ''' worker keeps running.
    ''' </summary>
    Private Sub _ExecuteThread_Write(ByVal dDate As Date, ByVal Msg As String)
        Dim sFilename As String

        Try
            sFilename = Me._Filename(dDate)

            If modFolder._Create(modFile._GetFolder(sFilename)) Then
                Call _WriteText(sFilename, Msg, False, Nothing)
            End If
        Catch ex As Exception
        End Try

        sFilename = Nothing
    End Sub

    ''' <summary>
    ''' Queues a message and returns immediately; the text reaches disk on a later worker pass. The
    ''' stored text is the optional (Channel:x) and (Type:n) tags followed by Msg, so Channel net,
    ''' Type 2 and Msg up give (Channel:net)(Type:2)up. Always returns True, even if enqueueing
    ''' failed.
    ''' </summary>
    Public Function _Write(ByVal Msg As String, Optional ByVal Channel As String = "", Optional ByVal Type As EnumElementType = Nothing) As Boolean
        Dim bResult As Boolean
        Dim sbWrite As New System.Text.StringBuilder
        Dim oMsg As S_Msg = New S_Msg

        oMsg.dDate = DateTime.Now

        Try
            If Not String.IsNullOrEmpty(Channel) Then
                sbWrite.AppendFormat("(Channel:{0})", Channel)
            End If
            If Not Type = Nothing Then
                sbWrite.AppendFormat("(Type:{0})", CInt(Type))
            End If
        Catch ex As Exception
        End Try

        sbWrite.Append(Msg)

        oMsg.sValue = sbWrite.ToString
        Try
            SyncLock stPrivate.oMsg
                stPrivate.oMsg.Add(oMsg)
            End SyncLock
        Catch ex As Exception
        End Try
        ' The flag is set after the add, so once the worker sees it, the message is already in the
        ' list.
        stPrivate.bQueueFull = True
        bResult = True

        oMsg = Nothing
        sbWrite.Clear()
        sbWrite = Nothing

        Return bResult
    End Function

    ''' <summary>
    ''' Deletes this machine's log files dated before the cutoff day, which is now minus _MaxDay
    ''' days; zero or negative _MaxDay disables deletion. Only the two previous years' folders and
    ''' the cutoff year's folder are visited, so older years are never touched.
    ''' </summary>
    Private Sub _DeleteMaxDay()
        Dim dNow As Date = DateTime.Now
        Dim dEarly As Date = Nothing
        Dim sbPath As New System.Text.StringBuilder
        Dim iCnt As Integer
        Dim sSubFolder As String
        Dim vFiles() As String = Nothing


        If Me._MaxDay > 0 Then
            ' Any exception, for instance from a missing folder, stops the remaining deletions for
            ' this pass.
            Try

                ' All files matching the prefix and suffix are removed from the folders for two
                ' years ago and one year ago, in that order, when that whole year lies before the
                ' cutoff day's year; the cutoff's own year is left to the month and day passes.
                For iCnt = 2 To 1 Step -1
                    dEarly = dNow.AddYears(-iCnt)

                    If dEarly.Year < dNow.AddDays(-Me._MaxDay).Year Then
                        sbPath.Clear()
                        sbPath.AppendFormat("{0}{1}*{2}.txt", _GetFolder(dEarly), _FilePrefix, _FileSuffix)
                        modFile._List(sbPath.ToString, vFiles)
                        For Each sFile As String In vFiles
                            Call modFile._Delete(sFile)
                        Next
                    End If
                    dEarly = Nothing
                Next
                ' Example: a cutoff in month 3 on day 10 deletes files for months 01 and 02 of
                ' that year by wildcard, then days 01 through 09 of month 03 by exact name. The
                ' cutoff day and later days stay.
                dEarly = dNow.AddDays(-Me._MaxDay)

                dNow = Nothing
                dNow = dEarly
                dEarly = Nothing

                sSubFolder = Nothing
                ' The file-name stem is the prefix plus the year, so appending a two-digit month
                ' and * matches every day of that month.
                sSubFolder = _GetFolder(dNow) & _FilePrefix & dNow.Year.ToString("0000")
                For iCnt = 1 To dNow.Month - 1
                    sbPath.Clear()
                    sbPath.AppendFormat("{0}{1}*{2}.txt", sSubFolder, iCnt.ToString("00"), _FileSuffix)
                    modFile._List(sbPath.ToString, vFiles)
                    For Each sFile As String In vFiles
                        Call modFile._Delete(sFile)
                    Next
                Next

                sSubFolder = Nothing
                sSubFolder = _GetFolder(dNow) & _FilePrefix & dNow.Year.ToString("0000") & dNow.Month.ToString("00")
                For iCnt = 1 To dNow.Day - 1
                    sbPath.Clear()
                    sbPath.AppendFormat("{0}{1}{2}.txt", sSubFolder, iCnt.ToString("00"), _FileSuffix)
                    Call modFile._Delete(sbPath.ToString)
                Next

            Catch ex As Exception

            End Try
        End If

        sbPath.Clear()
        sbPath = Nothing

        sSubFolder = Nothing
        dEarly = Nothing
        dNow = Nothing
    End Sub
End Class
End Namespace
