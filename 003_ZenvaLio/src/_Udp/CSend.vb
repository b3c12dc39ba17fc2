' Wraps a UdpClient that is bound to one remote endpoint, sends strings or bytes, and can
' optionally listen for incoming datagrams, reporting outcomes through events tagged with a
' per-instance key. _Connect builds the client and records the remote and local endpoints. _Send
' starts an asynchronous send whose completion arrives in _Async_Send. When listening,
' _Async_Listen decodes each datagram and re-arms itself. The senders and both callbacks share the
' private state record, whose encoding converts text to bytes and back. _Status moves between
' Connected and SendInProgress around each send and drops to Disconnected on _Disconnect.
Imports System.Text.Encoding
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Mail
Imports ZenvaLio._Misc

Namespace _Udp
''' <summary>
''' Address-and-port pair used for the remote endpoint, the local endpoint and the sender of
''' received data.
''' </summary>
Public Structure S_Connection
    Dim Address As String
    Dim Port As Integer
End Structure
''' <summary>
''' Passed with _evSend: Start once BeginSend has been issued, End once EndSend has completed.
''' </summary>
Public Enum EnumSendStatus
    Start
    [End]
End Enum
Public Class CSend
    Implements IDisposable
    ''' <summary>
    ''' One received datagram: its raw bytes, their decoded text, and the sender, which stays empty
    ''' if the endpoint could not be read.
    ''' </summary>
    Public Structure S_ReceiveData
        Dim Sender As S_Connection
        Dim Value As String
        Dim vArray() As Byte
    End Structure
    ''' <summary>
    ''' State shared between the public calls and the async callbacks; the two AsyncCallback
    ''' delegates are built once in _Execute_New and reused for every begin call.
    ''' </summary>
    Private Structure S_Private
        Dim Value As String
        Dim bClientInit As Boolean
        Dim oClient As UdpClient
        Dim oAsyncListen, oAsyncSend As AsyncCallback
        Dim oEncoding As System.Text.Encoding
        Dim Local As S_Connection
    End Structure
    Public Enum EnumIpStatus
        Disconnected
        Connected
        SendInProgress
        ReceiveInProgress
    End Enum
    Public Enum EnumSendError
        None
        Connection
        SendingStart
        SendingEnd
        SendingTimeOut
    End Enum
#Region "Dispose Pattern"
    ' Flag: Has Dispose already been called?
    Dim disposed As Boolean = False
    ' Public implementation of Dispose pattern callable by consumers.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ' Private implementation of Dispose pattern.
    Private Sub Dispose(disposing As Boolean)
        ' Makes repeated Dispose calls do nothing after the first.
        If disposed Then
            Return
        End If
        If disposing Then
        End If
        ' Runs whether or not disposing is set, so the client is closed on either path.
        Local_Finalize()
        disposed = True
    End Sub
#End Region
    Public Event _evConnect(ByVal Key As String)
    Public Event _evDisconnect(ByVal Key As String)
    Public Event _evReceive(ByVal Key As String, ByVal oData As S_ReceiveData)
    Public Event _evSend(ByVal Key As String, ByVal Status As EnumSendStatus, ByVal Value As String)
    Public Event _evError(ByVal Key As String, ByVal Type As EnumSendError, ByVal Value As String)
    Private stPrivate As S_Private
    ''' <summary>
    ''' Exceptions from Close are swallowed, but Local is reset regardless because it sits after the
    ''' Try block.
    ''' </summary>
    Private Sub Local_Finalize()
        Try
            stPrivate.oAsyncListen = Nothing
            stPrivate.oAsyncSend = Nothing
            stPrivate.oEncoding = Nothing
            If stPrivate.oClient IsNot Nothing Then
                stPrivate.oClient.Close()
                stPrivate.oClient = Nothing
                stPrivate.bClientInit = False
            End If
            stPrivate.Value = Nothing
        Catch ex As Exception

        End Try
        stPrivate.Local = Nothing
    End Sub
    Sub New()
        ' UTF8 is used both to encode outgoing text and to decode received bytes.
        stPrivate.oEncoding = System.Text.Encoding.UTF8
        _Execute_New()
    End Sub
    Sub New(ByVal oEncoding As System.Text.Encoding)
        stPrivate.oEncoding = oEncoding
        _Execute_New()
    End Sub
    Private Sub _Execute_New()
        stPrivate.oClient = Nothing
        stPrivate.bClientInit = False
        ' _Key identifies this instance in every event it raises, so one handler can serve several
        ' instances.
        Me._Key = _Guid_Get()
        stPrivate.oAsyncListen = New AsyncCallback(AddressOf Me._Async_Listen)
        stPrivate.oAsyncSend = New AsyncCallback(AddressOf Me._Async_Send)
    End Sub
    Property _Key As String
    Property _Remote As S_Connection
    Property _Status As EnumIpStatus
    ReadOnly Property _Local As S_Connection
        Get
            Return stPrivate.Local
        End Get
    End Property
    ''' <summary>
    ''' True only when the status is one of the three active states and a client has been created;
    ''' after a failed _Connect the status is Disconnected, so this returns False.
    ''' </summary>
    Function _IsConnected() As Boolean
        Dim bRet As Boolean : bRet = False
        Select Case _Status
            Case EnumIpStatus.Connected, EnumIpStatus.SendInProgress, EnumIpStatus.ReceiveInProgress
                If stPrivate.bClientInit = True Then
                    bRet = True
                End If
            Case Else
        End Select
        Return bRet
    End Function
    ''' <summary>
    ''' Rebuilds the client only when not connected or when the port or address differs by a
    ''' case-sensitive comparison; calling again with the same target while connected does nothing,
    ''' including not starting a listen.
    ''' </summary>
    Sub _Connect(ByVal Address As String, ByVal Port As Integer, Optional ByVal bListen As Boolean = False)
        Dim oIp As System.Net.EndPoint : oIp = Nothing
        Dim bIsDifferent As Boolean : bIsDifferent = False
        If Me._IsConnected = False Then
            bIsDifferent = True
        Else
            If Me._Remote.Port <> Port OrElse String.Compare(Me._Remote.Address, Address) <> 0 Then
                bIsDifferent = True
            End If
        End If
        Dim stIp As S_Connection
        Dim oLocal As IPEndPoint
        If bIsDifferent = True Then
            ' Closing the old client first stops its receive loop, because that callback no longer
            ' finds its client current.
            Me._Disconnect()
            Try
                stIp.Address = Address
                stIp.Port = Port
                Me._Remote = stIp
                oIp = _Ip_GetAddressNetwork(Me._Remote.Address, Me._Remote.Port)
                stPrivate.oClient = New UdpClient()
                stPrivate.bClientInit = True
                ' Connect on a UDP socket exchanges no packets; it fixes the default destination
                ' and binds an ephemeral local port, which is why LocalEndPoint is readable right
                ' after.
                stPrivate.oClient.Connect(CType(oIp, IPEndPoint))
                oLocal = CType(stPrivate.oClient.Client.LocalEndPoint, IPEndPoint)
                _Ip_GetIPv4(oLocal, stPrivate.Local.Address)
                stPrivate.Local.Port = oLocal.Port
                Me._Status = EnumIpStatus.Connected
                RaiseEvent _evConnect(_Key)
            Catch ex As Exception
                ' After a failure _Disconnect leaves the status Disconnected, so the listen branch
                ' below is skipped.
                RaiseEvent _evError(_Key, EnumSendError.Connection, ex.Message)
                Me._Disconnect()
            End Try
            If bListen = True Then
                If Me._Status = EnumIpStatus.Connected Then
                    Try
                        ' The client is passed as the async state so the callback can confirm it
                        ' is still the current one.
                        stPrivate.oClient.BeginReceive(stPrivate.oAsyncListen, stPrivate.oClient)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        oLocal = Nothing
        stIp = Nothing
        oIp = Nothing
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread. It decodes the whole buffer with the shared encoding and
    ''' raises _evReceive only for non-empty text, so a zero-length datagram is dropped silently.
    ''' </summary>
    Private Sub _Async_Listen(ByVal Obj As IAsyncResult)
        Dim stArg As New S_ReceiveData : stArg = Nothing
        Dim oIp As IPEndPoint : oIp = Nothing
        Try
            ' EndReceive fills oIp with the endpoint the datagram came from.
            stArg.vArray = CType(Obj.AsyncState, UdpClient).EndReceive(Obj, oIp)
            stArg.Value = stPrivate.oEncoding.GetString(stArg.vArray, 0, stArg.vArray.Length)
            stArg.Sender = Nothing
            If oIp IsNot Nothing Then
                Try
                    stArg.Sender.Address = oIp.Address.ToString()
                    stArg.Sender.Port = oIp.Port
                Catch ex As Exception
                End Try
            End If
            If String.IsNullOrEmpty(stArg.Value) = False Then
                RaiseEvent _evReceive(_Key, stArg)
            End If
        Catch ex As Exception
        End Try
        stArg = Nothing
        oIp = Nothing
        ' This runs even when the receive above failed, so one bad datagram does not end
        ' listening. Once _Disconnect has closed, cleared or replaced the client, the loop stops
        ' here.
        Try
            If stPrivate.oClient IsNot Nothing AndAlso stPrivate.oClient Is Obj.AsyncState Then
                stPrivate.oClient.BeginReceive(stPrivate.oAsyncListen, stPrivate.oClient)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Once the client is closed, a pending receive fails in EndReceive and is not re-armed. Remote
    ''' is cleared, so a later _Connect always counts as different.
    ''' </summary>
    Sub _Disconnect()
        Try
            If stPrivate.oClient IsNot Nothing Then
                stPrivate.oClient.Close()
                stPrivate.oClient = Nothing
                stPrivate.bClientInit = False
            End If
            Me._Status = EnumIpStatus.Disconnected
            Me._Remote = Nothing
        Catch ex As Exception
        End Try
    End Sub
    Sub _Send(ByVal Value As String)
        Dim arrvByte() As Byte
        Try
            Me._Status = EnumIpStatus.SendInProgress
            ' Stored so _Async_Send can report the text; a second send issued before the first
            ' completes overwrites it.
            stPrivate.Value = Value
            arrvByte = stPrivate.oEncoding.GetBytes(stPrivate.Value)
            ' Without a client, nothing is sent and no event is raised.
            If stPrivate.oClient IsNot Nothing Then
                ' Under Mono a connected client drops its connection after a failed send.
                If stPrivate.oClient.Client.Connected = False Then
                    ' Reconnects to the stored _Remote before sending.
                    stPrivate.oClient.Connect(CType(_Ip_GetAddressNetwork(Me._Remote.Address, Me._Remote.Port), IPEndPoint))
                End If
                stPrivate.oClient.BeginSend(arrvByte, arrvByte.Length, stPrivate.oAsyncSend, stPrivate.oClient)
                ' Start is raised after BeginSend returns, so the End event from the callback
                ' thread may arrive before or after it.
                RaiseEvent _evSend(_Key, EnumSendStatus.Start, stPrivate.Value)
            End If
        Catch ex As Exception
            ' A failure to start restores Connected so the next send can proceed.
            Me._Status = EnumIpStatus.Connected
            RaiseEvent _evError(_Key, EnumSendError.SendingStart, ex.Message)
        End Try
        arrvByte = Nothing
        arrvByte = Nothing
    End Sub
    ''' <summary>
    ''' The bytes are sent unchanged; the decoded text is kept only for the events.
    ''' </summary>
    Sub _Send(ByVal vByte() As Byte)
        Try
            Me._Status = EnumIpStatus.SendInProgress
            stPrivate.Value = stPrivate.oEncoding.GetString(vByte)
            If stPrivate.oClient IsNot Nothing Then
                If stPrivate.oClient.Client.Connected = False Then
                    stPrivate.oClient.Connect(CType(_Ip_GetAddressNetwork(Me._Remote.Address, Me._Remote.Port), IPEndPoint))
                End If
                stPrivate.oClient.BeginSend(vByte, vByte.Length, stPrivate.oAsyncSend, stPrivate.oClient)
                RaiseEvent _evSend(_Key, EnumSendStatus.Start, stPrivate.Value)
            End If
        Catch ex As Exception
            Me._Status = EnumIpStatus.Connected
            RaiseEvent _evError(_Key, EnumSendError.SendingStart, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completion callback for both _Send overloads. The byte count from EndSend is not used, and
    ''' the status returns to Connected whether the send ended normally or with an error reported as
    ''' SendingEnd.
    ''' </summary>
    Private Sub _Async_Send(ByVal Obj As IAsyncResult)
        Dim strValue As String : strValue = Nothing
        Try
            strValue = stPrivate.Value
            Dim iLen As Integer : iLen = CType(Obj.AsyncState, UdpClient).EndSend(Obj)
            Me._Status = EnumIpStatus.Connected
            RaiseEvent _evSend(_Key, EnumSendStatus.[End], strValue)
        Catch ex As Exception
            Me._Status = EnumIpStatus.Connected
            RaiseEvent _evError(_Key, EnumSendError.SendingEnd, ex.Message)
        End Try
        strValue = Nothing
    End Sub
End Class
End Namespace
