Imports DranoVik._HwKey

''' <summary>
''' Tests of CCheckKey and CRemote on a machine with no licence key present. The first test
''' subscribes to _evChanged and checks that a product list set for one index raises exactly one
''' change, whose mode is not Normal, even when the same list is set again. The other two bind a UDP
''' socket on the loopback key-server port before anything starts, then inspect the $CCHECKSTART
''' messages that arrive to see which product id and which five-digit host= value each sender
''' reports.
''' </summary>
Public Class CheckKeyTests
    <Fact>
    Public Sub NoKeyGivesOneChangeThatIsNotNormal()
        ' The timer values are kept small so the check can settle within the 1.5 s wait below.
        Dim oCheck As New CCheckKey With {._Key_TimerReopenRead = 200, ._CheckUpdate_Timeout = 300}
        Dim vRaised As New List(Of KeyValuePair(Of Integer, CCheckKey.S_Key))
        ' The handler may run on a thread other than the test's, so the list is locked both when
        ' adding and when asserting.
        AddHandler oCheck._evChanged, Sub(i, k)
                                          SyncLock vRaised
                                              vRaised.Add(New KeyValuePair(Of Integer, CCheckKey.S_Key)(i, k))
                                          End SyncLock
                                      End Sub
        oCheck._Start()
        Dim vList = {CHwKey.EnumKeyProducts.Radio_Playout_Basic, CHwKey.EnumKeyProducts.Cart}
        oCheck._Product_List(2, vList)
        ' Setting the same list a second time for index 2 must not raise another change, which
        ' Assert.Single checks.
        oCheck._Product_List(2, vList)
        Threading.Thread.Sleep(1500)
        SyncLock vRaised
            Assert.Single(vRaised)
            Assert.Equal(2, vRaised(0).Key)
            Assert.NotEqual(CCheckKey.EnumMessage.Normal, vRaised(0).Value.Mode)
        End SyncLock
        ' With no key present, no products are reported.
        Assert.Empty(oCheck._Products())

        ' Clearing index 2 and then restoring the list still leaves one event; this is asserted at
        ' once, with no wait.
        oCheck._Product_List(2, New CHwKey.EnumKeyProducts() {})
        oCheck._Product_List(2, vList)
        SyncLock vRaised
            Assert.Single(vRaised)
        End SyncLock
        oCheck._Stop()
    End Sub

    ''' <summary>
    ''' What the key server's port, 127.0.0.1:29008, receives once Start has run, until Heard holds or
    ''' 10 s pass. No answer goes back, so what a CRemote sends is its $CCHECKSTART.
    ''' </summary>
    Private Shared Function KeyServerHears(ByVal Start As Action, ByVal Heard As Func(Of List(Of String), Boolean)) As List(Of String)
        Dim vHeard As New List(Of String)
        Dim oFrom As Net.IPEndPoint = Nothing
        ' The socket is bound before Start runs, so the first datagrams sent cannot be missed.
        Using oServer As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 29008))
            ' Receive throws SocketException every 200 ms without traffic; the exception is
            ' swallowed so the loop can recheck Heard and the 10 s limit.
            oServer.Client.ReceiveTimeout = 200
            Start()
            Dim sw = Stopwatch.StartNew()
            While Not Heard(vHeard) AndAlso sw.ElapsedMilliseconds < 10000
                Try
                    vHeard.Add(Text.Encoding.UTF8.GetString(oServer.Receive(oFrom)))
                Catch ex As Net.Sockets.SocketException
                End Try
            End While
        End Using
        Return vHeard
    End Function

    <Fact>
    Public Sub EachIndexAsksTheKeyServerForItsOwnProduct()
        Dim oCheck As New CCheckKey
        ' Each id is matched only up to the underscore after the product name, so any suffix is
        ' accepted.
        Dim vIDs = {"""id=Recorder_", """id=HotKey_"}
        Dim vHeard = KeyServerHears(Sub()
                                        oCheck._Product_List(0, {CHwKey.EnumKeyProducts.Recorder})
                                        oCheck._Product_List(1, {CHwKey.EnumKeyProducts.HotKey})
                                        oCheck._Start()
                                    End Sub, Function(v) vIDs.All(Function(sID) v.Any(Function(m) m.Contains(sID))))
        oCheck._Stop()
        For Each sID In vIDs
            Assert.Contains(vHeard, Function(m) m.StartsWith("$CCHECKSTART ") AndAlso m.Contains(sID))
        Next
    End Sub

    <Fact>
    Public Sub TwoRemotesListenOnDifferentPorts()
        Dim vRemotes = {New CRemote With {._Address = "127.0.0.1", ._ID = "first"}, New CRemote With {._Address = "127.0.0.1", ._ID = "second"}}
        ' Takes the first message whose quoted id equals sID exactly and returns the five digits
        ' after "host="; FirstOrDefault gives Nothing when no message names the id.
        Dim Port As Func(Of List(Of String), String, String) = Function(v, sID) v.Where(Function(m) m.Contains("""id=" & sID & """")).Select(Function(m) Text.RegularExpressions.Regex.Match(m, "host=(\d{5})").Groups(1).Value).FirstOrDefault()
        Dim vHeard = KeyServerHears(Sub()
                                        vRemotes(0)._Start()
                                        vRemotes(1)._Start()
                                    End Sub, Function(v) Port(v, "first") IsNot Nothing AndAlso Port(v, "second") IsNot Nothing)
        ' Both remotes are disposed before asserting, so a failing assertion does not leave them
        ' running.
        vRemotes(0)._Dispose()
        vRemotes(1)._Dispose()
        Assert.NotNull(Port(vHeard, "first"))
        Assert.NotEqual(Port(vHeard, "first"), Port(vHeard, "second"))
    End Sub
End Class
