Imports System.Threading
Imports System.Globalization
Imports ZenvaLio._Date
Imports ZenvaLio._Misc
Imports ZenvaLio._String

Public Class CRemote

#Region " Delegates "

    ''' <summary>
    ''' Signature for _evExist. The worker loop passes True once remotes have answered after a
    ''' connection, and False when none has answered within _TimeoutSend milliseconds of the first
    ''' broadcast.
    ''' </summary>
    Public Delegate Sub _evExistEventHandler(ByVal sender As Object, ByVal bValue As Boolean)
    ''' <summary>
    ''' Signature for _evAdded. bValue is True only when a remote reports the key in add mode and
    ''' the upgrade check passes. Value carries the parsed key, or Nothing when the worker loop or
    ''' the maintenance pass reports the failure, and ValueAux carries the raw packet or an empty
    ''' string.
    ''' </summary>
    Public Delegate Sub _evAddedEventHandler(ByVal sender As Object, ByVal bValue As Boolean, ByVal Value As CCheckKey.S_Key, ByVal ValueAux As String)
    ''' <summary>
    ''' Signature for _evChanged, raised when a $CCHECKVALUE packet parses to a key different from
    ''' the one stored for that remote; ValueAux is the raw packet.
    ''' </summary>
    Public Delegate Sub _evChangedEventHandler(ByVal sender As Object, ByVal Value As CCheckKey.S_Key, ByVal ValueAux As String)

    Public Delegate Sub _evLogEventHandler(ByVal sender As Object, ByVal Value As String)

#End Region

#Region " Events "

    Public Event _evExist As _evExistEventHandler
    Public Event _evAdded As _evAddedEventHandler
    Public Event _evChanged As _evChangedEventHandler

    Public Event _evLog As _evLogEventHandler

#End Region

#Region " Structs "

    ''' <summary>
    ''' Holds the worker thread and the flag that guards _Start and _Stop; Active is set before the
    ''' thread starts and cleared before it is aborted.
    ''' </summary>
    Private Structure WorkerState
        Public Active As Boolean
        Public Thread As Thread
    End Structure
    ''' <summary>
    ''' Step of the worker loop. The field starts at its default Waiting, where the loop only
    ''' sleeps, until _Start sets Start, which moves on to CheckKeys after a single pass.
    ''' </summary>
    Private Enum EnumStep
        Waiting = 0
        Start = 1
        CheckKeys = 4
    End Enum
    ''' <summary>
    ''' Shared by the worker loop, the send helpers and the receive handler. iServer is the index
    ''' into _remotes of the remote currently asked to add the product, or -1 for none.
    ''' sProductAdded is the last add packet without host or remote arguments, and
    ''' sProductAddedFound is the domain of the remote that answered. sProduct gates status packets,
    ''' and tAdded is when the last add or broadcast went out.
    ''' </summary>
    Private Structure SessionState
        Public iStep As EnumStep
        Public tAdded As DateTime
        Public iServer As Integer
        Public sProductAddedFound As String
        Public sProductAdded As String
        Public sProduct As String
    End Structure
    ''' <summary>
    ''' One remote that answered a broadcast, found by sRemote. tExist is when it was last heard
    ''' from and drives the 15 second removal; tAdded and tChanged are when the last targeted start
    ''' and status packets were sent to it. As a structure, any entry read from _remotes is a copy
    ''' and must be written back through the list indexer.
    ''' </summary>
    Friend Structure RemoteEntry
        Public tExist As DateTime
        Public tAdded As DateTime
        Public tChanged As DateTime
        Public sRemote As String
        Public sDomain As String
        Public oKey As CCheckKey.S_Key
        Public oProducts() As CCheckKey.S_Product
    End Structure

#End Region

#Region " Declarations "

    ''' <summary>
    ''' Host the send socket connects to on port 29008; the worker loop reconnects when this differs
    ''' from the address it last used.
    ''' </summary>
    Private m_sAddress As String
    ''' <summary>
    ''' Milliseconds, used both as the wait for the first remote answers and as the wait for a
    ''' $CCHECKINFO reply before the next remote is asked.
    ''' </summary>
    Private m_iTimeoutSend As Long
    ''' <summary>
    ''' Identifier put in every packet; replies whose id argument differs are ignored. _Add and
    ''' _Remove build it from the product string and a GUID when it is empty.
    ''' </summary>
    Private m_sID As String
    ''' <summary>
    ''' Dotted version used by m_CheckUpgrade; while it is empty the upgrade check always passes.
    ''' </summary>
    Private m_sApplicationVersion As String

    Private m_oThread As WorkerState
    Private m_oValues As SessionState

    ' Application
    Private ReadOnly m_tComm As Stopwatch

    ' Udp
    Private WithEvents udpSend As ZenvaLio._Udp.CSend
    ''' <summary>
    ''' Receive socket bound to a local port in the 29100 to 29500 range. Its port goes into the
    ''' host argument of outgoing packets, and what it receives is parsed by the same handler as
    ''' replies on the send socket.
    ''' </summary>
    Private WithEvents udpReceive As ZenvaLio._Udp.CReceive

    ' Settings
    Friend ReadOnly _remotes As List(Of RemoteEntry)

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Sets the send timeout to 3000 ms and leaves address and ID empty; nothing is sent until
    ''' _Start runs the loop, and the loop needs _Address to connect.
    ''' </summary>
    Public Sub New()

        Me._Address = String.Empty
        Me._TimeoutSend = 3000
        Me._ID = String.Empty
        Me._Application_Version = String.Empty
        m_tComm = New Stopwatch
        udpSend = New ZenvaLio._Udp.CSend
        udpReceive = New ZenvaLio._Udp.CReceive
        _remotes = New List(Of RemoteEntry)

    End Sub

