' Collects log messages in memory and writes them to hourly text files on a BackgroundWorker
' started by the constructor, which also deletes old files once a day. _Write adds a timestamped
' item to _Parameter.Items under SyncLock and sets Changed. The worker polls every 30 ms, takes
' all queued items once Changed is set, and appends each run of equal-time items to the file named
' for that time. While Changed is clear it runs m_DeleteHistory on the cleanup timer. Dispose
' cancels the worker and drops the queue.
Imports System.ComponentModel
Imports System.Text

Namespace _Log

''' <summary>
''' 로그기록
''' </summary>
''' <remarks>
''' Imports ZenvaLio._Log
''' </remarks>
Public Class CLog
    Implements IDisposable

#Region "Dispose"
    ''' <summary>
    ''' Keeps MyClear from running twice when Dispose is called more than once.
    ''' </summary>
    Private disposed As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The disposing flag is ignored, so MyClear runs on the first call either way.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not (Me.disposed) Then
            Me.MyClear()

            Me.disposed = True
        End If
    End Sub
#End Region

#Region "Construct"
    ''' <summary>
    ''' One queued message: Text already holds any channel and type tags, and Time is the local time
    ''' of the _Write call that also picks the target file.
    ''' </summary>
    Private Structure LogItem
        Public Text As String
        Public Time As DateTime
    End Structure

    ''' <summary>
    ''' State shared by _Write and the worker thread: _Write adds to Items and sets Changed, and the
    ''' worker empties Items and clears Changed.
    ''' </summary>
    Private Structure ParamInfo
        Public Clean As CleanInfo
        Public Items As List(Of LogItem)

        Public Changed As Boolean
        Public Folder As String
    End Structure

    ''' <summary>
    ''' Cleanup timer: m_DeleteHistory runs once Interval milliseconds have passed since Start,
    ''' which is kept in UTC.
    ''' </summary>
    Private Structure CleanInfo
        Public Start As DateTime
        Public Interval As Long
    End Structure

    ''' <summary>
    ''' 생성자
    ''' </summary>
    Public Sub New()
        Me.bgw_Background = Nothing

        Me._Lock = New _Sync.CLock

        With Me
            ._FileSuffix = String.Empty
            ._FilePrefix = String.Empty

            ._SubPath = String.Empty
            ._MachineName = Environment.MachineName

            ._Lock.TimeOutMS = 100
        End With

        With Me._Parameter
            .Items = New List(Of LogItem)

            .Folder = "C:\Log\"

            ' The first cleanup comes 10000 ms after construction, and later ones 24 hours apart.
            .Clean.Start = DateTime.UtcNow
            .Clean.Interval = 10000
        End With

        Me.bgw_Background = New BackgroundWorker
        Me.bgw_Background.WorkerSupportsCancellation = True

        ' The worker starts at once and loops until it is cancelled or bgw_Background is set to
        ' Nothing.
        Me.bgw_Background.RunWorkerAsync()
    End Sub

#End Region

#Region "Finialize"
    Private _Parameter As ParamInfo

    Private WithEvents bgw_Background As BackgroundWorker

    ''' <summary>
    ''' Cancelling and setting bgw_Background to Nothing are the two conditions the DoWork loops
    ''' check to exit; items still queued are discarded, not written.
    ''' </summary>
    Private Sub MyClear()
        Try
            If Me.bgw_Background.IsBusy Then
                Me.bgw_Background.CancelAsync()
            End If

            Me.bgw_Background.Dispose()

        Catch ex As Exception
        End Try

        Me.bgw_Background = Nothing


        Try
            With Me._Parameter
                If .Items IsNot Nothing Then
                    ' After this, Items is Nothing, so a later _Write fails inside its SyncLock,
                    ' swallows the exception and drops the message.
                    .Items.Clear()
                    .Items = Nothing
                End If
            End With

            With Me._Parameter.Clean
                .Start = Nothing
            End With

        Catch ex As Exception
        End Try

        Me._Lock = Nothing

    End Sub
