' Sends payloads over UDP through a wrapped sender, queuing them and delivering the front item one
' chunk at a time, each chunk framed with a header that must come back with the same ID, step and
' step count to count as an acknowledgement. Queue calls build a C_Send, which splits the payload
' into ranges. A background worker, or a caller of _Exec_Timer, runs _Perform_Send, which starts
' the front item's next chunk and resends or drops chunks whose acknowledgement is late. Replies
' on the send channel, or on a separate acknowledgement receiver, go to _Execute_ReceiveAck, which
' matches the header to the chunk in flight, feeds the round trip into a timeout bucket for that
' chunk size and frees the next chunk. The queue, the in-flight list and the status are shared
' across threads under a lock on vSend.
Imports System.Threading
Imports System.ComponentModel
Imports System.Globalization

Namespace _UdpBigData
Public Class CSend
    ''' <summary>
    ''' Sending means the front queue item has a chunk out that is still waiting for its
    ''' acknowledgement or its timeout; None lets _Perform_Send start the next chunk.
    ''' </summary>
    Private Enum Enum_Status
        None
        Sending
    End Enum
    ''' <summary>
    ''' Fields read back from a 67-character header: step at 4 (4 digits), step count at 8 (4),
    ''' acknowledgement port at 12 (5), ID at 17 (32) and UTC time at 49 (17), followed by a space
    ''' at 66.
    ''' </summary>
    Private Structure S_Header
        Dim ID As String
        Dim dUtcNow As Date
        Dim iStep As Integer
        Dim iStepMax As Integer
        Dim PortAck As Integer
    End Structure
    Private Structure S_Private
        Dim Status As Enum_Status
        Dim bInternalTimer As Boolean
        ''' <summary>
        ''' Set by _Connect for broadcast addresses; it selects the smaller chunk size, the D header
        ''' mode and the multi-client timeouts.
        ''' </summary>
        Dim bMultiClient As Boolean
        ''' <summary>
        ''' True while an acknowledgement is being handled; when _Perform_Send sees it, it returns
        ''' at once or leaves its timeout loop.
        ''' </summary>
        Dim bFreezeTimer As Boolean
    End Structure
    ''' <summary>
    ''' One timeout bucket per chunk size in KB; TimeOut adapts to measured round trips, while
    ''' TimeOut_MultiClient keeps the value the constructor gives it.
    ''' </summary>
    Private Class C_TimeOut
        Public LengthKB As Integer
        Public TimeOut As Long
        Public TimeOut_MultiClient As Long
        ''' <summary>
        ''' Shadow_Number virtual samples of Shadow_RTT ms pull the average toward Shadow_RTT until
        ''' enough real samples build up; a Shadow_RTT of 0 is replaced by the current TimeOut.
        ''' </summary>
        Public Shadow_Number As Integer = 100
        Public Shadow_RTT As Long = 5
        Private vRTT As New List(Of Integer)
        Public Sub _AddRTT(ByVal Value As Integer)
            vRTT.Add(Value)
            _TimeOut_Calculate()
        End Sub
        Private Sub _TimeOut_Calculate()
            If Shadow_RTT = 0 Then Shadow_RTT = TimeOut
            ' Only the latest 1000 round trips count; older ones are dropped from the front.
            If vRTT.Count > 1000 Then vRTT.RemoveRange(0, vRTT.Count - 1000)
            Dim ii As Integer, RTT_Sum As Integer
            For ii = 0 To vRTT.Count - 1
                RTT_Sum += vRTT(ii)
            Next
            Try
                ' Example: 20 samples summing to 1000 ms give (1000 + 5*100) / (20 + 100) = 12.5,
                ' stored as the Long 12 (rounded to even), and times 1.5 that becomes a timeout of
                ' 18 ms.
                Dim RTT_Average As Long = (RTT_Sum + (Shadow_RTT * Shadow_Number)) / (vRTT.Count + Shadow_Number)
                Dim tmp As Long = RTT_Average * 1.5
                ' Guards small averages where 1.5 times rounds back to the same value; an average
                ' of 0 gives 0, so it becomes 2, and the 5 ms floor then applies.
                If tmp <= RTT_Average Then tmp = RTT_Average + 2
                TimeOut = Math.Max(5, tmp)
            Catch ex As Exception
                TimeOut = 5
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' One queued payload, text or bytes, with its precomputed chunk ranges and the 1-based number
    ''' of the chunk currently out.
    ''' </summary>
    Private Class C_Send
        Public MaxSize As Long
        Public MaxSize_Async As Long
        ''' <summary>
        ''' Written as the 32-character ID field of every header; _Send_Internal may replace it with
        ''' an ID the caller supplies.
        ''' </summary>
        Public ID As String = ZenvaLio._Misc.modMiscellaneous._Guid_Get
        Public Value As String = ""
        ''' <summary>
        ''' Stays Nothing for a text payload; the send and acknowledgement code use this to choose
        ''' the text or byte path.
        ''' </summary>
        Public vByte As List(Of Byte)
        ''' <summary>
        ''' Counted in characters for text and in bytes for a byte array, so the ranges index the
        ''' same unit as the payload.
        ''' </summary>
        Public Length As Integer
        ''' <summary>
        ''' Starts at 0; _Execute_Send increments it before sending and a retry decrements it first,
        ''' so it names the chunk currently out.
        ''' </summary>
        Public iPacket As Integer
        Public iPacketMax As Integer
        Public bWithAcknowledge As Boolean
        Public bMultiClient As Boolean
        Private vRangeMin As New List(Of Integer)
        Private vRangeMax As New List(Of Integer)
        Public Sub New(ByVal Value As String, ByVal bWithAcknowledge As Boolean, ByVal bMultiClient As Boolean, ByVal MaxSize As Long, ByVal MaxSize_Async As Long)
            Me.Value = Value
            Length = Value.Length
            Me.bWithAcknowledge = bWithAcknowledge
            Me.bMultiClient = bMultiClient
            Me.MaxSize = MaxSize
            Me.MaxSize_Async = MaxSize_Async
            _Packet_Calculate()
        End Sub
        Public Sub New(ByVal vArray As Byte(), ByVal bWithAcknowledge As Boolean, ByVal bMultiClient As Boolean, ByVal MaxSize As Long, ByVal MaxSize_Async As Long)
            vByte = New List(Of Byte)
            vByte.AddRange(vArray)
            Length = vByte.Count
            Me.bWithAcknowledge = bWithAcknowledge
            Me.bMultiClient = bMultiClient
            Me.MaxSize = MaxSize
            Me.MaxSize_Async = MaxSize_Async
            _Packet_Calculate()
        End Sub
        ''' <summary>
        ''' Example with acknowledgement, bytes and MaxSize 35000: 80000 bytes give the ranges
        ''' 0-34999, 35000-69999 and 70000-79999, so iPacketMax is 3.
        ''' </summary>
        Private Sub _Packet_Calculate()
            Dim ii As Integer, MaxRange As Integer
            Dim MaxSize As Integer
            If bMultiClient Then MaxSize = Me.MaxSize_Async Else MaxSize = Me.MaxSize
            ' A size of 0 falls back to 2000 units per chunk.
            If MaxSize = 0 Then MaxSize = 2000
            vRangeMin.Clear()
            vRangeMax.Clear()
            If bWithAcknowledge Then
                ' An empty payload yields no range here, so iPacketMax is 0 and _Execute_Send
                ' sends nothing for it.
                Do While ii < Length
                    MaxRange = (Math.Min(ii + MaxSize, Length) - 1)
                    ' A text chunk is cut until it fits in MaxSize bytes once encoded; each pass
                    ' takes off a third of the excess, as no character encodes to more than three.
                    Do While vByte Is Nothing AndAlso MaxRange > ii
                        Dim iExcess As Integer = Text.Encoding.UTF8.GetByteCount(Value.Substring(ii, MaxRange - ii + 1)) - MaxSize
                        If iExcess <= 0 Then Exit Do
                        MaxRange -= Math.Max(1, iExcess \ 3)
                    Loop
                    vRangeMin.Add(ii)
                    vRangeMax.Add(MaxRange)
                    ii = MaxRange + 1
                Loop
            Else
                ' Without acknowledgement the whole payload is one range, however long; an empty
                ' payload gives the range 0 to -1.
                vRangeMin.Add(0)
                vRangeMax.Add(Length - 1)
            End If
            iPacketMax = vRangeMin.Count
        End Sub
        ''' <summary>
        ''' Returns the range of chunk iPacket (1-based); past the last chunk, or when there are no
        ''' chunks, iMin and iMax keep the values the caller passed in.
        ''' </summary>
        Public Sub _Packet_Range(ByRef iMin As Integer, ByRef iMax As Integer)
            If iPacket > iPacketMax OrElse iPacketMax = 0 Then
                Exit Sub
            End If
            iMin = vRangeMin(iPacket - 1)
            iMax = vRangeMax(iPacket - 1)
        End Sub
    End Class
    ''' <summary>
    ''' One chunk in flight: the ID of its queue item, its timeout bucket, the time since it was
    ''' last sent and how many times it has gone out.
    ''' </summary>
    Private Class C_Sending
        Public ID As String
        Public IndexTimeOut As Integer
        Public swElapsed As New Stopwatch
        Public iCount As Integer
        Public Sub New(ByVal ID As String, ByVal IndexTimeOut As Integer)
            Me.ID = ID
            Me.IndexTimeOut = IndexTimeOut
            ' The count includes the first send, so a _MaxTryToSend of 3 allows two resends before
            ' the payload is dropped.
            iCount = 1
            swElapsed.Restart()
        End Sub
        Public Sub _Close()
            Try
                swElapsed.Reset()
            Catch ex As Exception

            End Try

        End Sub
    End Class

    Public Event _evConnect(ByVal Key As String)
    Public Event _evDisconnect(ByVal Key As String)
    ''' <summary>
    ''' For errors from the sender, Value has any header stripped and ID is taken from that header;
    ''' timeout errors carry the queue ID and a message instead.
    ''' </summary>
    Public Event _evError(ByVal Key As String, ID As String, ByVal Type As ZenvaLio._Udp.CSend.EnumSendError, ByVal Value As String)
    Public Event _evReceive(ByVal Key As String, ID As String, ByVal oData As ZenvaLio._Udp.CSend.S_ReceiveData)
    ''' <summary>
    ''' For framed payloads, Start is forwarded only for the first chunk and End only after the last
    ''' chunk is acknowledged; unframed sends report both with an empty ID.
    ''' </summary>
    Public Event _evSend(Key As String, ID As String, ByVal Status As ZenvaLio._Udp.EnumSendStatus, ByVal Value As String)
    ''' <summary>
    ''' When False and the address is not broadcast, _Connect opens a separate acknowledgement
    ''' receiver and each header carries its port; when True the header port is 0.
    ''' </summary>
    Public Property _AcknowledgeOnSameChannel As Boolean = True
    ''' <summary>
    ''' Chunk sizes in characters or bytes: _MaxSize for a single peer and _MaxSize_Async for a
    ''' broadcast address.
    ''' </summary>
    Public Property _MaxSize As Long = 35000
    Public Property _MaxSize_Async As Long = 15000
    Public Property _MaxTryToSend As Integer = 3
    ''' <summary>
    ''' Pause in ms between passes of the internal timer.
    ''' </summary>
    Public Property _TimerSleep As Integer = 10
    ''' <summary>
    ''' Turning it on starts the background worker that calls _Exec_Timer in a loop; turning it off
    ''' cancels the worker, and after that the caller must call _Exec_Timer to make progress.
    ''' </summary>
    Public Property _InternalTimer As Boolean
        Get
            Return stPrivate.bInternalTimer
        End Get
        Set(ByVal Value As Boolean)
            stPrivate.bInternalTimer = Value
            If stPrivate.bInternalTimer = False Then
                If bgw_Background.IsBusy Then bgw_Background.CancelAsync()
            Else
                If bgw_Background.IsBusy = False Then bgw_Background.RunWorkerAsync()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Carries every outgoing datagram; whatever it receives is passed to _Execute_ReceiveAck.
    ''' </summary>
    Private WithEvents oSend As New ZenvaLio._Udp.CSend
    Private WithEvents oReceiveAck As New ZenvaLio._Udp.CReceive
    Private WithEvents bgw_Background As New BackgroundWorker
    Private stPrivate As S_Private
    ''' <summary>
    ''' Indexed by chunk size in KB, from 0 to 70.
    ''' </summary>
    Private vTimeOut As New List(Of C_TimeOut)
    ''' <summary>
    ''' The queue; only item 0 is ever sent, and acknowledgements are matched only against it.
    ''' </summary>
    Private vSend As New List(Of C_Send)
    ''' <summary>
    ''' Chunks waiting for acknowledgement, each checked against its bucket's timeout on every pass.
    ''' </summary>
    Private vSending As New List(Of C_Sending)
    Private oZip As New ZenvaLio._Zip.GZipStream
    ''' <summary>
    ''' Builds 71 buckets for 0 to 70 KB, starting at 30 ms up to 5 KB and at 80 ms (40 ms for
    ''' broadcast) above that, then starts the internal timer.
    ''' </summary>
    Public Sub New()
        bgw_Background.WorkerSupportsCancellation = True
        Dim ii As Integer
        Do
            vTimeOut.Add(New C_TimeOut)
            With vTimeOut(ii)
                .LengthKB = ii
                Select Case ii
                    Case 0 To 1
                        .TimeOut = 30
                        .TimeOut_MultiClient = 30
                    Case 2 To 5
                        .TimeOut = 30
                        .TimeOut_MultiClient = 30
                    Case Else
                        .TimeOut = 80
                        .TimeOut_MultiClient = 40
                End Select
            End With
            ii += 1
        Loop Until ii > 70
        _InternalTimer = True
    End Sub
    Public ReadOnly Property _IsConnected As Boolean
        Get
            Try
                Return oSend._IsConnected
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
                Return ZenvaLio._Udp.CSend.EnumIpStatus.Disconnected
            End Try
        End Get
    End Property
    Public Property _Key As String
        Get
            Try
                Return oSend._Key
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                oSend._Key = Value
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Picks broadcast mode from the address text and connects the sender. For a single peer with a
    ''' separate acknowledgement channel, it binds the first port from 29050 to 29200 on which the
    ''' receiver reports connected. Exceptions are swallowed, so a failure shows only through
    ''' _IsConnected or _Status.
    ''' </summary>
    Public Sub _Connect(ByVal Address As String, ByVal Port As Integer)
        Try
            If Address.IndexOf(".255") >= 0 OrElse Address.IndexOf("255.") >= 0 Then
                stPrivate.bMultiClient = True
            Else
                stPrivate.bMultiClient = False
            End If
            oSend._Connect(Address, Port, True)
            If stPrivate.bMultiClient = False AndAlso _AcknowledgeOnSameChannel = False Then
                Dim ii As Integer
                For ii = 29050 To 29200
                    oReceiveAck._Connect(ii)
                    If oReceiveAck._IsConnected Then Exit For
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
    Private Sub oSend__evConnect(ByVal Key As String) Handles oSend._evConnect
        RaiseEvent _evConnect(Key)
    End Sub
    Private Sub oSend__evDisconnect(ByVal Key As String) Handles oSend._evDisconnect
        RaiseEvent _evDisconnect(Key)
    End Sub
    ''' <summary>
    ''' The header, when present, supplies the ID; _GetHeader also strips the header from the local
    ''' Value, so the event reports only the payload.
    ''' </summary>
    Private Sub oSend__evError(ByVal Key As String, Type As ZenvaLio._Udp.CSend.EnumSendError, ByVal Value As String) Handles oSend._evError
        Dim oHead As New S_Header
        oHead.ID = ""
        If _ExistHeader(Value) Then _GetHeader(Value, oHead)
        RaiseEvent _evError(Key, oHead.ID, Type, Value)
        oHead = Nothing
    End Sub
    Private Sub oSend__evReceive(ByVal Key As String, ByVal oData As ZenvaLio._Udp.CSend.S_ReceiveData) Handles oSend._evReceive
        _Execute_ReceiveAck(Key, oData)
    End Sub
    ''' <summary>
    ''' Treats a datagram with a header as an acknowledgement; anything else is ordinary data,
    ''' raised through _evReceive with an empty ID.
    ''' </summary>
    Private Sub _Execute_ReceiveAck(ByVal Key As String, ByVal oData As ZenvaLio._Udp.CSend.S_ReceiveData)
        If _ExistHeader(oData.Value) Then
            ' Set before waiting on the lock, so a timer pass that already holds the lock leaves
            ' its timeout loop instead of resending a chunk whose acknowledgement is waiting.
            stPrivate.bFreezeTimer = True
            SyncLock vSend
                Try
                    Dim oHead As New S_Header
                    _GetHeader(oData.Value, oHead)
                    ' With no matching chunk in flight, a late or duplicate acknowledgement is
                    ' ignored.
                    Dim iSending As Integer = vSending.FindIndex(Function(x) x.ID = oHead.ID)
                    If iSending >= 0 Then
                        Dim swElapsed As Long, iSend As Integer
                        Dim Value As String = ""
                        Try
                            swElapsed = vSending(iSending).swElapsed.ElapsedMilliseconds
                            iSend = vSend.FindIndex(Function(x) x.ID = oHead.ID)
                            ' Only the front queue item is ever in flight, so an acknowledgement
                            ' for any other position is ignored.
                            If iSend = 0 Then
                                If String.Compare(vSend(iSend).ID, oHead.ID, StringComparison.Ordinal) = 0 Then
                                    ' Step and step count must both match the chunk currently out;
                                    ' an acknowledgement for an earlier chunk, such as step 1 of 3
                                    ' while step 2 is out, changes nothing.
                                    If oHead.iStep = vSend(iSend).iPacket AndAlso oHead.iStepMax = vSend(iSend).iPacketMax Then  'ACK RICEVUTO 
                                        If oHead.iStep = oHead.iStepMax Then
                                            Try
                                                If vSend(iSend).vByte Is Nothing Then
                                                    Value = vSend(iSend).Value
                                                Else
                                                    ' For the End event, bytes are turned back into text
                                                    ' with the system default encoding.
                                                    Value = Text.Encoding.Default.GetString(vSend(iSend).vByte.ToArray)
                                                End If
                                            Catch ex As Exception

                                            End Try
                                            Try
                                                RaiseEvent _evSend(Key, oHead.ID, ZenvaLio._Udp.EnumSendStatus.End, Value)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Try
                                            ' The measured round trip feeds the bucket for this
                                            ' chunk's size and sets the timeout for later chunks
                                            ' of that size.
                                            vTimeOut(vSending(iSending).IndexTimeOut)._AddRTT(CInt(swElapsed))
                                            vSending(iSending)._Close()
                                            vSending.RemoveAt(iSending)
                                            ' The queue item stays at the front until its last
                                            ' chunk is acknowledged, so the next pass sends its
                                            ' following chunk.
                                            If oHead.iStep = oHead.iStepMax Then vSend.RemoveAt(iSend)
                                        Catch ex As Exception

                                        End Try
                                        ' Back to None, so the next timer pass sends the next
                                        ' chunk or starts the next item.
                                        stPrivate.Status = Enum_Status.None
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception

                End Try
            End SyncLock
            stPrivate.bFreezeTimer = False
        Else
            RaiseEvent _evReceive(Key, "", oData)
        End If
    End Sub
    ''' <summary>
    ''' Used only with a separate acknowledgement channel; the reply is converted to the sender's
    ''' receive type and handled under the sender's key.
    ''' </summary>
    Private Sub oReceiveAck__evReceive(ByVal Key As String, ByVal oData As ZenvaLio._Udp.CReceive.S_ReceiveData) Handles oReceiveAck._evReceive
        If _AcknowledgeOnSameChannel = False Then
            Dim oDataNew As New ZenvaLio._Udp.CSend.S_ReceiveData With {.Sender = oData.Sender, .Value = oData.Value}
            _Execute_ReceiveAck(oSend._Key, oDataNew)
            oDataNew = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Filters the sender's per-datagram notifications; End for framed payloads is left to the
    ''' acknowledgement handler.
    ''' </summary>
    Private Sub oSend__evSend(ByVal Key As String, ByVal Status As ZenvaLio._Udp.EnumSendStatus, ByVal Value As String) Handles oSend._evSend
        Dim oHead As New S_Header
        Select Case Status
            Case ZenvaLio._Udp.EnumSendStatus.Start
                If _ExistHeader(Value) = False Then
                    RaiseEvent _evSend(Key, "", Status, Value)
                Else
                    _GetHeader(Value, oHead)
                    If oHead.iStep = 1 Then
                        RaiseEvent _evSend(Key, oHead.ID, Status, Value)
                    End If
                End If
            Case ZenvaLio._Udp.EnumSendStatus.End
                If _ExistHeader(Value) = False Then
                    RaiseEvent _evSend(Key, "", Status, Value)
                End If
        End Select
        oHead = Nothing
    End Sub
    Public Function _Send(ByVal Value As String) As String
        Return _Send(Value, "", False)
    End Function
    ''' <summary>
    ''' Appends to the queue and returns the ID that acknowledgements and events will carry.
    ''' </summary>
    Public Function _Send(ByVal Value As String, ByVal ID As String, ByVal bZip As Boolean) As String
        Return _Send_Internal(-1, Value, ID, bZip)
    End Function
    ''' <summary>
    ''' Queues at iIndex; an index that is negative or past the end appends instead.
    ''' </summary>
    Public Function _Insert(ByVal iIndex As Integer, ByVal Value As String, ByVal ID As String, ByVal bZip As Boolean) As String
        Return _Send_Internal(iIndex, Value, ID, bZip)
    End Function
    Public Function _Send(ByVal vByte As Byte()) As String
        Return _Send(vByte, "", False)
    End Function
    Public Function _Send(ByVal vByte As Byte(), ByVal ID As String, ByVal bZip As Boolean) As String
        Return _Send_Internal(-1, vByte, ID, bZip)
    End Function
    Public Function _Insert(ByVal iIndex As Integer, ByVal vByte As Byte(), ByVal ID As String, ByVal bZip As Boolean) As String
        Return _Send_Internal(iIndex, vByte, ID, bZip)
    End Function
    ''' <summary>
    ''' With bZip, the compressed text gets a ZIP/ prefix, and that marked text is what is split
    ''' into chunks and sent.
    ''' </summary>
    Private Function _Send_Internal(ByVal iIndex As Integer, ByVal Value As String, ByVal ID As String, ByVal bZip As Boolean) As String
        Dim ValueNew As String
        If bZip Then
            ValueNew = "ZIP/" & oZip._Compress(Value)
        Else
            ValueNew = Value
        End If
        Dim iNew As Integer
        Dim tmp As String
        SyncLock vSend
            If iIndex < 0 OrElse iIndex >= vSend.Count Then
                vSend.Add(New C_Send(ValueNew, True, stPrivate.bMultiClient, _MaxSize, _MaxSize_Async))
                iNew = vSend.Count - 1
            Else
                If iIndex = 0 AndAlso stPrivate.Status = Enum_Status.Sending Then iIndex += 1 'per non sostituire il primo
                vSend.Insert(iIndex, New C_Send(ValueNew, True, stPrivate.bMultiClient, _MaxSize, _MaxSize_Async))
                iNew = iIndex
            End If
            ' A caller-supplied ID replaces the generated one and is carried in every header, fitted
            ' to the 32-character ID field: a shorter one is padded with spaces, a longer one cut.
            If String.IsNullOrEmpty(ID) = False Then vSend(iNew).ID = ID.PadRight(32).Substring(0, 32)
            tmp = vSend(iNew).ID
        End SyncLock
        ValueNew = Nothing
        Return tmp
    End Function
    Private Function _Send_Internal(ByVal iIndex As Integer, ByVal vByte As Byte(), ByVal ID As String, ByVal bZip As Boolean) As String
        Dim vNew As New List(Of Byte)
        If bZip Then
            ' Compressed bytes travel as ZIP/ followed by their Base64 text, encoded with the
            ' system default encoding.
            vNew.AddRange(Text.Encoding.Default.GetBytes("ZIP/" & Convert.ToBase64String(oZip._Compress(vByte))))
        Else
            vNew.AddRange(vByte)
        End If

        Dim iNew As Integer
        Dim tmp As String
        SyncLock vSend
            If iIndex < 0 OrElse iIndex >= vSend.Count Then
                vSend.Add(New C_Send(vNew.ToArray, True, stPrivate.bMultiClient, _MaxSize, _MaxSize_Async))
                iNew = vSend.Count - 1
            Else
                If iIndex = 0 AndAlso stPrivate.Status = Enum_Status.Sending Then iIndex += 1 'per non sostituire il primo
                vSend.Insert(iIndex, New C_Send(vNew.ToArray, True, stPrivate.bMultiClient, _MaxSize, _MaxSize_Async))
                iNew = iIndex
            End If
            If String.IsNullOrEmpty(ID) = False Then vSend(iNew).ID = ID.PadRight(32).Substring(0, 32)
            tmp = vSend(iNew).ID
        End SyncLock
        vNew.Clear()
        vNew = Nothing
        Return tmp
    End Function
    ''' <summary>
    ''' Queues a payload with no header and no acknowledgement; it goes out as a single datagram and
    ''' leaves the queue as soon as it is sent.
    ''' </summary>
    Public Function _Send_Async(ByVal Value As String) As String
        SyncLock vSend
            vSend.Add((New C_Send(Value, False, stPrivate.bMultiClient, _MaxSize, _MaxSize_Async)))
            Return vSend(vSend.Count - 1).ID
        End SyncLock
    End Function
    Public Function _Send_Async(ByVal vByte As Byte()) As String
        SyncLock vSend
            vSend.Add((New C_Send(vByte, False, stPrivate.bMultiClient, _MaxSize, _MaxSize_Async)))
            Return vSend(vSend.Count - 1).ID
        End SyncLock
    End Function
    ''' <summary>
    ''' While a chunk is in flight the front item is kept, because its acknowledgement is matched
    ''' against position 0.
    ''' </summary>
    Public Sub _Clear()
        SyncLock vSend
            If stPrivate.Status = Enum_Status.None Then
                vSend.Clear()
            Else
                If vSend.Count > 1 Then vSend.RemoveRange(1, vSend.Count - 1)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs until cancelled, making one _Exec_Timer pass every _TimerSleep ms.
    ''' </summary>
    Private Sub bgw_Background_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Background.DoWork
        Do
            If bgw_Background Is Nothing Then Exit Do
            If bgw_Background.CancellationPending Then Exit Do
            _Exec_Timer()
            Thread.Sleep(_TimerSleep)
        Loop
        Try
            If bgw_Background.CancellationPending = False Then bgw_Background.CancelAsync()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub _Exec_Timer()
        Try
            ' Acks and new payloads change the same lists on other threads, under this lock.
            SyncLock vSend
                _Perform_Send()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' One pass: when idle, start the front item's next chunk. Then walk the in-flight chunks,
    ''' resending a late chunk that belongs to the front item, dropping that item after
    ''' _MaxTryToSend attempts, and removing late entries that no longer match the front.
    ''' </summary>
    Private Function _Perform_Send() As Boolean
        Dim iSend As Integer = 0, iSending As Integer, LimitMaxRTTMultiClient As Long, bErase As Boolean
        _Perform_Send = False
        If stPrivate.bFreezeTimer Then Exit Function
        If vSend.Count <= 0 Then Exit Function
        Select Case stPrivate.Status
            Case Enum_Status.None
                Try
                    stPrivate.Status = Enum_Status.Sending
                    ' The bucket starts from the size of the whole payload (80000 bytes gives 80);
                    ' _Execute_Send replaces it with the chunk's size, capped at 70, each time it
                    ' sends.
                    vSending.Add(New C_Sending(vSend(iSend).ID, CInt(vSend(iSend).Length / 1000)))
                    iSending = vSending.Count - 1
                    _Execute_Send(iSending, iSend)
                    ' Nothing acknowledges a send without a header: it is done once it is out.
                    If Not vSend(iSend).bWithAcknowledge Then
                        vSending(iSending)._Close()
                        vSending.RemoveAt(iSending)
                        vSend.RemoveAt(iSend)
                        stPrivate.Status = Enum_Status.None
                    End If
                Catch ex As Exception
                End Try
            Case Enum_Status.Sending
        End Select
        Try
            iSending = -1
            Do
                iSending += 1
                If iSending >= vSending.Count Then Exit Do
                If stPrivate.bMultiClient Then
                    ' Broadcast mode uses the fixed TimeOut_MultiClient; otherwise the adaptive
                    ' TimeOut applies.
                    LimitMaxRTTMultiClient = vTimeOut(vSending(iSending).IndexTimeOut).TimeOut_MultiClient
                Else
                    LimitMaxRTTMultiClient = vTimeOut(vSending(iSending).IndexTimeOut).TimeOut
                End If
                ' Not late yet; the stopwatch restarts on each send, so the limit counts from the
                ' latest attempt.
                If vSending(iSending).swElapsed.ElapsedMilliseconds < LimitMaxRTTMultiClient Then Continue Do
                If stPrivate.bFreezeTimer Then Exit Do
                If vSending(iSending).ID = vSend(iSend).ID Then
                    If vSending(iSending).iCount >= _MaxTryToSend Then
                        stPrivate.Status = Enum_Status.None
                        bErase = True
                        ' Gives up on the whole payload, not just the chunk; the next pass starts
                        ' the next queued item.
                        vSend.RemoveAt(0)
                        RaiseEvent _evError(oSend._Key, vSending(iSending).ID, ZenvaLio._Udp.CSend.EnumSendError.SendingTimeOut, "Maximum number attempts reached (" & _MaxTryToSend & ")")
                    Else
                        vSending(iSending).iCount += 1
                        ' Steps iPacket back, so _Execute_Send, which increments it, resends the
                        ' same chunk.
                        vSend(iSend).iPacket -= 1
                        _Execute_Send(iSending, iSend)

                        ' At most one resend per pass.
                        Exit Do
                    End If
                Else
                    ' A late entry whose ID is no longer at the front cannot be acknowledged, so
                    ' it is removed with an error.
                    bErase = True
                    RaiseEvent _evError(oSend._Key, vSending(iSending).ID, ZenvaLio._Udp.CSend.EnumSendError.SendingTimeOut, "ID not found")
                End If
                If bErase Then
                    vSending(iSending)._Close()
                    vSending.RemoveAt(iSending)
                    ' Steps back so the entry that moved into this slot is checked next.
                    iSending -= 1
                End If
            Loop
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends the next chunk of item iSend with its header; once every chunk is out, it returns
    ''' False without sending.
    ''' </summary>
    Private Function _Execute_Send(ByVal iSending As Integer, ByVal iSend As Integer) As Boolean
        _Execute_Send = False
        vSend(iSend).iPacket += 1
        If vSend(iSend).iPacket <= vSend(iSend).iPacketMax Then
            Dim sHead As String
            Dim iMin As Integer, iMax As Integer
            vSend(iSend)._Packet_Range(iMin, iMax)
            ' Rebinds the timeout bucket to this chunk's size in KB, rounded. For example, 35000
            ' bytes gives bucket 35 and 15000 gives 15; past the last bucket (70) the last is used.
            vSending(iSending).IndexTimeOut = Math.Min(CInt((iMax - iMin + 1) / 1000), vTimeOut.Count - 1)
            Dim Port_Local As Integer
            If vSend(iSend).bWithAcknowledge Then
                If _AcknowledgeOnSameChannel = False Then
                    ' The header carries the local port of the acknowledgement receiver, or 0 when
                    ' replies come back on the sending channel.
                    Port_Local = oReceiveAck._Local.Port
                Else
                    Port_Local = 0
                End If
                ' Builds a 67-character header: BDH, S or D, step and step count in 4 digits each,
                ' the port in 5, the 32-character ID, the UTC time to the millisecond and a space.
                ' For example, chunk 2 of 3 with same-channel acknowledgements starts
                ' BDHS0002000300000. The layout lines up only if the ID is exactly 32 characters.
                sHead = "BDH" & If(vSend(iSend).bMultiClient, "D", "S") & vSend(iSend).iPacket.ToString.PadLeft(4, "0"c) & vSend(iSend).iPacketMax.ToString.PadLeft(4, "0"c) & Port_Local.ToString.PadLeft(5, "0"c) & vSend(iSend).ID & DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") & " "
            Else
                sHead = ""
            End If
            If vSend(iSend).vByte Is Nothing Then
                ' Text chunks are cut by character range; _Packet_Calculate has already kept each
                ' chunk's UTF-8 size within MaxSize.
                Dim sSend As String = String.Format("{0}{1}", sHead, vSend(iSend).Value.Substring(iMin, (iMax - iMin + 1)))
                oSend._Send(sSend)
            Else
                Dim vTot As New List(Of Byte)
                If sHead.Length > 0 Then vTot.AddRange(Text.Encoding.Default.GetBytes(sHead))
                Dim vByte(0) As Byte
                ' ReDim to iMax - iMin gives iMax - iMin + 1 elements, which is exactly one chunk.
                ReDim vByte(iMax - iMin)
                vSend(iSend).vByte.CopyTo(iMin, vByte, 0, iMax - iMin + 1)
                vTot.AddRange(vByte)
                oSend._Send(vTot.ToArray)
            End If
            ' Restarted after sending, so the timeout counts from this attempt.
            vSending(iSending).swElapsed.Restart()
            Return True
        End If
    End Function
    ''' <summary>
    ''' A header needs more than 66 characters, the BDH prefix, a known mode letter at 3 (A is
    ''' accepted as well as the S and D this class writes) and a space at 66.
    ''' </summary>
    Private Function _ExistHeader(ByVal Value As String) As Boolean
        Dim tmp As Boolean = False
        If Value IsNot Nothing AndAlso Value.Length > 66 AndAlso Value.StartsWith("BDH") AndAlso Value.Substring(66, 1) = " " Then
            Select Case Value.Substring(3, 1)
                Case "A", "S", "D"
                    tmp = True
                Case Else
            End Select
        End If
        Return tmp
    End Function
    ''' <summary>
    ''' Fills oData from the header and, through the ByRef Value, leaves the caller only the payload
    ''' from position 67 on. An unparsable step or step count falls back to 1, the port to 0, and a
    ''' bad time to Nothing.
    ''' </summary>
    Private Sub _GetHeader(ByRef Value As String, ByRef oData As S_Header)
        If _ExistHeader(Value) = False Then Exit Sub
        If Not Int32.TryParse(Value.Substring(4, 4), oData.iStep) Then oData.iStep = 1
        If Not Int32.TryParse(Value.Substring(8, 4), oData.iStepMax) Then oData.iStepMax = 1
        If Not Int32.TryParse(Value.Substring(12, 5), oData.PortAck) Then oData.PortAck = 0
        oData.ID = Value.Substring(17, 32)
        If Not DateTime.TryParseExact(Value.Substring(49, 17), "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture, DateTimeStyles.None, oData.dUtcNow) Then oData.dUtcNow = Nothing
        Value = Value.Substring(67)
    End Sub
End Class
End Namespace
