' Sends payloads over a UDP sender one at a time from a queue, splitting acknowledged payloads
' into segments and waiting for each segment's acknowledgement before going on. Callers enqueue
' through _Send, _Insert or _Send_Async and get back an ID, while a background worker started in
' the constructor repeatedly runs _Exec_ReSend under a lock on _ToSend; that pass starts the head
' item, then resends it or drops it when its stopwatch passes a timeout taken from the per-size
' statistics in _Stats. Acknowledgements come from oSend or, on a separate port, from oReceiveAck,
' and DataRECEIVED_ACK matches them against the head item, feeds the measured time back into
' _Stats and raises _evSend End once the last segment is confirmed. The _zDBg flags are shared by
' these threads: runAck tells whether the head is in flight, and runTimer_Processing makes the
' resend pass stand aside while an acknowledgement is being handled.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenvaLio._Misc
Imports ZenvaLio._Misc.modMiscellaneous
Imports ZenvaLio._Udp
Imports ZenvaLio._Zip

Namespace _UdpBigData
''' <summary>
''' This class is a complex version of CSend in UDP namespace, with the same functionality but for sending largest data among the computers
''' </summary>
''' <remarks></remarks>
Partial Public Class CSend

    ''' <summary>
    ''' When False and the target is not a broadcast address, _Connect opens oReceiveAck on a port
    ''' from 29050 to 29200 and acknowledgements are taken from there; when True they are read from
    ''' oSend's own receive event.
    ''' </summary>
    Public Property _AcknowledgeOnSameChannel As Boolean = True
    ''' <summary>
    ''' Define the max size of the packet.
    ''' A value greater than 64000 could be a risk and not suggested
    ''' A value smaller than the segmentation packet increase reliability but decrease speed.
    ''' Segmentation is used, and is managed as a queue of not confirmed data to be send, but if the connection is timeout we need to resend it
    ''' </summary>
    ''' <remarks></remarks>
    Public Property _MaxSize As Int64 = 35000

    ''' <summary>
    ''' Segment size used while runSend_IsSegmented is set, because _QueueToSend_Add passes that
    ''' flag as the IsAck argument that Init uses to choose between this and _MaxSize.
    ''' </summary>
    Public Property _MaxSize_Async As Int64 = 15000
    ''' <summary>
    ''' Number of transmissions of the head item's current step before it is dropped: Count starts
    ''' at 1, so with 3 it is resent twice and removed on the third timeout.
    ''' </summary>
    Public Property _MaxTryToSend As Integer = 3
    ''' <summary>
    ''' Milliseconds the background loop sleeps between two resend passes.
    ''' </summary>
    Public Property _TimerSleep As Integer = 10
    ''' <summary>
    ''' Backed by _zDBg.runTimer_IsActive; setting it starts the background worker if idle, and
    ''' clearing it requests cancellation, which the DoWork loop sees before its next pass.
    ''' </summary>
    Public Property _InternalTimer As Boolean
        Get
            Return _zDBg.runTimer_IsActive
        End Get
        Set(value As Boolean)
            _zDBg.runTimer_IsActive = value
            If _zDBg.runTimer_IsActive Then
                If Not bgw_Background.IsBusy Then
                    bgw_Background.RunWorkerAsync()
                End If
            Else
                If bgw_Background.IsBusy Then
                    bgw_Background.CancelAsync()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flags shared by the caller thread, the background worker and the acknowledgement handlers;
    ''' being a structure field, they are read and written in place on this instance.
    ''' </summary>
    Private _zDBg As _sDBg
    ''' <summary>
    ''' Timeout statistics indexed by payload size in thousands of characters or bytes, 71 buckets
    ''' filled in the constructor.
    ''' </summary>
    Private _Stats As List(Of _cStats)
    ''' <summary>
    ''' Queue of pending items; index 0 is always the one being sent or acknowledged, and the list
    ''' itself is the lock object used by every queue operation.
    ''' </summary>
    Private _ToSend As List(Of _sByteToSend)
    ''' <summary>
    ''' One stopwatch entry per transmission in flight, matched to queue items by Guid.
    ''' </summary>
    Private _ListTimerSent As List(Of _cTimerSent)
    Private _Zip As GZipStream

    Private Structure _sDBg
        Dim runAck As _enumRunAck
        Dim runTimer_IsActive As Boolean
        Dim runSend_IsSegmented As Boolean
        Dim runTimer_Processing As Boolean
    End Structure

    ''' <summary>
    ''' Learns an acknowledgement timeout for one size bucket from measured round-trip times in
    ''' milliseconds.
    ''' </summary>
    Private Class _cStats
        Public ID As Integer
        Public CheckTimeOut As Int64
        Public CheckTimeOut_Max As Int64
        Public Max As Integer
        Public Sent As Long
        Dim aTimeStamp As List(Of Integer)
        Public Sub New()
            Max = 100
            Sent = 5
            aTimeStamp = New List(Of Integer)
        End Sub
        ''' <summary>
        ''' Records one measured acknowledgement time and recomputes CheckTimeOut straight away.
        ''' </summary>
        Public Sub TimeStamp_Update(iTimer As Integer)
            aTimeStamp.Add(iTimer)
            TimeStamp_Calculate()
        End Sub
        Private Sub TimeStamp_Calculate()
            ' Sent acts as a prior value for the average; it starts at 5 and is replaced by
            ' CheckTimeOut only when it is zero.
            If Me.Sent = 0 Then Me.Sent = Me.CheckTimeOut

            ' Only the most recent 1000 samples are kept, so the average follows recent
            ' conditions.
            If Me.aTimeStamp.Count > 1000 Then
                Me.aTimeStamp.RemoveRange(0, Me.aTimeStamp.Count - 1000)
            End If

            Dim _Sum As Integer
            For i As Integer = 0 To Me.aTimeStamp.Count - 1
                _Sum = _Sum + Me.aTimeStamp(i)
            Next

            Try
                Dim _Avg As Int64
                ' Weighted mean where the prior Sent counts as Max samples, then scaled by 1.5:
                ' with Sent 5, Max 100 and one sample of 40, (40 + 500) / 101 rounds to 5, 5 * 1.5
                ' = 7.5 rounds to even 8, so CheckTimeOut becomes 8. An average of 0 gives 2 and
                ' the floor of 5 applies; any exception also sets 5.
                _Avg = CType(((_Sum + (Me.Sent * Max)) / (Me.aTimeStamp.Count + Max)), Int64)
                Dim _New As Int64
                _New = CType((_Avg * 1.5), Int64)
                If _New <= _Avg Then _New = _Avg + 2
                Me.CheckTimeOut = Math.Max(5, _New)
            Catch ex As Exception
                Me.CheckTimeOut = 5
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Stopwatch for one transmission; Seconds holds the _Stats bucket index, not a time, and Count
    ''' is how many times the item has been sent.
    ''' </summary>
    Private Class _cTimerSent
        Public Guid As String
        Public Seconds As Integer
        Public MSTimer As Stopwatch
        Public Count As Integer
        Public Sub New(IDS As String, iSeconds As Integer)
            Me.MSTimer = New Stopwatch
            Me.Guid = IDS
            Me.Seconds = iSeconds
            Me.Count = 1
            Me.MSTimer.Restart()
        End Sub
        Public Sub Reset()
            Try
                Me.MSTimer.Reset()
            Catch ex As Exception

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One queued payload, either text in Data or bytes in ByteData, with its segment boundaries
    ''' and the index of the segment currently confirmed.
    ''' </summary>
    Private Class _sByteToSend
        Public MaxSize As Long
        Public MaxSize_Async As Long
        Public Guid As String
        Public Data As String
        Public ByteData As List(Of Byte)
        Public Length As Integer

        Public Index_Confirmed As Integer
        Public Segments As Integer
        Public AddAck As Boolean
        Public IsAcknowledged As Boolean
        Private SegList_Start As List(Of Integer)
        Private SegList_Stop As List(Of Integer)

        Public Sub New(sValue As String, AddA As Boolean, IsAck As Boolean, MaxSize As Int64, MaxSize_Async As Int64)
            Me.Guid = modMiscellaneous._Guid_Get()
            Data = String.Empty
            SegList_Start = New List(Of Integer)
            SegList_Stop = New List(Of Integer)
            Me.Data = sValue
            Me.Length = sValue.Length
            Me.AddAck = AddA
            Me.IsAcknowledged = IsAck

            Me.MaxSize = MaxSize
            Me.MaxSize_Async = MaxSize_Async
            Init()
        End Sub

        Public Sub New(vByte As Byte(), AddA As Boolean, IsAck As Boolean, MaxSize As Int64, MaxSize_Async As Int64)
            Me.Guid = modMiscellaneous._Guid_Get()
            Data = String.Empty
            SegList_Start = New List(Of Integer)
            SegList_Stop = New List(Of Integer)
            ByteData = New List(Of Byte)
            Me.ByteData.AddRange(vByte)
            Me.Length = Me.ByteData.Count
            Me.AddAck = AddA
            Me.IsAcknowledged = IsAck

            Me.MaxSize = MaxSize
            Me.MaxSize_Async = MaxSize_Async
            Init()
        End Sub

        ''' <summary>
        ''' Splits the payload into inclusive [start, stop] ranges of _Def units: Length 80000 with
        ''' _Def 35000 gives 0-34999, 35000-69999 and 70000-79999, so Segments is 3. Without AddAck
        ''' a single range covers everything; an empty payload then gives one range ending at -1,
        ''' while with AddAck it gives no segments.
        ''' </summary>
        Private Sub Init()
            Dim X1 As Integer
            Dim X2 As Integer
            Dim _Def As Integer
            If Me.IsAcknowledged Then
                _Def = CInt(Me.MaxSize_Async)
            Else
                _Def = CInt(Me.MaxSize)
            End If
            If _Def = 0 Then _Def = 2000

            SegList_Start.Clear()
            SegList_Stop.Clear()
            If Me.AddAck Then
                Do Until X1 >= Length
                    X2 = Math.Min(X1 + _Def, Length) - 1
                    SegList_Start.Add(X1)
                    SegList_Stop.Add(X2)
                    X1 = X2 + 1
                Loop
            Else
                SegList_Start.Add(0)
                SegList_Stop.Add(Length - 1)
            End If

            Me.Segments = SegList_Start.Count
        End Sub

        ''' <summary>
        ''' Index_Confirmed is 1-based; returns the bounds of that segment and leaves X1 and X2
        ''' untouched when the index is past the last segment or there are no segments.
        ''' </summary>
        Public Sub _ConfirmedAck(ByRef X1 As Integer, ByRef X2 As Integer)

            If Me.Index_Confirmed <= Me.Segments AndAlso Me.Segments > 0 Then
                X1 = SegList_Start(Me.Index_Confirmed - 1)
                X2 = SegList_Stop(Me.Index_Confirmed - 1)
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Header fields parsed from a big-data message by _GetBigDataInfo.
    ''' </summary>
    Private Structure _Result
        Public Guid As String
        Public TimeStamp As DateTime
        Public Index_Confirmed As Integer
        Public Segments As Integer
        Public Length As Integer
    End Structure

    Private Enum _enumRunAck
        ReadyToSend
        Sending
    End Enum

    Public Sub New()
        oSend = New ZenvaLio._Udp.CSend()

        oReceiveAck = New CReceive()
        bgw_Background = New ComponentModel.BackgroundWorker()

        _Stats = New List(Of _cStats)
        Me._ToSend = New List(Of _sByteToSend)
        Me._ListTimerSent = New List(Of _cTimerSent)

        _Zip = New GZipStream
        bgw_Background.WorkerSupportsCancellation = True

        Dim i As Integer
        ' Creates buckets 0 to 70; buckets 0 to 5 start at 30 ms and the rest at 80 ms, and
        ' CheckTimeOut_Max is never changed by TimeStamp_Calculate, so segmented sending uses
        ' these fixed values.
        For i = 0 To 70
            Me._Stats.Add(New _cStats)
            With Me._Stats(i)
                .ID = i
                Select Case i
                    Case 0 To 1
                        .CheckTimeOut = 30
                        .CheckTimeOut_Max = 30

                    Case 2 To 5
                        .CheckTimeOut = 30
                        .CheckTimeOut_Max = 30

                    Case Else
                        .CheckTimeOut = 80
                        .CheckTimeOut_Max = 40
                End Select
            End With
        Next

        ' Starts the background worker, so the queue is processed as soon as items are added.
        Me._InternalTimer = True
    End Sub

    Public ReadOnly Property _IsConnected As Boolean
        Get
            Try
                Return oSend._IsConnected()
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property _Local As ZenvaLio._Udp.S_Connection
        Get
            Try
                Return oSend._Local
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    Public ReadOnly Property _Remote As ZenvaLio._Udp.S_Connection
        Get
            Try
                Return oSend._Remote
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    Public ReadOnly Property _Status As ZenvaLio._Udp.CSend.EnumIpStatus
        Get
            Try
                Return oSend._Status
            Catch ex As Exception
                ' On failure Nothing converts to the enum's zero value.
                Return Nothing
            End Try
        End Get
    End Property

    Public Property _Key As String
        Get
            Try
                Return oSend._Key
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(value As String)
            Try
                oSend._Key = value
            Catch ex As Exception

            End Try

        End Set
    End Property

    Public Sub _Connect(Address As String, Port As Integer)

        Try

            ' A broadcast target switches to segmented mode: smaller chunks via _MaxSize_Async,
            ' fixed timeouts from CheckTimeOut_Max and no separate acknowledgement port.
            If Address.IndexOf(b.fe(-1331659608)) >= 0 OrElse Address.IndexOf("255.255.255.255") >= 0 Then
                _zDBg.runSend_IsSegmented = True
            Else
                _zDBg.runSend_IsSegmented = False
            End If

            oSend._Connect(Address, Port, True)

            If Not _zDBg.runSend_IsSegmented AndAlso Not _AcknowledgeOnSameChannel Then
                ' Tries each port from 29050 upward and keeps the first one oReceiveAck reports as
                ' connected; if none connect the loop ends at 29200 without error.
                Dim _Port As Integer = 29050
                For _Port = _Port To 29200
                    oReceiveAck._Connect(_Port)
                    If oReceiveAck._IsConnected() Then
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Sub _Disconnect()
        Try
            oSend._Disconnect()
        Catch ex As Exception

        End Try
        Try
            oReceiveAck._Disconnect()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub oSend__evConnect(Key As String) Handles oSend._evConnect
        RaiseEvent _evConnect(Key)
    End Sub

    Private Sub oSend__evDisconnect(Key As String) Handles oSend._evDisconnect
        RaiseEvent _evDisconnect(Key)
    End Sub

    Private Sub oSend__evError(Key As String, Type As ZenvaLio._Udp.CSend.EnumSendError, Value As String) Handles oSend._evError
        Dim oResult As _Result
        oResult = New _Result
        oResult.Guid = String.Empty
        ' _GetBigDataInfo takes Value ByRef and cuts it down to the payload after the header, so
        ' the error event carries the payload together with the Guid.
        If _IsBigData(Value) Then
            _GetBigDataInfo(Value, oResult)
        End If
        RaiseEvent _evError(Key, oResult.Guid, Type, Value)
        oResult = Nothing
    End Sub

    Private Sub oSend__evReceive(Key As String, oData As ZenvaLio._Udp.CSend.S_ReceiveData) Handles oSend._evReceive
        Me.DataRECEIVED_ACK(Key, oData)
    End Sub