#End Region

#Region "Property"
    ''' <summary>
    ''' The value is normalised with _BackslashAdd and compared case-insensitively, so only a real
    ''' change replaces Folder and creates the directory; any exception leaves the old value.
    ''' </summary>
    Public Property _Path As String
        Get
            Return Me._Parameter.Folder
        End Get
        Set(ByVal value As String)
            Try
                If String.Compare(Me._Parameter.Folder, _Folder.modFolder._BackslashAdd(value), True) <> 0 Then
                    Dim strValue As String = _Folder.modFolder._BackslashAdd(value)
                    Me._Parameter.Folder = strValue
                    If Not String.IsNullOrEmpty(Me._Parameter.Folder) Then
                        _Folder.modFolder._Create(Me._Parameter.Folder)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Days of files to keep; 0 (the default) or less turns deletion off in m_DeleteHistory.
    ''' </summary>
    Public Property _MaxDay As Integer
        Get
            Return Me._MaxDayValue
        End Get
        Set(ByVal value As Integer)
            Me._MaxDayValue = value
        End Set
    End Property

    ''' <summary>
    ''' 로그파일명 생성
    ''' </summary>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public ReadOnly Property _Filename(Optional ByVal dDate As DateTime = #12:00:00 AM#) As String
        Get
            ' The default #12:00:00 AM# literal equals DateTime.MinValue, so calling without a
            ' date names the file for the current hour.
            If dDate.Equals(DateTime.MinValue) = True Then
                dDate = DateTime.Now
            End If

            ' Example: prefix "A", suffix ".log", 2024-03-05 14:20 gives the date folder followed
            ' by "A_20240305_14.log", one file per hour.
            Dim strReturn As String = String.Format("{0}{1}_{2}{3}", Me.idx_Foldername(dDate), Me._FilePrefix, dDate.ToString("yyyyMMdd_HH"), Me._FileSuffix)  '정상

            Return strReturn
        End Get
    End Property

    Public Property _FileSuffix As String
        Get
            Return Me.m_FileSuffix
        End Get
        Set(ByVal value As String)
            Me.m_FileSuffix = value
        End Set
    End Property


    Public Property _FilePrefix As String
        Get
            Return Me.m_FilePrefix
        End Get
        Set(ByVal value As String)
            Me.m_FilePrefix = value
        End Set
    End Property

    Public Property _SubPath As String
        Get
            Return Me.m_SubPath
        End Get
        Set(ByVal value As String)
            Me.m_SubPath = value
        End Set
    End Property


    Public Property _MachineName As String
        Get
            Return Me.m_MachineName
        End Get
        Set(ByVal value As String)
            Me.m_MachineName = value
        End Set
    End Property

#End Region

#Region "Field"
    Private _Lock As _Sync.CLock
    Private _MaxDayValue As Integer

    Private m_FileSuffix As String
    Private m_FilePrefix As String
    Private m_SubPath As String
    Private m_MachineName As String
#End Region

#Region "Method"
    ''' <summary>
    ''' Builds Folder, then "/" and the year, then "/" and _MachineName, then "/" and _SubPath if
    ''' set, and passes the result through _BackslashAdd; the filename and deletion patterns all
    ''' start with this.
    ''' </summary>
    Private Function idx_Foldername(ByVal dDate As DateTime) As String
        Dim stbFolder As New StringBuilder

        ' "00" pads to at least two digits, so a year such as 2024 stays four digits.
        stbFolder.AppendFormat("{0}/{1}/{2}", _Folder.modFolder._BackslashAdd(Me._Parameter.Folder), dDate.Year.ToString("00"), Me._MachineName)

        If String.IsNullOrEmpty(Me._SubPath) = False Then
            stbFolder.AppendFormat("/{0}", Me._SubPath)
        End If

        Dim strReturn As String = _Folder.modFolder._BackslashAdd(stbFolder.ToString())

        stbFolder.Clear()
        stbFolder = Nothing

        Return strReturn
    End Function

    ''' <summary>
    ''' Worker loop: idle cleanup, guarding the queue while Folder is missing, or taking and writing
    ''' the queue, then a 30 ms sleep.
    ''' </summary>
    Private Sub bgw_Background_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles bgw_Background.DoWork
        Dim stbMsg As New StringBuilder
        Dim stbWriteBuffer As New StringBuilder
        Dim istCacheWrite As New LogItem
        Dim dateTemp As DateTime = Nothing

        Dim bEmpty As Boolean
        Dim bWrite As Boolean
        Dim intIndex As Integer
        Dim alsCopy As New List(Of LogItem)

        While True
            Try
                If Me.bgw_Background Is Nothing = True Then
                    Exit While
                End If

                If Me.bgw_Background.CancellationPending = True Then
                    Exit While
                End If
            Catch ex As System.Exception
            End Try


            With Me._Parameter
                ' Nothing queued: only the cleanup timer is checked.
                If .Changed = False Then
                    If _Date.modDate._ElapsedMilliseconds(.Clean.Start) >= .Clean.Interval Then
                        Me.m_DeleteHistory()

                        ' 86400000 ms is 24 hours, so after the first run cleanup repeats daily.
                        .Clean.Interval = 86400000
                        .Clean.Start = DateTime.MinValue
                        .Clean.Start = DateTime.UtcNow
                    End If

                    Threading.Thread.Sleep(30)
                    Continue While
                End If

                ' While Folder does not exist nothing is written. Changed stays True, so the
                ' worker keeps returning here instead of running cleanup.
                If _Folder.modFolder._Exist(.Folder, 0) = False Then
                    If .Items.Count > 1000 Then
                        SyncLock .Items
                            ' With more than 1000 items, the 500 oldest are dropped and item 499
                            ' is reused as a marker holding the count and folder. It keeps its own
                            ' timestamp. Example: 1001 items become 501.
                            istCacheWrite = .Items(499)
                            istCacheWrite.Text = "삭제 : " & .Items.Count & " / <" & .Folder & "> 폴더 없음"
                            .Items.RemoveRange(0, 500)
                            .Items.Insert(0, istCacheWrite)
                        End SyncLock
                    End If


                    Threading.Thread.Sleep(30)
                    Continue While
                End If

                bEmpty = False
                bWrite = False
                Try
                    ' Items are moved to a local list under the lock so _Write can keep adding
                    ' while the file is written.
                    SyncLock .Items
                        alsCopy.AddRange(.Items)
                        .Items.Clear()
                    End SyncLock
                    .Changed = False
                Catch ex As Exception
                    alsCopy.Clear()
                End Try


                '데이타 처리
                intIndex = -1
                ' Walks the copy, collecting lines into stbWriteBuffer and writing the buffer
                ' whenever the next item's Time differs from the previous one. Each file write
                ' therefore holds items with identical timestamps, and the file comes from that
                ' shared time.
                While True
                    Try
                        If Me.bgw_Background Is Nothing = True Then
                            Exit While
                        End If

                        If Me.bgw_Background.CancellationPending = True Then
                            Exit While
                        End If
                    Catch ex As System.Exception
                    End Try

                    intIndex += 1

                    Try
                        If intIndex < alsCopy.Count Then
                            istCacheWrite = alsCopy(intIndex)

                            If dateTemp.Equals(DateTime.MinValue) = False Then
                                If istCacheWrite.Time.Equals(dateTemp) = False Then
                                    bWrite = True
                                End If
                            End If

                        Else
                            ' Past the last item: forces a final write of the buffer and ends the
                            ' walk. For an empty copy the buffer is empty and nothing is written.
                            bWrite = True
                            bEmpty = True
                        End If
                    Catch ex As Exception
                    End Try

                    If bWrite = True Then
                        bWrite = False
                        If stbWriteBuffer.Length > 0 Then
                            If dateTemp.Equals(DateTime.MinValue) = False Then
                                ' dateTemp still holds the previous item's time here, so the
                                ' buffer goes to the file for the hour those lines belong to.
                                m_WriteFile(dateTemp, stbWriteBuffer.ToString)
                                stbWriteBuffer.Clear()
                            End If
                        End If
                    End If

                    If bEmpty = True Then
                        Exit While
                    Else
                        dateTemp = DateTime.MinValue
                        dateTemp = istCacheWrite.Time

                        If dateTemp.Equals(DateTime.MinValue) = False Then
                            stbMsg.Clear()
                            ' The time and text are joined without a separator, e.g.
                            ' "14:20:05.123<dim>CH1<dim>message".
                            stbMsg.AppendFormat("{0}{1}", dateTemp.ToString("HH:mm:ss.fff"), istCacheWrite.Text)
                            stbWriteBuffer.AppendLine(stbMsg.ToString)
                        End If
                    End If

                    istCacheWrite = Nothing
                End While

                alsCopy.Clear()

                stbMsg.Clear()
                stbWriteBuffer.Clear()

                dateTemp = DateTime.MinValue
            End With


            Threading.Thread.Sleep(30)
        End While

        istCacheWrite = Nothing
        dateTemp = DateTime.MinValue

        alsCopy.Clear()
        alsCopy = Nothing

        stbMsg.Clear()
        stbMsg = Nothing

        stbWriteBuffer.Clear()
        stbWriteBuffer = Nothing

        Try
            ' Marks the worker as cancelled when the loop ended for another reason.
            If Me.bgw_Background IsNot Nothing AndAlso Not Me.bgw_Background.CancellationPending Then
                Me.bgw_Background.CancelAsync()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Derives the hourly filename, makes sure its folder exists, and writes the text; any
    ''' exception is swallowed and the lines are lost.
    ''' </summary>
    Private Sub m_WriteFile(ByVal dateValue As DateTime, ByVal textValue As String)
        Dim strFilename As String

        Try
            strFilename = Me._Filename(dateValue)

            If _Folder.modFolder._Create(_File.modFile._GetFolder(strFilename)) = True Then
                _File.modFile._WriteText(strFilename, textValue)
            End If
        Catch ex As Exception
        End Try

        strFilename = Nothing
    End Sub

    ''' <summary>
    ''' 로그입력
    ''' </summary>
    ''' <param name="Msg">메시지</param>
    ''' <param name="Channel">구분자</param>
    ''' <param name="Type">alarm type</param>
    ''' <returns></returns>
    Public Function _Write(ByVal Msg As String, Optional ByVal Channel As String = "", Optional ByVal Type As EnumElementType = EnumElementType.None) As Boolean
        ' Always returns True, even when the item could not be queued.
        Dim stbMsg As New System.Text.StringBuilder
        Dim istCache As New LogItem

        istCache.Time = System.DateTime.Now

        Try
            '구분자
            If String.IsNullOrEmpty(Channel) = False Then
                ' Channel and type are stored inline as tag pairs ahead of the message, e.g.
                ' "<dim>CH1<dim><type>3<type>text", with the enum written as its integer value.
                stbMsg.AppendFormat("<dim>{0}<dim>", Channel)
            End If

            '타입
            If Type <> EnumElementType.None Then
                stbMsg.AppendFormat("<type>{0}<type>", CType(Type, Integer))
            End If
        Catch ex As Exception
        End Try

        stbMsg.Append(Msg)

        istCache.Text = stbMsg.ToString()

        Try
            SyncLock Me._Parameter.Items
                Me._Parameter.Items.Add(istCache)
            End SyncLock
        Catch ex As Exception
        End Try

        ' Changed is set outside the lock after the add, so the worker only sees Changed once the
        ' item is already in Items.
        Me._Parameter.Changed = True

        istCache = Nothing

        stbMsg.Clear()
        stbMsg = Nothing

        Return True
    End Function

#End Region

#Region "삭제"
    ''' <summary>
    ''' Deletes log files older than _MaxDay days by wildcard patterns built from idx_Foldername,
    ''' which places the year in the folder path.
    ''' </summary>
    Private Sub m_DeleteHistory()
        Dim intLoop As Integer
        Dim intYear As Integer
        Dim intMonth As Integer

        Dim strFolder As String
        Dim strFilename As String

        Dim dateDelete As DateTime = Nothing
        Dim dateCurrent As DateTime = Nothing
        Dim stbFilename As New System.Text.StringBuilder
        Dim vFiles() As String = Nothing

        dateCurrent = DateTime.Now

        If Me._MaxDay > 0 Then
            Try
                '년폴더 삭제, when that whole year lies before the cutoff's year
                For intLoop = 2 To 1 Step -1
                    dateDelete = dateCurrent.AddYears(0 - intLoop)

                    ' Example: now 2024-01-10, _MaxDay 30, cutoff 2023-12-11. Year 2022 is deleted
                    ' and 2023 is kept for the month and day passes.
                    If dateDelete.Year < dateCurrent.AddDays(0 - Me._MaxDay).Year Then
                        stbFilename.Clear()
                        stbFilename.AppendFormat("{0}{1}_*{2}" _
                                                , Me.idx_Foldername(dateDelete) _
                                                , Me._FilePrefix _
                                                , Me._FileSuffix)

                        _File.modFile._List(stbFilename.ToString(), vFiles)
                        For Each sFile As String In vFiles
                            _File.modFile._Delete(sFile)
                        Next
                    End If

                    dateDelete = DateTime.MinValue
                Next

                ' From here dateCurrent holds the cutoff date, now minus _MaxDay days.
                dateDelete = dateCurrent.AddDays(0 - Me._MaxDay)

                dateCurrent = DateTime.MinValue
                dateCurrent = dateDelete
                dateDelete = DateTime.MinValue

                '월폴더 삭제
                strFolder = String.Empty
                strFolder = Nothing

                ' Pattern prefix for the cutoff's year; the loop adds the month, e.g. "A_2023" +
                ' "11" + "*" + suffix.
                strFolder = Me.idx_Foldername(dateCurrent) & Me._FilePrefix & "_" & dateCurrent.Year.ToString("00")

                intYear = dateCurrent.Month - 1

                ' Deletes months 1 through the month before the cutoff in the cutoff's year; for a
                ' January cutoff the loop does not run.
                For intLoop = 1 To intYear Step 1
                    stbFilename.Clear()

                    stbFilename.AppendFormat("{0}{1}*{2}", strFolder, intLoop.ToString("00"), Me._FileSuffix)
                    _File.modFile._List(stbFilename.ToString(), vFiles)
                    For Each sFile As String In vFiles
                        _File.modFile._Delete(sFile)
                    Next
                Next

                '일폴더 삭제
                strFilename = String.Empty
                strFilename = Nothing

                ' Pattern prefix for the cutoff's month, e.g. "A_202312", to which each day number
                ' is appended.
                strFilename = Me.idx_Foldername(dateCurrent) & Me._FilePrefix & "_" & dateCurrent.Year.ToString("00") & dateCurrent.Month.ToString("00")

                intMonth = dateCurrent.Day - 1

                ' Deletes days 1 through the day before the cutoff, so with cutoff 2023-12-11 days
                ' 01 to 10 go and files from the 11th on are kept.
                For intLoop = 1 To intMonth Step 1
                    stbFilename.Clear()

                    stbFilename.AppendFormat("{0}{1}_*{2}", strFilename, intLoop.ToString("00"), Me._FileSuffix)
                    _File.modFile._List(stbFilename.ToString(), vFiles)
                    For Each sFile As String In vFiles
                        _File.modFile._Delete(sFile)
                    Next
                Next

            Catch ex As Exception

            End Try
        End If

        stbFilename.Clear()
        stbFilename = Nothing

        strFolder = String.Empty
        strFilename = String.Empty

        dateDelete = Nothing
        dateCurrent = Nothing
    End Sub
#End Region

End Class
End Namespace
