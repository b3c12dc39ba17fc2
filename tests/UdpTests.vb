Imports System.Collections.Concurrent

Public Class UdpTests
    Private Shared Function FreeUdpPort() As Integer
        ' Binding to port 0 lets the system pick a free port. It is released when the client is
        ' disposed, so the test can bind it again.
        Using oClient As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Return CType(oClient.Client.LocalEndPoint, Net.IPEndPoint).Port
        End Using
    End Function

    <Fact>
    Public Sub MessagesGoBothWays()
        Dim iPort = FreeUdpPort()
        Dim oReceive As New ZenvaLio._Udp.CReceive
        Dim oSend As New ZenvaLio._Udp.CSend
        Dim vReceived As New ConcurrentQueue(Of ZenvaLio._Udp.CReceive.S_ReceiveData)
        Dim vReplies As New ConcurrentQueue(Of String)
        Dim vStatus As New ConcurrentQueue(Of ZenvaLio._Udp.EnumSendStatus)
        ' The receiver answers each message to its sender's address and port with "re:" in front,
        ' so replies check the reverse direction.
        AddHandler oReceive._evReceive, Sub(k, d)
                                            vReceived.Enqueue(d)
                                            oReceive._Send(d.Sender.Address, d.Sender.Port, "re:" & d.Value)
                                        End Sub
        AddHandler oSend._evReceive, Sub(k, d) vReplies.Enqueue(d.Value)
        AddHandler oSend._evSend, Sub(k, s, v) vStatus.Enqueue(s)
        oReceive._Connect(iPort)
        Assert.True(oReceive._IsConnected())
        ' This sender is connected with True as the third argument and is expected to raise
        ' _evReceive for the replies.
        oSend._Connect("127.0.0.1", iPort, True)
        Assert.True(oSend._IsConnected())

        oSend._Send("hello")
        Assert.True(WaitFor(Function() vReplies.Contains("re:hello"), 3000))
        ' A byte payload also arrives as text in Value.
        oSend._Send(Text.Encoding.UTF8.GetBytes("bytes"))
        Assert.True(WaitFor(Function() vReplies.Contains("re:bytes"), 3000))
        Dim oFirst As ZenvaLio._Udp.CReceive.S_ReceiveData = Nothing
        Assert.True(vReceived.TryPeek(oFirst))
        Assert.Equal("hello", oFirst.Value)
        ' The sender seen by the receiver is the port the sender reports as _Local.
        Assert.Equal(oSend._Local.Port, oFirst.Sender.Port)
        Assert.Contains(ZenvaLio._Udp.EnumSendStatus.Start, vStatus)
        Assert.Contains(ZenvaLio._Udp.EnumSendStatus.End, vStatus)

        oSend._Disconnect()
        oReceive._Disconnect()
        Assert.False(oSend._IsConnected())
        Assert.False(oReceive._IsConnected())
    End Sub

    <Fact>
    Public Sub ASendAfterAFailedOneArrives()
        Dim iPort = FreeUdpPort()
        Dim oSend As New ZenvaLio._Udp.CSend
        Dim vErrors As New ConcurrentQueue(Of ZenvaLio._Udp.CSend.EnumSendError)
        AddHandler oSend._evError, Sub(k, t, v) vErrors.Enqueue(t)
        ' No one listens on this port yet. The two sends with a pause between them give an error
        ' time to be reported.
        oSend._Connect("127.0.0.1", iPort)
        oSend._Send("nobody listens")
        Threading.Thread.Sleep(200)
        oSend._Send("nobody listens")
        Assert.True(WaitFor(Function() vErrors.Count > 0, 3000))
        Dim oReceive As New ZenvaLio._Udp.CReceive
        Dim vReceived As New ConcurrentQueue(Of String)
        AddHandler oReceive._evReceive, Sub(k, d) vReceived.Enqueue(d.Value)
        ' After the receiver starts, a further send must still arrive, so the sender keeps working
        ' after the error.
        oReceive._Connect(iPort)
        oSend._Send("now heard")
        Assert.True(WaitFor(Function() vReceived.Contains("now heard"), 3000))
        oSend._Disconnect()
        oReceive._Disconnect()
    End Sub

    <Fact>
    Public Sub BigDataArrivesOnceAndWhole()
        Dim iPort = FreeUdpPort()
        Dim oReceive As New ZenvaLio._UdpBigData.CReceive
        Dim oSend As New ZenvaLio._UdpBigData.CSend
        Dim vReceived As New ConcurrentQueue(Of String)
        Dim vArrays As New ConcurrentQueue(Of Byte())
        Dim vEnded As New ConcurrentQueue(Of String)
        Dim vErrors As New ConcurrentQueue(Of String)
        AddHandler oReceive._evReceive, Sub(k, d)
                                            vArrays.Enqueue(d.vArray)
                                            vReceived.Enqueue(d.Value)
                                        End Sub
        ' Only End statuses with a non-empty id are counted, one for each finished message.
        AddHandler oSend._evSend, Sub(k, id, s, v) If s = ZenvaLio._Udp.EnumSendStatus.End AndAlso id <> "" Then vEnded.Enqueue(id)
        AddHandler oSend._evError, Sub(k, id, t, v) vErrors.Enqueue(id)
        oReceive._Connect(iPort)
        oSend._Connect("127.0.0.1", iPort)
        Try
            ' Each payload spans several chunks of 35000 bytes: the Greek text counts two bytes a letter.
            Dim sText = String.Concat(Enumerable.Range(0, 8000).Select(Function(i) (i Mod 9973).ToString("0000000000")))
            Dim sGreek = New String("λ"c, 60000)
            Dim vBytes(79999) As Byte
            ' A fixed seed makes the random payload the same on every run.
            Call New Random(1).NextBytes(vBytes)
            ' _Send returns an id for each message. The last message passes "job 7" as its id.
            Dim vIDs As New List(Of String) From {
                oSend._Send(sText),
                oSend._Send(sText, "", True),
                oSend._Send(sGreek),
                oSend._Send(vBytes),
                oSend._Send(vBytes, "", True),
                oSend._Send("tagged", "job 7", False)}
            ' After waiting for all six messages, the pause lets any duplicate arrive before the
            ' counts and order are checked.
            Assert.True(WaitFor(Function() vEnded.Count = 6 AndAlso vReceived.Count >= 6, 15000))
            Threading.Thread.Sleep(300)
            ' End events must come in the same order as the sends, each with its returned id.
            Assert.Equal(vIDs, vEnded.ToList())
            ' The returned id is the given text, possibly padded at the end.
            Assert.Equal("job 7", vIDs(5).TrimEnd())
            Assert.Equal({sText, sText, sGreek}, vReceived.Take(3).ToArray())
            ' The two byte payloads sit at positions 3 and 4 and are compared through vArray.
            Assert.Equal({vBytes, vBytes}, vArrays.Skip(3).Take(2).ToArray())
            Assert.Equal("tagged", vReceived.ElementAt(5))

            ' A plain message shorter than a header, though it starts with the header's letters.
            oSend._Send_Async("BDH short")
            oSend._Send_Async(Text.Encoding.UTF8.GetBytes("async bytes"))
            ' After the count reaches eight, the pause makes sure no extra copies follow.
            Assert.True(WaitFor(Function() vReceived.Count = 8, 3000))
            Threading.Thread.Sleep(500)
            Assert.Equal({"BDH short", "async bytes"}, vReceived.Skip(6).ToArray())
            Assert.Empty(vErrors)
        Finally
            oSend._Disconnect()
            oReceive._Disconnect()
            oSend._InternalTimer = False ' ends the sender's worker, which xunit waits for
        End Try
    End Sub

    <Fact>
    Public Sub BigDataToASilentPortTimesOut()
        Dim oSend As New ZenvaLio._UdpBigData.CSend
        Dim vErrors As New ConcurrentQueue(Of ZenvaLio._Udp.CSend.EnumSendError)
        AddHandler oSend._evError, Sub(k, id, t, v) vErrors.Enqueue(t)
        Try
            ' Nothing ever listens on this port, so the sender must report SendingTimeOut within
            ' five seconds.
            oSend._Connect("127.0.0.1", FreeUdpPort())
            oSend._Send("nobody listens")
            Assert.True(WaitFor(Function() vErrors.Contains(ZenvaLio._Udp.CSend.EnumSendError.SendingTimeOut), 5000))
        Finally
            oSend._Disconnect()
            ' The worker is ended here as in the previous test.
            oSend._InternalTimer = False
        End Try
    End Sub
End Class
