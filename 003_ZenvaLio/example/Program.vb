''' <summary>
''' Uses ZenvaLio as a caller does: an INI value through CConfig, a log line through CLog, and one
''' UDP message to itself on 127.0.0.1 through _Udp.CSend and CReceive.
''' Usage: ZenvaLioExample folder value [port]
''' </summary>
Module Program
    Sub Main(ByVal Args() As String)
        If Args.Length < 2 Then
            Console.WriteLine("Usage: ZenvaLioExample folder value [port]")
            Return
        End If
        Dim sFolder As String = IO.Path.GetFullPath(Args(0))
        Dim sValue As String = Args(1)
        ' A third argument sets the port, else 39100 is used; CInt throws on text that is not a
        ' number.
        Dim iPort As Integer = If(Args.Length > 2, CInt(Args(2)), 39100)
        ' The folder must exist first, because CConfig writes a file only when its folder already
        ' exists.
        IO.Directory.CreateDirectory(sFolder)

        Using oConfig As New ZenvaLio._Config.CConfig With {._FileType = ZenvaLio._Config.CConfig.EnumFileType.Windows}
            oConfig._FileName = IO.Path.Combine(sFolder, "example.ini")
            ' An empty value deletes the key instead of storing it, so the read below then prints
            ' an empty string.
            oConfig._Write("Example", "Value", sValue)
            Console.WriteLine("INI " & oConfig._FileName & ": Value=" & oConfig._Read("Example", "Value"))
        End Using

        Using oLog As New ZenvaLio._Log.CLog With {._Path = IO.Path.Combine(sFolder, "log")}
            oLog._Write(sValue, "example")
            Dim sw = Stopwatch.StartNew()
            ' Gives up after 5 seconds, so the printed name may be of a file not yet written.
            While Not IO.File.Exists(oLog._Filename) AndAlso sw.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(50)
            End While
            Console.WriteLine("Log " & oLog._Filename)
        End Using

        Dim oArrived As New Threading.ManualResetEvent(False)
        Dim oReceive As New ZenvaLio._Udp.CReceive
        Dim oSend As New ZenvaLio._Udp.CSend
        AddHandler oReceive._evReceive, Sub(k, d)
                                            Console.WriteLine("UDP from " & d.Sender.Address & ":" & d.Sender.Port & ": " & d.Value)
                                            oArrived.Set()
                                        End Sub
        ' The receiver binds the port before sending, since a UDP datagram to an unbound port is
        ' lost.
        oReceive._Connect(iPort)
        oSend._Connect("127.0.0.1", iPort, True)
        oSend._Send(sValue)
        ' WaitOne returns False when the handler has not signalled within 5 seconds.
        If Not oArrived.WaitOne(5000) Then Console.WriteLine("UDP: nothing arrived")
        oSend._Disconnect()
        oReceive._Disconnect()
    End Sub
End Module