#End Region

#Region " Properties "

    Public Property _Address As String
        Get
            Return m_sAddress
        End Get
        Set(value As String)
            m_sAddress = value
        End Set
    End Property
    Public Property _TimeoutSend As Long
        Get
            Return m_iTimeoutSend
        End Get
        Set(value As Long)
            m_iTimeoutSend = value
        End Set
    End Property
    Public Property _ID As String
        Get
            Return m_sID
        End Get
        Set(value As String)
            m_sID = value
        End Set
    End Property
    Public Property _Application_Version() As String
        Get
            Return m_sApplicationVersion
        End Get
        Set(ByVal value As String)
            m_sApplicationVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Count of known remotes, not a highest index; valid indexes run from 0 to this value minus
    ''' one.
    ''' </summary>
    Public ReadOnly Property _MaxRemote As Integer
        Get
            Return _remotes.Count
        End Get
    End Property
    ''' <summary>
    ''' Highest iKey among the products reported for the remote, or -1 when it has no product array
    ''' or an empty one; for products with keys 0, 2 and 1 the result is 2. An out-of-range iRemote
    ''' throws from the list indexer.
    ''' </summary>
    Default Public ReadOnly Property _MaxKey(ByVal iRemote As Integer) As Integer
        Get

            Dim iReturn As Integer = -1
            With _remotes(iRemote)
                If Not .oProducts Is Nothing Then
                    For iProduct As Integer = 0 To .oProducts.Length - 1
                        iReturn = Math.Max(iReturn, _remotes(iRemote).oProducts(iProduct).iKey)
                    Next
                End If
            End With
            Return iReturn

        End Get
    End Property
    ''' <summary>
    ''' Linear search of the remote's products for the first entry matching both the key number and
    ''' the product key. When none matches, or iRemote is out of range and the exception is caught,
    ''' a default S_Product is returned, so callers cannot tell a missing product from an empty one.
    ''' </summary>
    Public ReadOnly Property _Product(ByVal iRemote As Integer, ByVal iKey As Integer, ByVal iProduct As CHwKey.EnumKeyProducts) As CCheckKey.S_Product
        Get

            Dim oReturn As New CCheckKey.S_Product
            Try
                With _remotes(iRemote)
                    If Not .oProducts Is Nothing Then
                        For iProductAux As Integer = 0 To .oProducts.Length - 1
                            With _remotes(iRemote).oProducts(iProductAux)
                                If .iKey = iKey Then
                                    If .oProduct.Key = iProduct Then
                                        oReturn = _remotes(iRemote).oProducts(iProductAux)
                                        Exit For
                                    End If
                                End If
                            End With
                        Next
                    End If
                End With
            Catch ex As Exception

            End Try
            Return oReturn

        End Get
    End Property

#End Region

#Region " Methods "