#Region "Managing ReceiveACK"
    Private Sub oReceiveAck__evReceive(Key As String, oData As CReceive.S_ReceiveData) Handles oReceiveAck._evReceive
        Dim oResult As ZenvaLio._Udp.CSend.S_ReceiveData = Nothing

        ' Repackages the acknowledgement as oSend's receive type so both channels go through
        ' DataRECEIVED_ACK; it is dropped when acknowledgements are expected on the same channel.
        If Not _AcknowledgeOnSameChannel Then
            ' Arrivato sulla porta 29050
            oResult.Sender = oData.Sender
            oResult.Value = oData.Value
            Dim sKey As String = oSend._Key

            Me.DataRECEIVED_ACK(sKey, oResult)
            oResult = Nothing
            sKey = Nothing
        End If
    End Sub
#End Region



    Private Sub DataRECEIVED_ACK(Key As String, oData As ZenvaLio._Udp.CSend.S_ReceiveData)
        Dim iValue As Integer
        Dim lElapsed As Long
        Dim iFound As Integer
        Dim oResult As _Result = New _Result

        Dim sData As String = String.Empty

        If _IsBigData(oData.Value) Then

            ' Set before waiting for the lock so _Exec_ReSend skips its timeout checks while this
            ' acknowledgement is handled.
            _zDBg.runTimer_Processing = True
            SyncLock Me._ToSend
                Try
                    _GetBigDataInfo(oData.Value, oResult)

                    iValue = _ListTimerSent.FindIndex(Function(p) p.Guid = oResult.Guid)

                    If Not iValue < 0 Then
                        Try
                            lElapsed = _ListTimerSent(iValue).MSTimer.ElapsedMilliseconds
                            iFound = Me._ToSend.FindIndex(Function(p) p.Guid = oResult.Guid)

                            ' Only an acknowledgement for the head item counts; items further back
                            ' have not been sent yet.
                            If iFound = 0 Then

                                ' The acknowledgement must name the same Guid, segment index and
                                ' segment count as the head, so a late answer for an earlier step
                                ' or an earlier resend is ignored.
                                If String.Compare(_ToSend(iFound).Guid, oResult.Guid, StringComparison.Ordinal) = 0 AndAlso oResult.Index_Confirmed = _ToSend(iFound).Index_Confirmed AndAlso oResult.Segments = _ToSend(iFound).Segments Then
                                    If oResult.Index_Confirmed = oResult.Segments Then
                                        ' Successful
                                        Try
                                            If _ToSend(iFound).ByteData Is Nothing Then
                                                sData = _ToSend(iFound).Data
                                            Else
                                                sData = Text.Encoding.Default.GetString(_ToSend(iFound).ByteData.ToArray)
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        ' Raise event on Confirm only for the last one
                                        Try
                                            RaiseEvent _evSend(Key, oResult.Guid, ZenvaLio._Udp.EnumSendStatus.End, sData)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    Try

                                        ' The measured round trip trains the bucket this
                                        ' transmission was timed against, and removing the timer
                                        ' lets the next step start with a fresh one.
                                        Me._Stats(Me._ListTimerSent(iValue).Seconds).TimeStamp_Update(CInt(lElapsed))
                                        Me._ListTimerSent(iValue).Reset()
                                        Me._ListTimerSent.RemoveAt(iValue)
                                        If oResult.Index_Confirmed = oResult.Segments Then
                                            Me._ToSend.RemoveAt(iFound)
                                        End If

                                    Catch ex As Exception

                                    End Try
                                    ' Releases the sender so the next _Exec_ReSend pass sends the
                                    ' following segment or the next queued item.
                                    _zDBg.runAck = _enumRunAck.ReadyToSend
                                End If
                            End If

                        Catch ex As Exception

                        End Try
                    End If

                Catch ex As Exception

                End Try
            End SyncLock
            _zDBg.runTimer_Processing = False

        Else

            ' Rising standard event (not made by the class)
            RaiseEvent _evReceive(Key, String.Empty, oData)

        End If

        oResult = Nothing
        sData = Nothing
    End Sub

    Private Sub oSend__evSend(Key As String, Status As ZenvaLio._Udp.EnumSendStatus, Value As String) Handles oSend._evSend
        Dim oResult As _Result

        oResult = New _Result
        Select Case Status
            Case ZenvaLio._Udp.EnumSendStatus.Start
                ' For big data only the first segment's Start is reported, with the item's Guid
                ' and the payload stripped of its header.
                If Not _IsBigData(Value) Then
                    RaiseEvent _evSend(Key, String.Empty, Status, Value)
                Else
                    _GetBigDataInfo(Value, oResult)
                    If oResult.Index_Confirmed = 1 Then
                        RaiseEvent _evSend(Key, oResult.Guid, Status, Value)
                    End If
                End If

            Case ZenvaLio._Udp.EnumSendStatus.End
                ' End for big data is not forwarded here; DataRECEIVED_ACK raises it once the
                ' final segment is acknowledged.
                If Not _IsBigData(Value) Then
                    RaiseEvent _evSend(Key, String.Empty, Status, Value)
                End If

        End Select
        oResult = Nothing
    End Sub

    Public Function _Send(Value As String) As String
        Return _Send(Value, String.Empty, False)
    End Function

    Public Function _Send(Value As String, ID As String, bZip As Boolean) As String
        Return _QueueToSend_Add(-1, Value, ID, bZip)
    End Function

    Public Function _Insert(iIndex As Integer, Value As String, ID As String, bZip As Boolean) As String
        Return _QueueToSend_Add(iIndex, Value, ID, bZip)
    End Function

    Public Function _Send(vByte As Byte()) As String
        Return _Send(vByte, String.Empty, False)
    End Function

    Public Function _Send(vByte As Byte(), ID As String, bZip As Boolean) As String
        Return _QueueToSend_Add(-1, vByte, ID, bZip)
    End Function

    Public Function _Insert(iIndex As Integer, vByte As Byte(), ID As String, bZip As Boolean) As String
        Return _QueueToSend_Add(iIndex, vByte, ID, bZip)
    End Function

    Private Function _QueueToSend_Add(iIndex As Integer, sValue As String, sID As String, bZip As Boolean) As String

        Dim sTemp As String
        Dim iPos As Integer
        ' Compressed payloads are prefixed with the value of b.fe(-1331659595) ahead of the _Zip
        ' output.
        If bZip Then
            sTemp = b.fe(-1331659595) & _Zip._Compress(sValue)
        Else
            sTemp = sValue
        End If

        SyncLock _ToSend
            ' A negative or out-of-range index appends to the end of the queue.
            If iIndex < 0 OrElse iIndex >= _ToSend.Count Then
                _ToSend.Add(New _sByteToSend(sTemp, True, _zDBg.runSend_IsSegmented, Me._MaxSize, Me._MaxSize_Async))
                iPos = _ToSend.Count - 1
            Else
                ' While the head is in flight, inserting at 0 goes to position 1 so the item
                ' awaiting acknowledgement stays at the head.
                If iIndex = 0 AndAlso _zDBg.runAck = _enumRunAck.Sending Then iIndex += 1
                _ToSend.Insert(iIndex, New _sByteToSend(sTemp, True, _zDBg.runSend_IsSegmented, Me._MaxSize, Me._MaxSize_Async))
                iPos = iIndex
            End If

            ' A caller-supplied ID replaces the generated Guid and becomes the key for timers,
            ' acknowledgements and events.
            If Not String.IsNullOrEmpty(sID) Then _ToSend(iPos).Guid = sID
        End SyncLock

        Return _ToSend(iPos).Guid
    End Function

    Private Function _QueueToSend_Add(iIndex As Integer, vByte As Byte(), sID As String, bZip As Boolean) As String

        Dim dataSend As New List(Of Byte)
        Dim iPos As Integer
        If bZip Then
            ' Same prefix as the text overload, turned into bytes with Encoding.Default before the
            ' compressed data.
            dataSend.AddRange(Text.Encoding.Default.GetBytes(b.fe(-1331659595)))
            dataSend.AddRange(_Zip._Compress(vByte))
        Else
            dataSend.AddRange(vByte)
        End If

        SyncLock _ToSend
            If iIndex < 0 OrElse iIndex >= _ToSend.Count Then
                _ToSend.Add(New _sByteToSend(dataSend.ToArray, True, _zDBg.runSend_IsSegmented, Me._MaxSize, Me._MaxSize_Async))
                iPos = _ToSend.Count - 1
            Else
                If iIndex = 0 AndAlso _zDBg.runAck = _enumRunAck.Sending Then iIndex += 1
                _ToSend.Insert(iIndex, New _sByteToSend(dataSend.ToArray, True, _zDBg.runSend_IsSegmented, Me._MaxSize, Me._MaxSize_Async))
                iPos = iIndex
            End If

            If Not String.IsNullOrEmpty(sID) Then _ToSend(iPos).Guid = sID
        End SyncLock

        dataSend.Clear()
        dataSend = Nothing
        Return _ToSend(iPos).Guid

    End Function

    Public Function _Send_Async(Value As String) As String
        SyncLock _ToSend
            ' AddAck is False, so Init makes a single segment of any length; no zip or caller ID
            ' is applied and the item always goes to the end.
            _ToSend.Add(New _sByteToSend(Value, False, _zDBg.runSend_IsSegmented, Me._MaxSize, Me._MaxSize_Async))
            Return _ToSend(_ToSend.Count - 1).Guid
        End SyncLock
    End Function

    Public Function _Send_Async(vByte As Byte()) As String
        SyncLock _ToSend
            _ToSend.Add(New _sByteToSend(vByte, False, _zDBg.runSend_IsSegmented, Me._MaxSize, Me._MaxSize_Async))
            Return _ToSend(_ToSend.Count - 1).Guid
        End SyncLock
    End Function

    Public Sub _Clear()
        ' While the head is awaiting acknowledgement it is kept and only the waiting items are
        ' removed.
        If Me._zDBg.runAck = _enumRunAck.Sending Then
            If Me._ToSend.Count > 1 Then
                Me._ToSend.RemoveRange(1, Me._ToSend.Count - 1)
            End If
        Else
            Me._ToSend.Clear()
        End If
    End Sub

    Public Sub _Exec_Timer()
        Try
            ' Runs one resend pass under the queue lock, the same work the background loop does
            ' every _TimerSleep ms; exceptions are swallowed.
            SyncLock Me._ToSend
                _Exec_ReSend()
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

