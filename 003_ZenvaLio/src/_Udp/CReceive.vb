' Listens for UDP datagrams on a local port and raises events for connection, data, errors and
' disconnection. It can also send datagrams from the same socket. _Connect binds a UdpClient to
' IPAddress.Any, raises _evConnect and starts an asynchronous receive. Each completed read in
' _Async_Read decodes the bytes with the configured encoding, raises _evReceive and starts the
' next read. All per-instance state lives in stPrivate, and bClientInit decides whether
' _Disconnect has anything to close. The expected order is to construct, call _Connect, then call
' _Disconnect or Dispose.
Imports System.Net, System.Net.Sockets, System.Text
Imports ZenvaLio._Misc
Namespace _Udp
Public Class CReceive
    Implements IDisposable
    Private disposed As Boolean
    ' Implement IDisposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The disposed flag makes repeated Dispose calls do nothing, so Local_Finalize and its
    ''' disconnect event run at most once.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If
            Call Local_Finalize()
            ' Note that this is not thread safe.
            Me.disposed = True
        End If
    End Sub
    Public Event _evConnect(Key As String)
    Public Event _evDisconnect(Key As String)
    Public Event _evReceive(Key As String, oData As CReceive.S_ReceiveData)
    Public Event _evError(Key As String, Type As CReceive.EnumReceiveError, Value As String) 'MODIFY; Added Type variable

    ''' <summary>
    ''' Because S_Private is a Structure held in a field, assignments such as stPrivate.oClient =
    ''' ... change this instance's copy in place.
    ''' </summary>
    Private stPrivate As S_Private
    Private Structure S_Private
        Public Receive As S_Receive
        Public bClientInit As Boolean
        Public oClient As UdpClient
        Public oAsyncRead As AsyncCallback
        Public oEncoding As Encoding
        Public Local As S_Connection
        Public ReceiveOnAddress As String
    End Structure
    Public Sub New()
        stPrivate.oEncoding = Encoding.UTF8
        Call Me._Execute_New()
    End Sub
    Public Sub New(oEncoding As Encoding) 'ADD
        stPrivate.oEncoding = oEncoding
        Call Me._Execute_New()
    End Sub
    ''' <summary>
    ''' Shared by both constructors after the encoding is set. The delegate is built once here and
    ''' reused by every BeginReceive call.
    ''' </summary>
    Private Sub _Execute_New()
        stPrivate.oClient = Nothing
        stPrivate.bClientInit = False
        _Key = _Guid_Get() 'MODIFY; Removed the ToString method if GUID
        stPrivate.oAsyncRead = AddressOf Me._Async_Read
    End Sub
    ''' <summary>
    ''' _Disconnect runs first, so _evDisconnect can fire before the encoding is cleared. After
    ''' that, _Send with a string fails inside GetBytes, keeps its empty array and sends nothing.
    ''' </summary>
    Private Sub Local_Finalize()
        Call Me._Disconnect()
        Try
            stPrivate.oAsyncRead = Nothing
            stPrivate.oEncoding = Nothing
        Catch ex As Exception
        End Try
        stPrivate.Local = Nothing
    End Sub

    Public Enum EnumIpStatus
        Disconnected
        Connected
    End Enum
    Private Structure S_Receive
        Public Status As CReceive.EnumIpStatus
    End Structure
    Public Enum EnumReceiveError
        Connect
    End Enum
    Public Property _Key As String 'ADD
    Public Property _Status As EnumIpStatus
    Public ReadOnly Property _Local As S_Connection
        Get
            Return stPrivate.Local
        End Get
    End Property
    Public Sub _Connect(iPort As Integer)
        Call Me._Connect("", iPort)
    End Sub
    Public Sub _Connect(Address As String, iPort As Integer)
        Call Me._Connect(Address, iPort, False)
    End Sub
    Public Sub _Connect(Address As String, iPort As Integer, bReuseAddress As Boolean)
        Dim oLocalIp As IPEndPoint = Nothing
        Try
            If String.IsNullOrEmpty(Address) Then
                Address = IPAddress.Any.ToString
                stPrivate.ReceiveOnAddress = "255.255.255.255" 'ADD
            Else
                stPrivate.ReceiveOnAddress = Address 'ADD
            End If
            stPrivate.Local.Port = iPort
            stPrivate.Local.Address = ""
            oLocalIp = New IPEndPoint(IPAddress.Any, iPort)
            stPrivate.oClient = New UdpClient
            ' ReuseAddress must be set before Bind, or it has no effect on this bind. It is set either
            ' way, since Mono turns it on for every new socket.
            stPrivate.oClient.Client.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, If(bReuseAddress, 1, 0))
            stPrivate.oClient.Client.Bind(oLocalIp)
            ' bClientInit is set only after Bind succeeds. The Catch block and _Disconnect use it
            ' to decide who closes the socket.
            stPrivate.bClientInit = True
            Me._Status = EnumIpStatus.Connected
            oLocalIp = Nothing
            oLocalIp = CType(stPrivate.oClient.Client.LocalEndPoint, IPEndPoint)
            Dim oHostName As IPHostEntry
            Dim i As Integer
            Dim bFraudAddress As Boolean 'ADD
            If String.Compare(oLocalIp.Address.ToString, IPAddress.Any.ToString) = 0 Then 'ADD
                'checks if the address is any ip, so user did not request any ip address
                'use the local addressess in order to filter possible multicast address specified by user
                oHostName = Dns.GetHostEntry(Environment.MachineName)
                ' The first IPv4 host address for which _Ip_AddressIsSame returns True with
                ' ReceiveOnAddress becomes Local.Address, and the loop stops there.
                For i = 0 To oHostName.AddressList.Count - 1
                    If oHostName.AddressList(i).AddressFamily = Sockets.AddressFamily.InterNetwork Then
                        bFraudAddress = _Ip_AddressIsSame(stPrivate.ReceiveOnAddress, oHostName.AddressList(i).ToString)
                        If bFraudAddress Then 'effect
                            stPrivate.Local.Address = oHostName.AddressList(i).ToString
                            Exit For
                        End If
                    End If
                Next
                oHostName = Nothing
            Else 'ADD
                bFraudAddress = False
            End If
            ' Without a match, Local.Address comes from _Ip_GetIPv4 applied to the bound endpoint.
            If Not bFraudAddress Then Call _Ip_GetIPv4(oLocalIp, stPrivate.Local.Address) 'ADD
            ' Handlers of _evConnect run on the caller's thread before the first receive is
            ' started.
            RaiseEvent _evConnect(_Key)
            stPrivate.oClient.BeginReceive(stPrivate.oAsyncRead, 0)
        Catch ex As Exception
            RaiseEvent _evError(_Key, EnumReceiveError.Connect, ex.Message) 'ADD
            ' A socket that failed to bind is not yet counted by _Disconnect, so it is closed here.
            If Not stPrivate.bClientInit AndAlso stPrivate.oClient IsNot Nothing Then stPrivate.oClient.Close() : stPrivate.oClient = Nothing
            ' This acts only if the bind had succeeded, for example when the DNS lookup later
            ' throws. Only then is _evDisconnect raised after _evError.
            Call Me._Disconnect()
        End Try
        oLocalIp = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when _Status is Connected and a bound client exists.
    ''' </summary>
    Public Function _IsConnected() As Boolean
        Dim bResult As Boolean = False
        Select Case _Status
            Case EnumIpStatus.Connected
                If stPrivate.bClientInit Then bResult = True
                Exit Select
            Case Else
        End Select
        Return bResult
    End Function
    Public Structure S_ReceiveData
        Public Sender As S_Connection
        Public Value As String
        Public vArray() As Byte
    End Structure
    ''' <summary>
    ''' Runs once per completed receive. When the object is no longer connected, it records
    ''' Disconnected in Receive.Status and does not re-arm, which ends the loop. Otherwise,
    ''' exceptions from EndReceive or decoding are swallowed and the next read is still started.
    ''' </summary>
    Private Sub _Async_Read(Obj As IAsyncResult)
        Dim oData As New S_ReceiveData
        Dim oClientIp As IPEndPoint = Nothing
        Dim bRead As Boolean = False
        If Me._IsConnected Then
            Try
                If stPrivate.oClient IsNot Nothing Then
                    oData.vArray = stPrivate.oClient.EndReceive(Obj, oClientIp)
                    oData.Value = stPrivate.oEncoding.GetString(oData.vArray, 0, oData.vArray.Length)
                    ' Resets Sender so a datagram with no remote endpoint reports an empty address
                    ' and port 0.
                    oData.Sender = Nothing
                    If oClientIp IsNot Nothing Then
                        Try
                            oData.Sender.Address = oClientIp.Address.ToString
                            oData.Sender.Port = oClientIp.Port
                        Catch ex As Exception
                        End Try
                    End If
                    ' A zero-byte datagram decodes to "" and raises no event, so handlers never
                    ' see empty payloads.
                    If Not String.IsNullOrEmpty(oData.Value) Then 'ADD
                        RaiseEvent _evReceive(_Key, oData)
                    End If
                End If
            Catch ex As Exception : End Try
            bRead = True
        Else
            stPrivate.Receive.Status = EnumIpStatus.Disconnected
        End If
        oData = Nothing
        oClientIp = Nothing
        ' Re-arming happens only on the connected path and only while oClient is still set.
        If bRead Then
            Try
                If stPrivate.oClient IsNot Nothing Then
                    stPrivate.oClient.BeginReceive(stPrivate.oAsyncRead, 0)
                End If
            Catch ex As Exception : End Try
        End If
    End Sub
    ''' <summary>
    ''' Safe to call repeatedly: once bClientInit is False, nothing happens and no second event is
    ''' raised. The event fires after the state is cleared, so handlers see _IsConnected return
    ''' False.
    ''' </summary>
    Public Sub _Disconnect()
        If stPrivate.bClientInit Then
            Try
                stPrivate.oClient.Close()
            Catch ex As Exception
            End Try
            stPrivate.oClient = Nothing
            stPrivate.bClientInit = False
            _Status = EnumIpStatus.Disconnected
            'MODIFY; changed the position of the RaiseEvent... now it raises the event AFTER the disconnection...
            RaiseEvent _evDisconnect(_Key)
        End If
    End Sub
    ''' <summary>
    ''' If encoding throws, vByte stays a zero-length array and the byte overload sends nothing.
    ''' </summary>
    Public Sub _Send(Address As String, Port As Integer, Value As String)
        Dim vByte(-1) As Byte
        Try
            vByte = stPrivate.oEncoding.GetBytes(Value)
        Catch ex As Exception : End Try
        Me._Send(Address, Port, vByte)
        vByte = Nothing
    End Sub
    ''' <summary>
    ''' Sends nothing for an empty array or before _Connect. A Nothing array throws inside the Try
    ''' and is swallowed, as are send errors.
    ''' </summary>
    Public Sub _Send(Address As String, Port As Integer, vByte() As Byte)
        Try
            If vByte.Length > 0 Then
                If stPrivate.oClient IsNot Nothing Then
                    stPrivate.oClient.Send(vByte, vByte.Length, Address, Port)
                End If
            End If
        Catch ex As Exception : End Try
    End Sub

End Class
End Namespace