#Region " Routine "

    Public Sub _Init()

    End Sub
    ''' <summary>
    ''' Disconnects and disposes both UDP objects and drops the references. Each side has its own
    ''' Try so a failure on the send side still releases the receive side; the worker loop uses
    ''' both, so it must be stopped first, as _Dispose does.
    ''' </summary>
    Public Sub _DeInit()

        ' Udp
        Try
            udpSend._Disconnect()
            udpSend.Dispose()
            udpSend = Nothing
        Catch ex As Exception
        End Try
        Try
            udpReceive._Disconnect()
            udpReceive.Dispose()
            udpReceive = Nothing
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Stops the worker thread before tearing down the sockets it uses.
    ''' </summary>
    Public Sub _Dispose()

        Try
            _Stop()
            _DeInit()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Returns without effect while the thread flag is set. Otherwise it builds a new thread and
    ''' sets the step to Start, so the first pass resets the address bookkeeping before the thread
    ''' starts.
    ''' </summary>
    Public Sub _Start()

        ' Check already running
        If m_oThread.Active Then Return
        ' m_Thread_Initialize returns False only if creating the thread throws.
        If Not m_Thread_Initialize() Then Return
        If m_oThread.Thread.IsAlive Then Return

        ' Thread
        Me.m_oValues.iStep = EnumStep.Start

        ' Start
        m_oThread.Thread.Start()

    End Sub
    Public Sub _Stop()

        m_Thread_DeInit()

    End Sub

    ''' <summary>
    ''' Creates the thread on m_Thread_Main as a background thread and marks it active; it also
    ''' returns True when the flag was already set.
    ''' </summary>
    Private Function m_Thread_Initialize() As Boolean

        Dim bReturn As Boolean = False
        Try

            ' Check already initialized
            If Not Me.m_oThread.Active Then

                ' Declarations
                Dim oThread As Thread = New Thread(AddressOf m_Thread_Main)

                Me.m_oThread.Thread = oThread

                ' Disable Join for interface disposing
                Me.m_oThread.Thread.IsBackground = True

                Me.m_oThread.Active = True

            End If

            ' Return
            bReturn = True

        Catch ex As Exception
        End Try

        ' Return
        Return bReturn

    End Function
    ''' <summary>
    ''' Clears the flag before aborting so _Start can run again. The reference is dropped outside
    ''' the Try, even when the abort throws, so the next _Start always builds a fresh thread.
    ''' </summary>
    Private Sub m_Thread_DeInit()

        Try

            ' Check already deinitialized
            If Me.m_oThread.Active Then
                Me.m_oThread.Active = False
                Me.m_oThread.Thread.Abort()
            End If

        Catch ex As Exception
        End Try
        Me.m_oThread.Thread = Nothing

    End Sub

    ''' <summary>
    ''' Worker loop, one pass about every 30 ms. Its locals carry state between passes: sServerAdded
    ''' is the address last connected, and bCheckStart, bCheck and bCheckConnected are one-shot
    ''' flags re-armed on each reconnect. tReCheck times the first answers, and [Next] spaces the
    ''' remote maintenance to 2.5 seconds.
    ''' </summary>
    Private Sub m_Thread_Main()

        ' Variables
        Dim bCheck As Boolean
        Dim bCheckStart As Boolean
        Dim bCheckConnected As Boolean
        Dim iPort As Integer

        Dim iIndex As Integer

        Dim sServerAdded As String = String.Empty
        Dim oRemote As RemoteEntry
        Dim sMessage As String = String.Empty

        Dim tReCheck As New Stopwatch
        Dim [Next] As New Stopwatch

        ' Main Loop
        While True

            Select Case Me.m_oValues.iStep

                ' Runs once per _Start; emptying sServerAdded makes the next CheckKeys pass
                ' reconnect even if the address has not changed.
                Case EnumStep.Start

                    ' Main Values
                    Me.m_oValues.iStep = EnumStep.CheckKeys

                    ' Check
                    sServerAdded = String.Empty

                ' Reconnects the send socket when it has dropped or _Address has changed, then
                ' re-arms the one-shot flags and sets iServer to -1 so the add sequence restarts
                ' from the first remote.
                Case EnumStep.CheckKeys

                    ' Udp
                    ' Old server and new Is connected
                    ' New server and old Is connected
                    If Not udpSend._IsConnected OrElse sServerAdded <> Me._Address Then

                        ' Disconnect
                        Try
                            udpSend._Disconnect()
                        Catch ex As Exception
                        End Try

                        ' Server
                        sServerAdded = Me._Address

                        ' Connect
                        Try
                            ' Port 29008 is the fixed remote port for every packet. Errors are
                            ' swallowed; _IsConnected then stays False and the next pass tries
                            ' again.
                            udpSend._Connect(Me._Address, 29008, False)
                        Catch ex As Exception
                        End Try

                        ' Flags
                        bCheckStart = True
                        bCheck = True
                        Me.m_oValues.iServer = -1
                        bCheckConnected = True

                    End If
                    ' Each pass without a receive connection tries the next local port. 0 becomes
                    ' 29100, 29100 becomes 29101, and 29500 wraps back to 29100, so a port that
                    ' fails is left after one pass.
                    If Not udpReceive._IsConnected Then

                        ' Port
                        If iPort >= 29100 AndAlso iPort < 29500 Then
                            iPort += 1
                        Else
                            iPort = 29100
                        End If

                        ' Connect
                        Try
                            udpReceive._Connect(iPort)
                        Catch ex As Exception
                        End Try

                    End If
                    ' Nothing below runs until both sockets are up, so every packet sent from here
                    ' carries a host argument.
                    If udpSend._IsConnected AndAlso udpReceive._IsConnected Then

                        ' Connected Pre
                        If bCheckStart Then

                            ' Check
                            bCheckStart = False
                            ' The first broadcast after connecting has no remote argument; remotes
                            ' answer with $CCHECKREPLY and the receive handler adds them to
                            ' _remotes.
                            m_Checking_SendCommand_CheckingStart()

                            ' Timer
                            tReCheck.Restart()

                        End If

                        ' TimeoutSend
                        If tReCheck.ElapsedMilliseconds >= Me._TimeoutSend Then
                            ' Reset stops the stopwatch at zero, so this branch fires once per
                            ' connection, _TimeoutSend ms after the first broadcast. _evExist
                            ' False is raised only if no remote has answered by then.
                            tReCheck.Reset()

                            ' No remotes
                            If Me._MaxRemote = 0 Then
                                RaiseEvent _evExist(Me, False)
                            End If

                        End If

                        ' Connected
                        If bCheck AndAlso Me._MaxRemote > 0 Then

                            ' Check
                            bCheck = False
                            ' Raised once per connection, on the first pass that sees at least one
                            ' remote.
                            RaiseEvent _evExist(Me, True)

                        End If

                        ' Connected to master remote
                        If bCheckConnected AndAlso Not m_tComm.IsRunning OrElse m_tComm.ElapsedMilliseconds >= Me._TimeoutSend Then

                            ' Data
                            If Me.m_oValues.iServer >= 0 AndAlso Me.m_oValues.iServer < Me._MaxRemote Then

                                ' Initialize
                                oRemote = Me._remotes(Me.m_oValues.iServer)
                                ' The remote that did not answer in time loses its stored key
                                ' before the next one is tried.
                                oRemote.oKey = Nothing
                                Me._remotes(Me.m_oValues.iServer) = oRemote

                            End If

                            ' Data Information
                            If bCheckConnected AndAlso Me.m_oValues.iServer = -1 _
                            OrElse Me.m_oValues.iServer >= 0 Then

                                ' Others still
                                If Me.m_oValues.iServer < Me._MaxRemote - 1 Then

                                    ' Network
                                    sMessage = Me.m_oValues.sProductAdded
                                    ' m_Checking_SendCommand increments iServer, so from -1 the
                                    ' packet goes to remote 0 and from 0 to remote 1. With two
                                    ' remotes and iServer at 1 the test above fails and the
                                    ' sequence ends at CheckFalse.
                                    m_Checking_SendCommand(sMessage)

                                Else

                                    ' No One
                                    GoTo CheckFalse
                                End If

                            Else

                                ' None
CheckFalse:
                                ' Reached when every remote has been tried or none is known. It
                                ' clears the found domain and reports a failed add, and it stops
                                ' m_tComm so only a reconnect starts the sequence again.
                                Me.m_oValues.iServer = -1
                                Me.m_oValues.sProductAddedFound = String.Empty

                                ' Event
                                RaiseEvent _evAdded(Me, False, Nothing, String.Empty)

                                ' Timer
                                m_tComm.Reset()

                            End If

                            ' Flags
                            bCheckConnected = False

                        End If

                        ' Comprobacion constante de la llave usb
                        If Me._MaxRemote > 0 Then

                            ' Última comunicación hace mas de 5 segundos
                            If modDate._ElapsedMilliseconds(Me.m_oValues.tAdded, DateTime.UtcNow) >= 5000 Then

                                ' Actualización información
                                Me.m_oValues.tAdded = DateTime.UtcNow
                                ' Re-broadcasts every 5 seconds while remotes are known, so new
                                ' remotes are found and known ones refresh tExist through their
                                ' replies.
                                m_Checking_SendCommand_CheckingStart()

                            End If

                        End If

                    End If

                    ' Check
                    If Not [Next].IsRunning OrElse [Next].ElapsedMilliseconds >= 2500 Then
                        ' Runs on the first pass and then every 2500 ms, whether or not the
                        ' sockets are connected.
                        Try

                            ' Keys
                            For iIndex = _remotes.Count - 1 To 0 Step -1

                                ' Iterates from the end so RemoveAt does not shift entries not yet
                                ' visited. A remote not heard from for 15 seconds is removed;
                                ' otherwise it gets at most one targeted packet per pass: a start
                                ' packet when 5 seconds have passed since tAdded, or else a status
                                ' packet when 5 seconds have passed since tChanged.
                                If modDate._ElapsedMilliseconds(_remotes(iIndex).tExist, DateTime.UtcNow) >= 15000 Then

                                    ' Clear information for inactive products
                                    If String.Compare(Me.m_oValues.sProductAddedFound, _remotes(iIndex).sDomain, StringComparison.OrdinalIgnoreCase) = 0 Then

                                        ' Values
                                        Me.m_oValues.iServer = -1
                                        ' Only the remote whose domain matches sProductAddedFound,
                                        ' compared case-insensitively, triggers the failed
                                        ' _evAdded.
                                        Me.m_oValues.sProductAddedFound = String.Empty

                                        ' Event
                                        RaiseEvent _evAdded(Me, False, Nothing, String.Empty)

                                    End If

                                    ' Delete
                                    If iIndex < Me.m_oValues.iServer Then Me.m_oValues.iServer -= 1
                                    ' iServer is decremented for removals before it, so it keeps
                                    ' pointing at the same remote; removing the entry at iServer
                                    ' itself leaves the index on the entry that followed.
                                    _remotes.RemoveAt(iIndex)

                                ElseIf modDate._ElapsedMilliseconds(_remotes(iIndex).tAdded, DateTime.UtcNow) >= 5000 Then

                                    ' SendMessage
                                    oRemote = _remotes(iIndex)
                                    m_Checking_SendCommand_CheckingStart(oRemote)

                                    ' Time
                                    oRemote.tAdded = DateTime.UtcNow
                                    ' Written back because the list indexer returned a copy of the
                                    ' structure.
                                    _remotes(iIndex) = oRemote

                                ElseIf modDate._ElapsedMilliseconds(_remotes(iIndex).tChanged, DateTime.UtcNow) >= 5000 Then

                                    ' SendMessage
                                    oRemote = _remotes(iIndex)
                                    ' Sends nothing while sProduct is empty, but tChanged is still
                                    ' advanced.
                                    m_Checking_SendCommand_CheckingStatus(oRemote)

                                    ' Time
                                    oRemote.tChanged = DateTime.UtcNow
                                    _remotes(iIndex) = oRemote

                                End If
                            Next

                        Catch ex As Exception
                        End Try
                        ' Restarting after the Try keeps the 2.5 second spacing even when the
                        ' maintenance body throws.
                        [Next].Restart()

                    End If

            End Select

            ' Delay
            Thread.Sleep(30)

        End While

    End Sub

    ''' <summary>
    ''' Broadcast form of the start packet, without a remote argument. When the send socket is
    ''' connected, the host argument joins the local receive port and the send socket's local
    ''' address with the same lookup string that is passed to _ExtractArg.
    ''' </summary>
    Private Sub m_Checking_SendCommand_CheckingStart()

        ' Variables
        Dim sCommand As String

        ' Packet Base
        sCommand = "$CCHECKSTART " _
        & _DoubleQuoteEnclose("id=" & Me._ID) & " " _
        & _DoubleQuoteEnclose("domain=" & Environment.MachineName)

        ' Send
        If udpSend._IsConnected Then sCommand = sCommand & " " & _DoubleQuoteEnclose("host=" & CStr(udpReceive._Local.Port) & StringLookup.a(1159531495) & udpSend._Local.Address)
        udpSend._Send(sCommand)

    End Sub
    ''' <summary>
    ''' Same start packet addressed to one remote through the remote argument. It is sent when a
    ''' remote first replies and again from the maintenance pass.
    ''' </summary>
    Private Sub m_Checking_SendCommand_CheckingStart(ByVal oServer As RemoteEntry)

        ' Variables
        Dim sCommand As String

        ' Packet Base
        sCommand = "$CCHECKSTART " _
        & _DoubleQuoteEnclose("id=" & Me._ID) & " " _
        & _DoubleQuoteEnclose("remote=" & oServer.sRemote) & " " _
        & _DoubleQuoteEnclose("domain=" & Environment.MachineName)

        ' Send
        If udpSend._IsConnected Then sCommand = sCommand & " " & _DoubleQuoteEnclose("host=" & CStr(udpReceive._Local.Port) & StringLookup.a(1159531495) & udpSend._Local.Address)
        udpSend._Send(sCommand)

    End Sub
    ''' <summary>
    ''' Status request to one remote for the product last added; nothing is built or sent while
    ''' sProduct is empty.
    ''' </summary>
    Private Sub m_Checking_SendCommand_CheckingStatus(ByVal oServer As RemoteEntry)

        ' Variables
        Dim sCommand As String

        ' Packet Base
        If Not String.IsNullOrEmpty(Me.m_oValues.sProduct) Then

            ' Packet Base
            sCommand = "$CCHECKSTATUS " _
            & _DoubleQuoteEnclose("id=" & Me._ID) & " " _
            & _DoubleQuoteEnclose("remote=" & oServer.sRemote) & " " _
            & _DoubleQuoteEnclose("domain=" & Environment.MachineName)

            ' Product
            sCommand &= " " & _DoubleQuoteEnclose("prod=" & Me.m_oValues.sProduct)

            ' Send
            If udpSend._IsConnected Then sCommand = sCommand & " " & _DoubleQuoteEnclose("host=" & CStr(udpReceive._Local.Port) & StringLookup.a(1159531495) & udpSend._Local.Address)
            udpSend._Send(sCommand)

        End If

    End Sub
    ''' <summary>
    ''' Add with no user argument.
    ''' </summary>
    Public Sub _Add(ByVal ProductStr As String)

        _Add(ProductStr, String.Empty)

    End Sub
    ''' <summary>
    ''' Builds the $CCHECKADD packet and stores it with the product as the session's current
    ''' request. It then resets the remote sequence to -1, so the send goes to remote 0. Product P
    ''' and user U give id, domain, prod=P and user=U arguments, each wrapped by
    ''' _DoubleQuoteEnclose.
    ''' </summary>
    Public Sub _Add(ByVal ProductStr As String, ByVal User As String)

        ' Variables
        Dim sMessage As String = String.Empty

        ' Verificar ID
        If String.IsNullOrEmpty(Me._ID) Then Me._ID = ProductStr & "_" & modMiscellaneous._Guid_Get()

        ' Packet Base
        sMessage = "$CCHECKADD " _
        & _DoubleQuoteEnclose("id=" & Me._ID) & " " _
        & _DoubleQuoteEnclose("domain=" & Environment.MachineName)

        ' Send
        sMessage = sMessage & " " & _DoubleQuoteEnclose("prod=" & ProductStr)
        ' An empty or Nothing user adds no argument.
        If Not String.IsNullOrEmpty(User) Then sMessage = sMessage & " " & _DoubleQuoteEnclose("user=" & User)

        ' Last
        m_oValues.sProductAdded = sMessage
        ' sProduct also gates the periodic status packets.
        m_oValues.sProduct = ProductStr
        m_oValues.iServer = -1

        ' Send
        m_Checking_SendCommand(sMessage)

    End Sub
    ''' <summary>
    ''' Sends the stored request to the next remote in order. When either socket is down nothing is
    ''' sent and iServer is unchanged, but m_tComm is still restarted.
    ''' </summary>
    Private Sub m_Checking_SendCommand(ByVal sMessage As String)

        Try

            ' Verificar Conexión
            If udpSend._IsConnected AndAlso udpReceive._IsConnected Then

                ' Data
                Me.m_oValues.sProductAdded = sMessage

                ' Control Udp 0x04. Reenvio del primer broadcast hasta no recibir de respuesta
                ' Si se ha recibido, intenta mandar comando sobre el ultimo servidor que ha contestado al primer broadcast
                If udpSend._IsConnected Then

                    ' Command
                    sMessage = sMessage & " " & _DoubleQuoteEnclose("host=" & CStr(udpReceive._Local.Port) & StringLookup.a(1159531495) & udpSend._Local.Address)

                End If

                ' Mas de un servidor, siguiente servidor
                Me.m_oValues.iServer = Me.m_oValues.iServer + 1
                ' Past the last remote the index drops back to -1 and nothing is sent.
                ' sProductAdded keeps the packet without host or remote arguments, so each resend
                ' appends them afresh.
                If Me.m_oValues.iServer >= 0 AndAlso Me.m_oValues.iServer < Me._MaxRemote Then

                    ' Envio
                    sMessage = sMessage & " " & _DoubleQuoteEnclose("remote=" & _remotes(Me.m_oValues.iServer).sRemote)
                    ' Setting tAdded here also delays the worker loop's 5 second re-broadcast.
                    Me.m_oValues.tAdded = DateTime.UtcNow
                    udpSend._Send(sMessage)

                Else
                    Me.m_oValues.iServer = -1
                End If

            End If

            ' Timer Comm
            m_tComm.Restart()

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Asks remotes to drop this ID and clears sProduct, which stops status packets. The clear
    ''' happens even when the send socket is down and nothing is sent.
    ''' </summary>
    Public Sub _Remove(ByVal ProductStr As String)

        ' Verificar ID
        If String.IsNullOrEmpty(Me._ID) Then Me._ID = ProductStr & "_" & modMiscellaneous._Guid_Get()

        ' Verificar
        If udpSend._IsConnected Then

            ' Variables
            Dim sCommand As String

            ' Packet
            sCommand = "$REMOVE " _
            & _DoubleQuoteEnclose("id=" & Me._ID) & " " _
            & _DoubleQuoteEnclose("domain=" & Environment.MachineName)

            ' Send
            udpSend._Send(sCommand)

        End If

        ' Data
        Me.m_oValues.sProduct = String.Empty

    End Sub

    ''' <summary>
    ''' Replies that arrive on the send socket.
    ''' </summary>
    Private Sub m_udpSend_evReceive(ByVal Client As String, ByVal SReceiveData As ZenvaLio._Udp.CSend.S_ReceiveData) Handles udpSend._evReceive
        Me.m_SendMessage_Reply_Recv(SReceiveData)
    End Sub
    Private Sub m_udpReceive_evReceive(ByVal Client As String, ByVal SReceiveData As ZenvaLio._Udp.CReceive.S_ReceiveData) Handles udpReceive._evReceive
        ' Packets on the receive socket are copied into the send socket's record type so one
        ' parser handles both.
        Me.m_SendMessage_Reply_Recv(New ZenvaLio._Udp.CSend.S_ReceiveData With {.Sender = SReceiveData.Sender, .Value = SReceiveData.Value})
    End Sub
    ''' <summary>
    ''' Parses a packet by its $ command and acts only when its id argument matches _ID. Each branch
    ''' finds the remote by exact sRemote match and writes any change back to _remotes, because
    ''' entries are structures.
    ''' </summary>
    Private Sub m_SendMessage_Reply_Recv(ByVal SReceiveData As ZenvaLio._Udp.CSend.S_ReceiveData)
        Dim sRemote As String = String.Empty
        Dim oNetRemote As New RemoteEntry

        ' Variables
        Dim iIndex As Integer

        ' Variables
        Dim oKey As New CCheckKey.S_Key
        Dim sReceive, sCommand, sID, sDate As String
        Dim sValue() As String = {}

        ' Reference
        sReceive = SReceiveData.Value

        ' Structure
        sCommand = _ExtractArg(sReceive, "$", StringLookup.a(1159531495))
        sID = _ExtractArg(sReceive, "id", StringLookup.a(1159531495))

        ' Mensajes recibidos en respuesta al check
        Select Case sCommand
            ' A remote answering a broadcast. New ones are appended with tExist set to now and get
            ' a targeted start packet at once; known ones only refresh tExist.
            Case "$CCHECKREPLY"

                ' Buscar información acerca de respuesta al checking
                If sID = Me._ID Then

                    ' Existe la llave y el puerto
                    oNetRemote.sRemote = _ExtractArg(sReceive, "remote", StringLookup.a(1159531495))
                    oNetRemote.sDomain = _ExtractArg(sReceive, "domain", StringLookup.a(1159531495))

                    ' Buscar
                    iIndex = _remotes.FindIndex(Function(oItem) oItem.sRemote = oNetRemote.sRemote)

                    ' Si el servidor no existe
                    If iIndex < 0 Then

                        ' Create
                        oNetRemote.tExist = DateTime.UtcNow
                        ' A new entry has default tAdded and tChanged and no key or products; the
                        ' domain stored here later becomes oKey.Remote and sProductAddedFound.
                        _remotes.Add(oNetRemote)

                        ' Send
                        m_Checking_SendCommand_CheckingStart(oNetRemote)

                    Else

                        ' Restart
                        oNetRemote = _remotes(iIndex)
                        oNetRemote.tExist = DateTime.UtcNow
                        _remotes(iIndex) = oNetRemote

                    End If
                End If

                ' Información de la llave
            Case "$CCHECKINFO"

                ' Id
                If sID = Me._ID Then

                    ' Timer
                    m_tComm.Reset()

                    ' Get param
                    sRemote = _ExtractArg(sReceive, "domain", StringLookup.a(1159531495))

                    ' Existe la llave y el puerto
                    sRemote = _ExtractArg(sReceive, "remote", StringLookup.a(1159531495))

                    ' Buscar information del servidor remote
                    iIndex = _remotes.FindIndex(Function(oItem) oItem.sRemote = sRemote)
                    ' A reply from a remote not in _remotes is still processed, with an empty key
                    ' remote.
                    If iIndex >= 0 Then

                        ' Restart
                        oNetRemote = _remotes(iIndex)
                        oNetRemote.tExist = DateTime.UtcNow
                        _remotes(iIndex) = oNetRemote

                    End If

                    ' Comprobar si se escucha alguna llave
                    Dim bCheck As Boolean = _ExtractArg(sReceive, "mode", StringLookup.a(1159531495)) = "add"
                    ' The answer counts as an add only when the mode argument reads exactly add;
                    ' the key fields are then parsed from the same packet.
                    m_sReceive_GetData(sReceive, oKey)

                    ' Key Remote
                    If iIndex >= 0 Then
                        oNetRemote = _remotes(iIndex)
                        oNetRemote.oKey = oKey
                        _remotes(iIndex) = oNetRemote
                        ' The remote's domain becomes sProductAddedFound below on either outcome.
                        oKey.Remote = oNetRemote.sDomain
                    Else
                        oKey.Remote = String.Empty
                    End If

                    ' An add answer stands only if the key's upgrade expiry covers the application
                    ' version. Otherwise the mode becomes Demo_ExpireUpgrade and the product is
                    ' removed through _Remove, which also clears sProduct.
                    If bCheck Then

                        ' Message Invalid
                        If Not m_CheckUpgrade(oKey) Then

                            ' Values
                            bCheck = False
                            oKey.Mode = CCheckKey.EnumMessage.Demo_ExpireUpgrade
                            If iIndex >= 0 Then _remotes(iIndex) = oNetRemote

                            ' Borrar mensaje de la activacion
                            Me._Remove(Me.m_oValues.sProduct)

                        End If

                    End If
                    If Not bCheck Then
                        ' If the answer is not an add and iServer is a valid index with remotes
                        ' after it, the stored request goes to the next remote. Otherwise the
                        ' sequence ends and _evAdded reports failure with the parsed key.
                        If Me.m_oValues.iServer >= 0 AndAlso Me.m_oValues.iServer < Me._remotes.Count - 1 Then

                            ' Continuar el siguiente producto
                            sRemote = Me.m_oValues.sProductAdded
                            Me.m_Checking_SendCommand(sRemote)

                        Else

                            ' Terminar
                            Me.m_oValues.iServer = -1
                            Me.m_oValues.sProductAddedFound = oKey.Remote
                            RaiseEvent _evAdded(Me, False, oKey, sReceive)

                        End If
                    Else
                        Me.m_oValues.sProductAddedFound = oKey.Remote
                        ' On success sProductAddedFound lets the maintenance pass report the loss
                        ' if this remote later times out.
                        RaiseEvent _evAdded(Me, True, oKey, sReceive)
                    End If
                End If

                ' Información de la llave modificada
            Case "$CCHECKVALUE"

                ' Id
                If sID = Me._ID Then

                    ' Get param
                    sRemote = _ExtractArg(sReceive, "domain", StringLookup.a(1159531495))

                    ' Existe la llave y el puerto
                    sRemote = _ExtractArg(sReceive, "remote", StringLookup.a(1159531495))

                    ' Referenciar servidor
                    iIndex = _remotes.FindIndex(Function(oItem) oItem.sRemote = sRemote)
                    ' Packets from unknown remotes are ignored here, unlike $CCHECKINFO.
                    If iIndex >= 0 Then

                        ' Time actualizar. Server Time update
                        oNetRemote = _remotes(iIndex)
                        oNetRemote.tExist = DateTime.UtcNow

                        ' Comprobar si se escucha alguna llave
                        m_sReceive_GetData(sReceive, oKey)
                        ' The upgrade check applies only to Normal mode keys; other modes pass
                        ' through unchanged.
                        If oKey.Mode = CCheckKey.EnumMessage.Normal Then
                            If Not m_CheckUpgrade(oKey) Then
                                oKey.Mode = CCheckKey.EnumMessage.Demo_ExpireUpgrade
                            End If
                        End If

                        ' Comparar
                        If Not oNetRemote.oKey.Equals(oKey) Then

                            ' Key Update
                            oNetRemote.oKey = oKey
                            ' Raised only when the new key differs from the stored one by Equals;
                            ' tExist is refreshed either way.
                            RaiseEvent _evChanged(Me, oKey, sReceive)
                        End If

                        ' Server Update
                        _remotes(iIndex) = oNetRemote

                    End If
                End If

            ' Product list for a remote; its array is resized to prods entries, filled from the
            ' arguments pr1 to prN.
            Case "$CCHECKPRODUCTS"

                ' Id
                If sID = Me._ID Then

                    ' Get param
                    sRemote = _ExtractArg(sReceive, "domain", StringLookup.a(1159531495))

                    ' Existe la llave y el puerto
                    sRemote = _ExtractArg(sReceive, "remote", StringLookup.a(1159531495))

                    ' Buscar estado del servidor remote
                    iIndex = _remotes.FindIndex(Function(oItem) oItem.sRemote = sRemote)
                    If iIndex >= 0 Then

                        ' Time actualizar. Server Time update
                        oNetRemote = _remotes(iIndex)
                        oNetRemote.tExist = DateTime.UtcNow

                        ' Nuevos productos
                        Dim dProducts As Double = Val(_ExtractArg(sReceive, "prods", StringLookup.a(1159531495)))
                        ' The count is clamped between 0 and the packet length and rounded by
                        ' CInt. prods=3 gives entries 0 to 2 from pr1, pr2 and pr3; a missing or
                        ' zero count gives an empty array through ReDim to -1.
                        Dim iProducts As Integer = CInt(Math.Max(0, Math.Min(dProducts, sReceive.Length)))
                        ReDim Preserve oNetRemote.oProducts(iProducts - 1)
                        For iProduct As Integer = 1 To iProducts

                            ' Información del producto
                            sRemote = _ExtractArg(sReceive, "pr" & iProduct, StringLookup.a(1159531495))
                            ' Each prN value is parsed again with _ExtractArg for the product
                            ' fields; numeric fields read as 0 through Val when absent.
                            With oNetRemote.oProducts(iProduct - 1)

                                .ID = _ExtractArg(sRemote, "id", StringLookup.a(1159531495))
                                .iKey = Val(_ExtractArg(sRemote, "key", StringLookup.a(1159531495)))
                                .Type = Val(_ExtractArg(sRemote, "type", StringLookup.a(1159531495)))
                                sDate = _ExtractArg(sRemote, "exp_prod", StringLookup.a(1159531495))
                                ' A missing date, or one not in yyyy-MM-dd form, leaves the field
                                ' at DateTime.MinValue, since TryParseExact sets its result on
                                ' failure.
                                Date.TryParseExact(sDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, .oProduct.ExpireProduct)
                                sDate = _ExtractArg(sRemote, "exp_upgr", StringLookup.a(1159531495))
                                Date.TryParseExact(sDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, .oProduct.ExpireUpgrade)
                                sDate = _ExtractArg(sRemote, "write", StringLookup.a(1159531495))
                                Date.TryParseExact(sDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, .oProduct.dWrite)
                                .oProduct.Key = Val(_ExtractArg(sRemote, "prodkey", StringLookup.a(1159531495)))
                                .oProduct.MaxValue = Val(_ExtractArg(sRemote, "max_value", StringLookup.a(1159531495)))
                                .oProduct.MaxChannels = Val(_ExtractArg(sRemote, "maxchannels", StringLookup.a(1159531495)))
                                sDate = _ExtractArg(sRemote, "users", StringLookup.a(1159531495))
                                ' users holds two space-separated numbers, so 5 10 sets MaxUserI
                                ' to 5 and MaxUserM to 10. With fewer than two parts, an entry
                                ' kept by ReDim Preserve retains its earlier values.
                                sValue = sDate.Split(New Char() {" "c})
                                If sValue.Length >= 2 Then
                                    .oProduct.MaxUserI = Val(sValue(0))
                                    .oProduct.MaxUserM = Val(sValue(1))
                                End If
                                sValue = Nothing
                                sValue = {}

                            End With
                        Next

                        ' Server Update
                        _remotes(iIndex) = oNetRemote

                    End If
                End If

        End Select

        ' Values
        sValue = Nothing

    End Sub
    ''' <summary>
    ''' Returns False when _Application_Version is set and either the key's upgrade expiry, as
    ''' yyyyMMdd text, sorts before a value built from the version, or that value is not numeric; an
    ''' empty version always returns True.
    ''' </summary>
    Friend Function m_CheckUpgrade(ByVal oKey As CCheckKey.S_Key) As Boolean

        ' Variables
        Dim sUpgrade As String = String.Empty
        Dim sValue() As String = {}
        Dim bReturn As Boolean = True

        ' Upgrade
        If Not String.IsNullOrEmpty(Me._Application_Version) Then

            ' App Version
            Dim bCheckUpgrade As Boolean = True
            sValue = Me._Application_Version.Split(New Char() {"."c})
            If sValue.Length = 4 Then

                ' Version
                sUpgrade = StringLookup.a(1159531024) & sValue(1) & sValue(2).PadLeft(4, "0"c)

            End If

            ' Check
            If bCheckUpgrade Then

                ' Fecha
                If oKey.dExpireUpgrade.ToString("yyyyMMdd") < sUpgrade _
                OrElse Not IsNumeric(sUpgrade) Then bReturn = False

            End If
        End If

        ' Values
        sValue = Nothing

        ' Result
        Return bReturn

    End Function
    ''' <summary>
    ''' Fills the key fields from a reply packet. Absent numeric arguments read as 0 through Val,
    ''' and dates that fail yyyy-MM-dd become DateTime.MinValue. sReceive is passed ByRef but is not
    ''' changed.
    ''' </summary>
    Private Sub m_sReceive_GetData(ByRef sReceive As String, ByRef oKey As CCheckKey.S_Key)

        ' Variables
        Dim sValue As String = String.Empty
        Dim sData() As String = {}

        ' Product Key
        oKey.ProductKey = Val(_ExtractArg(sReceive, "prodkey", StringLookup.a(1159531495)))

        ' Product Type
        oKey.ProductType = _ExtractArg(sReceive, "prodtype", StringLookup.a(1159531495))

        ' Number Key
        oKey.Number = _ExtractArg(sReceive, "number", StringLookup.a(1159531495))

        ' Mode
        oKey.Mode = Val(_ExtractArg(sReceive, "mode", StringLookup.a(1159531495)))

        ' Date Expire Product
        sValue = _ExtractArg(sReceive, "exp_prod", StringLookup.a(1159531495))
        Date.TryParseExact(sValue, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, oKey.dExpireProduct)

        ' Date Expire Upgrade
        sValue = _ExtractArg(sReceive, "exp_upgr", StringLookup.a(1159531495))
        Date.TryParseExact(sValue, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, oKey.dExpireUpgrade)

        ' Date Write
        sValue = _ExtractArg(sReceive, "write", StringLookup.a(1159531495))
        Date.TryParseExact(sValue, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, oKey.dWrite)

        ' Product Security
        oKey.MaxValue = Val(_ExtractArg(sReceive, "max_value", StringLookup.a(1159531495)))
        oKey.MaxChannels = Val(_ExtractArg(sReceive, "maxchannels", StringLookup.a(1159531495)))

        ' Product Security
        sValue = _ExtractArg(sReceive, "max_users", StringLookup.a(1159531495))
        ' max_users and users each hold two numbers split on a single space; with fewer than two
        ' parts the matching fields keep the values oKey had on entry.
        sData = sValue.Split(New Char() {" "c})
        If sData.Length >= 2 Then
            oKey.MaxUserI = Val(sData(0))
            oKey.MaxUserM = Val(sData(1))
        End If

        ' Product Security
        sData = Nothing
        sData = {}
        sValue = _ExtractArg(sReceive, "users", StringLookup.a(1159531495))
        sData = sValue.Split(New Char() {" "c})
        If sData.Length >= 2 Then
            oKey.UserI = Val(sData(0))
            oKey.UserM = Val(sData(1))
        End If

        ' Values
        sData = Nothing

    End Sub

#End Region

#End Region

End Class