#Region "BACKGROUND_MANAGING"
    Private Sub bgw_Background_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Background.DoWork
        ' Loops until cancellation is requested through _InternalTimer.
        While Not bgw_Background Is Nothing AndAlso Not bgw_Background.CancellationPending
            _Exec_Timer()

            System.Threading.Thread.Sleep(_TimerSleep)

        End While
        Try
            If Not bgw_Background.CancellationPending Then
                bgw_Background.CancelAsync()
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Try to re send in background the data not acknowledge
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _Exec_ReSend() As Boolean
        Dim lCheck As Long
        Dim _ToRemove As Boolean
        Dim iIndex As Integer = 0
        Dim TimerSent As Integer

        Dim _IsProcessing As Boolean = False
        ' The whole pass is skipped while an acknowledgement is being processed, and it does
        ' nothing on an empty queue.
        If Not _zDBg.runTimer_Processing Then
            If Me._ToSend.Count > 0 Then
                Select Case _zDBg.runAck
                    Case _enumRunAck.ReadyToSend
                        Try
                            ' Marks the head as in flight before creating its timer and sending,
                            ' so later passes only watch for its timeout.
                            _zDBg.runAck = _enumRunAck.Sending

                            ' The bucket index is Length/1000 rounded: 35000 gives 35, and 2500
                            ' gives 2 (ties round to even). _Stats holds buckets 0 to 70 only, so
                            ' a longer payload takes the last one.
                            Me._ListTimerSent.Add(New _cTimerSent(Me._ToSend(iIndex).Guid, Math.Min(CInt(Me._ToSend(iIndex).Length / 1000), Me._Stats.Count - 1)))
                            TimerSent = Me._ListTimerSent.Count - 1

                            Me._Exec_Send(TimerSent, iIndex)
                        Catch ex As Exception

                        End Try
                    Case _enumRunAck.Sending
                End Select

                Try
                    TimerSent = -1
                    ' TimerSent is decremented after each removal so the entry that moves into the
                    ' freed index is still checked.
                    Do
                        TimerSent += 1
                        If TimerSent >= Me._ListTimerSent.Count Then Exit Do

                        'Measure OnLine
                        If _zDBg.runSend_IsSegmented Then
                            lCheck = Me._Stats(Me._ListTimerSent(TimerSent).Seconds).CheckTimeOut_Max
                        Else
                            lCheck = Me._Stats(Me._ListTimerSent(TimerSent).Seconds).CheckTimeOut
                        End If

                        Dim lElapsed As Long = Me._ListTimerSent(TimerSent).MSTimer.ElapsedMilliseconds

                        If lElapsed >= lCheck Then
                            ' Stops the scan if an acknowledgement began processing meanwhile, so
                            ' it is not treated as a timeout.
                            If _zDBg.runTimer_Processing Then Exit Do

                            ' TimeOut elapsed
                            If Me._ListTimerSent(TimerSent).Guid = Me._ToSend(iIndex).Guid Then
                                ' At the limit the head is dropped, the sender is freed for the
                                ' next item and an error is raised with its Guid.
                                If Me._ListTimerSent(TimerSent).Count >= Me._MaxTryToSend Then
                                    ' Maximun number of try exceeded
                                    _zDBg.runAck = _enumRunAck.ReadyToSend
                                    _ToRemove = True
                                    Me._ToSend.RemoveAt(0)
                                    RaiseEvent _evError(oSend._Key, Me._ListTimerSent(TimerSent).Guid, ZenvaLio._Udp.CSend.EnumSendError.SendingTimeOut, "Max request [" & Me._MaxTryToSend & "] exceeded")
                                Else
                                    Me._ListTimerSent(TimerSent).Count += 1
                                    ' Index_Confirmed steps back one before _Exec_Send is called
                                    ' again for the same item, and the scan ends after this single
                                    ' resend.
                                    Me._ToSend(iIndex).Index_Confirmed -= 1
                                    Me._Exec_Send(TimerSent, iIndex)
                                    Exit Do
                                End If

                            Else
                                ' A timer whose Guid is not the head's can no longer be
                                ' acknowledged, so it is discarded with an error.
                                _ToRemove = True
                                RaiseEvent _evError(oSend._Key, Me._ListTimerSent(TimerSent).Guid, ZenvaLio._Udp.CSend.EnumSendError.SendingTimeOut, "Unrecoverable error on sending")
                            End If

                            If _ToRemove Then
                                Me._ListTimerSent(TimerSent).Reset()
                                Me._ListTimerSent.RemoveAt(TimerSent)
                                TimerSent -= 1

                            End If
                        End If
                    Loop

                Catch ex As Exception

                End Try
                _IsProcessing = True
            End If

        End If

        Return _IsProcessing
    End Function

    Private Function _IsBigData(sValue As String) As Boolean
        Dim bResult As Boolean = False
        ' A message counts as big data only when it starts with the value of b.fe(-1331659536),
        ' has the expected character at position 66 and one of three accepted type characters at
        ' position 3.
        If sValue.StartsWith(b.fe(-1331659536)) Then
            If sValue.Substring(66, 1) = b.fe(-1331675452) Then
                Dim sType As String = sValue.Substring(3, 1)
                If sType = b.fe(-1331659774) OrElse sType = b.fe(-1331659546) OrElse sType = b.fe(-1331659618) Then
                    bResult = True
                End If
            End If
        End If
        Return bResult
    End Function

    Private Sub _GetBigDataInfo(ByRef sValue As String, ByRef oResult As _Result)
        If _IsBigData(sValue) Then
            ' Fixed header layout: segment index at 4-7, segment count at 8-11, length at 12-16,
            ' Guid at 17-48 and timestamp at 49-65; fields that fail to parse fall back to 1, 1, 0
            ' and DateTime.MinValue.
            If Not Integer.TryParse(sValue.Substring(4, 4), oResult.Index_Confirmed) Then
                oResult.Index_Confirmed = 1
            End If
            If Not Integer.TryParse(sValue.Substring(8, 4), oResult.Segments) Then
                oResult.Segments = 1
            End If
            If Not Integer.TryParse(sValue.Substring(12, 5), oResult.Length) Then
                oResult.Length = 0
            End If
            oResult.Guid = sValue.Substring(17, 32)
            If Not DateTime.TryParseExact(sValue.Substring(49, 17), b.fe(-1331659635), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, oResult.TimeStamp) Then
                oResult.TimeStamp = DateTime.MinValue
            End If
            ' Leaves only the payload after position 66 in the caller's variable.
            sValue = sValue.Substring(67)
        End If
    End Sub

End Class
End Namespace
