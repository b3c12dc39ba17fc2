Imports System.Text

Namespace _UdpBigData
    ''' <summary>
    ''' Reassembles data that arrives as numbered chunks over the inner _Udp.CReceive socket,
    ''' acknowledges each chunk, and raises _evReceive once per complete message; other datagrams
    ''' pass through, decompressed first when they carry the prefix. Incoming items are queued in
    ''' _vSendData and drained by _Exec_Timer, either right away in the receive handler or by the
    ''' background worker loop.
    ''' </summary>
    Public Class CReceive
        Public Event _evConnect(ByVal Key As String)                            'Connect Event
        Public Event _evDisconnect(ByVal Key As String)                         'Disconnect Event
        Public Event _evError(ByVal Key As String, ByVal Type As _Udp.CReceive.EnumReceiveError, ByVal Value As String)    'Error Event
        Public Event _evReceive(ByVal Key As String, ByVal oData As _Udp.CReceive.S_ReceiveData)    'Receive Data Event

        ''' <summary>
        ''' Remembers one chunk already handled, keyed as the ID plus "/" plus the chunk index, with
        ''' a stopwatch so _Exec_Timer can forget it after _CheckSameID_RemoveAfter milliseconds.
        ''' </summary>
        Private NotInheritable Class _TS_CheckIDBigData                         'Big Data's CheckID
            Public sID As String
            Public oSW As New Stopwatch

            Public Sub New(ByVal iID As String)
                sID = iID
                oSW.Restart()
            End Sub

            Public Sub _Completed()
                Try
                    oSW.Stop()
                Catch ex As Exception

                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Holds one transfer being reassembled: Data has one received flag per chunk and vData the
        ''' chunk itself, both sized iTotal and indexed by chunk index minus one.
        ''' </summary>
        Private NotInheritable Class _TS_BigData                                'Big Data's Body
            Public sID As String = String.Empty
            Public dPackageTime As Date = Date.MinValue
            Public iTotal As Integer
            Public Data As New List(Of Boolean)
            Public vData As New List(Of _TS_ReceiveData)
            ''' <summary>
            ''' Started when the first chunk of the transfer is seen; _Exec_Timer drops the transfer
            ''' once this reaches _TimeOut.
            ''' </summary>
            Public oSW As New Stopwatch

            Public Sub New(ByVal iID As String, ByVal iPackageTime As Date, ByVal iTotal As Integer)
                sID = iID
                dPackageTime = iPackageTime
                Me.iTotal = iTotal
                Data.Clear()
                vData.Clear()
                ' With an iTotal of 3 this creates three False flags and three empty slots; an
                ' iTotal of zero or less creates none.
                For i As Integer = 1 To iTotal
                    Data.Add(False)
                    vData.Add(New _TS_ReceiveData)
                Next
                oSW.Restart()
            End Sub

            Public Sub _Completed()
                With Me
                    .oSW.Stop()
                End With
            End Sub
        End Class

        ''' <summary>
        ''' Holds the header fields that _ReadPackageRquestSendOK parses out of a chunk.
        ''' </summary>
        Private Structure _TS_ReceiveBigData                                    'Big Data's Detail Structure
            Public sID As String
            Public dPackageTime As Date
            Public iIndex As Integer
            Public iTotal As Integer
            Public iPort As Integer
        End Structure

        Private Structure _TS_ReceiveData
            Public sKey As String
            Public dDateTime As DateTime
            Public oData As _Udp.CReceive.S_ReceiveData
        End Structure

        Private Structure _TS_Timer
            Public bTimerIsRunning As Boolean
        End Structure

        ''' <summary>
        ''' Times are in milliseconds. _TimeOut bounds a partial transfer's lifetime, _TimerSleep is
        ''' the pause between worker passes, and a _CheckSameID_RemoveAfter of zero or less turns
        ''' duplicate detection off.
        ''' </summary>
        Public Property _TimeOut As Long = 60000
        ''' <summary>
        ''' When True, each received datagram is processed inside the receive handler instead of
        ''' waiting for the next worker pass.
        ''' </summary>
        Public Property _ReceiveData_ExecuteImmediately As Boolean = True
        Public Property _TimerSleep As Integer = 10
        Public Property _CheckSameID_RemoveAfter As Integer = 60000

        ''' <summary>
        ''' The socket that actually receives; oSend is used only to send acknowledgements to a port
        ''' named in the chunk header.
        ''' </summary>
        Private WithEvents oReceive As New _Udp.CReceive
        Private WithEvents oSend As New _Udp.CSend
        Dim _timer As _TS_Timer

        Private _vReceiveBigData As New List(Of _TS_BigData)
        ''' <summary>
        ''' Queue of received datagrams waiting for _Exec_Timer; every access is made under SyncLock
        ''' on this list.
        ''' </summary>
        Private _vSendData As New List(Of _TS_ReceiveData)
        Private _vCheckID_BigData As New List(Of _TS_CheckIDBigData)
        Private WithEvents bgw_Background As New System.ComponentModel.BackgroundWorker

        Private _oGzipStream As New _Zip.GZipStream

        Sub New()
            Me.bgw_Background.WorkerSupportsCancellation = True
            ' Goes through the property setter, which with False only cancels a running worker, so
            ' the constructor starts no worker.
            _InternalTimer = False
        End Sub

        'Event Connect, Disconnect, Error, Receive
        Public Property _InternalTimer As Boolean
            Get
                Return _timer.bTimerIsRunning
            End Get
            Set(value As Boolean)
                _timer.bTimerIsRunning = value
                If _timer.bTimerIsRunning = False Then
                    If Me.bgw_Background.IsBusy Then
                        Me.bgw_Background.CancelAsync()
                    End If
                Else
                    If Not Me.bgw_Background.IsBusy Then
                        Me.bgw_Background.RunWorkerAsync()
                    End If
                End If
            End Set
        End Property

        Private Sub E_Connect(ByVal Key As String) Handles oReceive._evConnect
            RaiseEvent _evConnect(Key)
        End Sub
        Private Sub E_Disonnect(ByVal Key As String) Handles oReceive._evDisconnect
            RaiseEvent _evDisconnect(Key)
        End Sub
        Private Sub E_Error(ByVal Key As String, ByVal Type As _Udp.CReceive.EnumReceiveError, ByVal Value As String) Handles oReceive._evError
            RaiseEvent _evError(Key, Type, Value)
        End Sub
        ''' <summary>
        ''' Acknowledges chunk requests at once, then queues every datagram, chunk or not, for
        ''' _Exec_Timer.
        ''' </summary>
        Private Sub E_ReceiveResult(ByVal Key As String, ByVal oData As _Udp.CReceive.S_ReceiveData) Handles oReceive._evReceive
            Dim i1Value As String = Nothing
            Dim sb1 As StringBuilder = New StringBuilder
            Dim i1Port As Integer
            Dim s1Total As New _TS_ReceiveBigData
            Dim oReceiveData As _TS_ReceiveData

            oReceiveData.dDateTime = DateTime.UtcNow
            ' Only chunk datagrams that also begin with the request prefix are acknowledged; the
            ' fixed header offsets used below rely on the length check in _IsReceiveNotice.
            If _IsReceiveNotice(oData.Value) Then
                If _IsRequestReceive(oData.Value) Then
                    Try
                        sb1.Clear()
                        ' The reply is the 67-character header echoed back with the type character
                        ' at position 3 replaced by "A". sb1 is filled before parsing because
                        ' parsing shortens i1Value to the payload.
                        sb1.Append(oData.Value.Substring(0, 67))
                        sb1(3) = "A"c
                        i1Value = oData.Value
                        _ReadPackageRquestSendOK(i1Value, s1Total)
                        i1Port = s1Total.iPort
                        ' A header port that is zero or unparsable sends the reply back through
                        ' the receiving socket to the sender's own port; otherwise oSend connects
                        ' to the sender's address on the header port.
                        If i1Port = 0 Then      'ReceiveOK
                            oReceive._Send(oData.Sender.Address, oData.Sender.Port, sb1.ToString)
                        Else
                            oSend._Connect(oData.Sender.Address, i1Port, False)
                            oSend._Send(sb1.ToString)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If


            oReceiveData.sKey = Key
            oReceiveData.oData = oData
            ' The timer runs the same routine on its own thread, so both take the list's lock.
            SyncLock _vSendData
                _vSendData.Add(oReceiveData)
                If _ReceiveData_ExecuteImmediately Then
                    _Exec_Timer()
                End If
            End SyncLock

            sb1.Clear()
            sb1 = Nothing
            i1Value = Nothing

            oReceiveData = Nothing
        End Sub
        ''' <summary>
        ''' True for a datagram that has the expected start marker, is more than 66 characters long,
        ''' has the gzip marker at position 66 and has one of two chunk type characters at position
        ''' 3.
        ''' </summary>
        Private Function _IsReceiveNotice(ByVal Value As String) As Boolean
            Dim i1Return As Boolean = False

            If Value.StartsWith(_TC.c02_Begin) Then
                If Value.Length > 66 AndAlso Value.Substring(66, 1) = _TC.c11_ID_Gziped Then
                    Dim i1CheckText As String = Value.Substring(3, 1)
                    If i1CheckText = _TC.c07_Type_RequestReceiveBigData OrElse i1CheckText = _TC.c21_Type_CheckIDBigData Then
                        i1Return = True
                    End If
                End If
            End If

            Return i1Return
        End Function
        Private Function _IsRequestReceive(ByVal Value As String) As Boolean
            Dim i1Return As Boolean = False

            ' Requires the same gzip marker at position 66 as _IsReceiveNotice.
            If Value.StartsWith(_TC.c22_Type_CheckIDGZIP_ToSend) Then
                If Value.Length > 66 AndAlso Value.Substring(66, 1) = _TC.c11_ID_Gziped Then
                    i1Return = True
                End If
            End If

            Return i1Return
        End Function
        ''' <summary>
        ''' Fixed-width header layout: index in characters 4 to 7, total in 8 to 11, port in 12 to
        ''' 16, a 32-character ID from 17, a 17-character timestamp from 49 and the payload from 67.
        ''' Fields that fail to parse fall back to index 1, total 1, port 0 and DateTime.MinValue.
        ''' Value is passed by reference and replaced by the payload, so the caller loses the
        ''' header; values that are not chunks are left untouched.
        ''' </summary>
        Private Sub _ReadPackageRquestSendOK(ByRef Value As String, ByRef TotalData As _TS_ReceiveBigData)
            If _IsReceiveNotice(Value) Then
                If Not Integer.TryParse(Value.Substring(4, 4), TotalData.iIndex) Then
                    TotalData.iIndex = 1
                End If
                If Not Integer.TryParse(Value.Substring(8, 4), TotalData.iTotal) Then
                    TotalData.iTotal = 1
                End If
                If Not Integer.TryParse(Value.Substring(12, 5), TotalData.iPort) Then
                    TotalData.iPort = 0
                End If
                TotalData.sID = Value.Substring(17, 32)
                If Not DateTime.TryParseExact(Value.Substring(49, 17), _TC.c01_Format, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, TotalData.dPackageTime) Then
                    TotalData.dPackageTime = DateTime.MinValue
                End If
                Value = Value.Substring(67)
            End If
        End Sub

        Private Sub r_Receive(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Background.DoWork
            ' Runs one pass of _Exec_Timer every _TimerSleep milliseconds until cancellation is
            ' requested.
            While Me.bgw_Background IsNot Nothing AndAlso Not Me.bgw_Background.CancellationPending
                SyncLock _vSendData
                    _Exec_Timer()
                End SyncLock
                System.Threading.Thread.Sleep(_TimerSleep)
            End While

            Try
                If Not Me.bgw_Background.CancellationPending Then
                    Me.bgw_Background.CancelAsync()
                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Must run while holding the lock on _vSendData, as both callers in this class do. The
        ''' other two lists are touched only here, so the same lock also guards them.
        ''' </summary>
        Public Sub _Exec_Timer()
            Dim oBigData As New _TS_ReceiveBigData
            Dim oTotalReceive As New List(Of _TS_ReceiveData)
            Dim i1Loop As Integer
            Dim i1Loop2 As Integer
            Dim i1BigData_IndexData As Integer
            Dim bCheck_IsReceiveAll As Boolean
            Dim bCheck_CheckID As Boolean
            Dim vTotalData As New _TS_ReceiveData

            With _vReceiveBigData
                ' Walking backwards keeps the remaining indexes valid while items are removed; a
                ' timed-out transfer is discarded with whatever chunks it had.
                For i1Loop = _vReceiveBigData.Count - 1 To 0 Step -1
                    If .Item(i1Loop).oSW.ElapsedMilliseconds >= _TimeOut Then
                        _vReceiveBigData.Item(i1Loop)._Completed()
                        _vReceiveBigData.RemoveAt(i1Loop)
                    End If
                Next
            End With
            With _vCheckID_BigData
                If _CheckSameID_RemoveAfter > 0 Then
                    For i1Loop = _vCheckID_BigData.Count - 1 To 0 Step -1
                        If .Item(i1Loop).oSW.ElapsedMilliseconds >= _CheckSameID_RemoveAfter Then
                            _vCheckID_BigData.Item(i1Loop)._Completed()
                            _vCheckID_BigData.RemoveAt(i1Loop)
                        End If
                    Next
                End If
            End With

            ' Takes a snapshot of the queue and removes exactly that many items from the front, so
            ' the loop below works on a fixed list.
            If _vSendData.Count > 0 Then
                Try
                    oTotalReceive.AddRange(_vSendData)
                    _vSendData.RemoveRange(0, oTotalReceive.Count)
                Catch ex As Exception
                End Try
            End If

            With oTotalReceive
                For i1Loop = 0 To .Count - 1
                    bCheck_IsReceiveAll = False
                    Try
                        vTotalData = .Item(i1Loop)
                        If _IsReceiveNotice(vTotalData.oData.Value) Then
                            ' Strips the header, so from here vTotalData.oData.Value holds only
                            ' the payload.
                            _ReadPackageRquestSendOK(vTotalData.oData.Value, oBigData)
                            If _CheckSameID_RemoveAfter > 0 Then
                                'Check ID of each chunk: the chunks of one transfer share the ID
                                i1BigData_IndexData = _vCheckID_BigData.FindIndex(Function(oStored As _TS_CheckIDBigData) oStored.sID = oBigData.sID & "/" & oBigData.iIndex)
                                If i1BigData_IndexData < 0 Then
                                    _vCheckID_BigData.Add(New _TS_CheckIDBigData(oBigData.sID & "/" & oBigData.iIndex))
                                    bCheck_CheckID = True
                                Else
                                    bCheck_CheckID = False
                                End If
                            Else
                                bCheck_CheckID = True
                            End If

                            ' Chunks whose index lies outside 1 to total are dropped without being
                            ' stored.
                            If bCheck_CheckID AndAlso oBigData.iTotal >= 1 AndAlso oBigData.iIndex >= 1 AndAlso oBigData.iIndex <= oBigData.iTotal Then
                                ' The prefix is checked on the payload, and the payload's first
                                ' four characters are removed before decompression.
                                If vTotalData.oData.Value.StartsWith(_TC.c20_Type_ReceiveIDGZIP_ToRecv) Then
                                    vTotalData.oData.Value = _oGzipStream._Decompress(vTotalData.oData.Value.Substring(4))
                                End If

                                'Find Bigdata
                                i1BigData_IndexData = _vReceiveBigData.FindIndex(Function(oStored As _TS_BigData) String.Compare(oStored.sID, oBigData.sID, StringComparison.Ordinal) = 0)

                                If i1BigData_IndexData < 0 Then
                                    _vReceiveBigData.Add(New _TS_BigData(oBigData.sID, oBigData.dPackageTime, oBigData.iTotal))
                                    i1BigData_IndexData = _vReceiveBigData.Count - 1
                                End If

                                _vReceiveBigData(i1BigData_IndexData).vData(oBigData.iIndex - 1) = vTotalData
                                _vReceiveBigData(i1BigData_IndexData).Data(oBigData.iIndex - 1) = True

                                ' For example, with a total of 3 and chunks arriving as 2, 1, 3,
                                ' the flags go F,T,F then T,T,F then T,T,T, and only the third
                                ' arrival completes the message.
                                If _vReceiveBigData(i1BigData_IndexData).Data.IndexOf(False) < 0 Then
                                    For i1Loop2 = 0 To _vReceiveBigData(i1BigData_IndexData).Data.Count - 1
                                        _vReceiveBigData(i1BigData_IndexData).Data(i1Loop2) = False
                                    Next
                                    _vReceiveBigData(i1BigData_IndexData)._Completed()

                                    ' The result takes its key and time from chunk 1 and appends
                                    ' payloads 2 to N in index order; then the transfer is
                                    ' removed.
                                    vTotalData = _vReceiveBigData(i1BigData_IndexData).vData(0)
                                    For i1Loop2 = 1 To _vReceiveBigData(i1BigData_IndexData).vData.Count - 1
                                        vTotalData.oData.Value &= _vReceiveBigData(i1BigData_IndexData).vData(i1Loop2).oData.Value
                                    Next
                                    _vReceiveBigData.RemoveAt(i1BigData_IndexData)
                                    bCheck_IsReceiveAll = True
                                End If
                            End If
                        Else
                            ' Datagrams that are not chunk notices are delivered at once,
                            ' decompressed first when they carry the prefix.
                            If vTotalData.oData.Value.StartsWith(_TC.c20_Type_ReceiveIDGZIP_ToRecv) Then
                                vTotalData.oData.Value = _oGzipStream._Decompress(vTotalData.oData.Value.Substring(4))
                            End If
                            bCheck_IsReceiveAll = True
                        End If
                    Catch ex As Exception

                    End Try
                    ' An exception thrown by a handler of _evReceive is caught, so the remaining
                    ' snapshot items are still processed.
                    If bCheck_IsReceiveAll Then
                        Try
                            RaiseEvent _evReceive(vTotalData.sKey, vTotalData.oData)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End With

            oTotalReceive.Clear()
            oTotalReceive = Nothing

            vTotalData = Nothing
            oBigData = Nothing
        End Sub

        ''' <summary>
        ''' These wrappers pass through to the inner socket and return a default value if it throws.
        ''' </summary>
        Public ReadOnly Property _IsConnected As Boolean
            Get
                Try
                    Return oReceive._IsConnected
                Catch
                    Return False
                End Try
            End Get
        End Property
        Public ReadOnly Property _Local As _Udp.S_Connection
            Get
                Try
                    Return oReceive._Local
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property _Status As _Udp.CReceive.EnumIpStatus
            Get
                Try
                    Return oReceive._Status
                Catch
                    Return 0
                End Try
            End Get
        End Property

        Public Property _Key As String
            Get
                Try
                    Return oReceive._Key
                Catch
                    Return String.Empty
                End Try
            End Get
            Set(ByVal value As String)
                Try
                    oReceive._Key = value
                Catch
                    Exit Property
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Exceptions from the inner socket are swallowed, so these overloads return normally even
        ''' when connecting fails.
        ''' </summary>
        Public Sub _Connect(ByVal iPort As Integer)
            Try
                oReceive._Connect(iPort)
            Catch
            End Try
        End Sub
        Public Sub _Connect(ByVal Address As String, ByVal iPort As Integer)
            Try
                oReceive._Connect(Address, iPort)
            Catch
            End Try
        End Sub
        Public Sub _Connect(ByVal Address As String, ByVal iPort As Integer, ByVal bReuseAddress As Boolean)
            Try
                oReceive._Connect(Address, iPort, bReuseAddress)
            Catch
            End Try
        End Sub
        Public Sub _Disconnect()
            Try
                oReceive._Disconnect()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Sends the bytes or text as given through the receiving socket, with no chunking or
        ''' compression; exceptions are swallowed.
        ''' </summary>
        Public Sub _Send(ByVal Address As String, ByVal Port As Integer, ByVal vByte As Byte())
            Try
                oReceive._Send(Address, Port, vByte)
            Catch
            End Try
        End Sub
        Public Sub _Send(ByVal Address As String, ByVal Port As Integer, ByVal Value As String)
            Try
                oReceive._Send(Address, Port, Value)
            Catch
            End Try
        End Sub

    End Class
End Namespace
