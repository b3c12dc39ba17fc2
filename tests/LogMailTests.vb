Imports ZenvaLio._Log
Imports ZenvaLio._Mail

Public Class LogMailTests
    <Fact>
    Public Sub LogLinesAreWrittenAndOldFilesCleanedUp()
        Dim sRoot = NewFolder()
        ' The cutoff falls on the 21st of December of the previous year: a file of the 26th stays, one of the 16th goes.
        Dim iMaxDay = Date.Now.DayOfYear + 10
        ' dYounger lies 5 days inside _MaxDay and dOlder 5 days beyond it, so cleanup must remove
        ' only the older files.
        Dim dYounger = Date.Now.AddDays(-iMaxDay + 5)
        Dim dOlder = Date.Now.AddDays(-iMaxDay - 5)
        ' As the assertion below shows, CLog builds its file names from _Path, the year,
        ' _MachineName and _SubPath, with _FilePrefix and _FileSuffix around the yyyyMMdd date.
        Dim oLog As New CLog With {._Path = sRoot & "one", ._MachineName = "PC1", ._SubPath = "sub", ._FilePrefix = "A_", ._FileSuffix = "_x", ._MaxDay = iMaxDay}
        Dim oLog2 As New CLog2 With {._Path = sRoot & "two", ._MachineName = "PC2", ._FilePrefix = "B_", ._MaxDay = iMaxDay}
        Try
            ' _Filename with a date names that day's file and without one names today's. All six
            ' files start empty, so cleanup faces old, young and current files of both loggers.
            For Each sFile In {oLog._Filename(dOlder), oLog2._Filename(dOlder), oLog._Filename(dYounger), oLog2._Filename(dYounger), oLog._Filename(), oLog2._Filename()}
                Directory.CreateDirectory(Path.GetDirectoryName(sFile.Replace("\", "/")))
                File.WriteAllText(sFile, "")
            Next
            Assert.EndsWith("one\" & Date.Now.Year & "\PC1\sub\A_" & Date.Now.ToString("yyyyMMdd") & "_x.txt", oLog._Filename())

            ' The text reaches the files only later, so their content is polled for up to 5 s.
            Assert.True(oLog._Write("first", "ch1", CType(3, EnumElementType)))
            Assert.True(oLog2._Write("second", "ch2", CType(4, EnumElementType)))
            Assert.True(WaitFor(Function() File.ReadAllText(oLog._Filename()).Contains("first") AndAlso File.ReadAllText(oLog2._Filename()).Contains("second"), 5000))
            ' Each line starts with the time of day to the millisecond, then (Channel:…)(Type:…)
            ' with the element type as a number, then the text; a trailing carriage return is
            ' allowed.
            Assert.Matches("^\d\d:\d\d:\d\d\.\d\d\d \(Channel:ch1\)\(Type:3\)first\r?$", File.ReadAllLines(oLog._Filename())(0))
            Assert.Matches("^\d\d:\d\d:\d\d\.\d\d\d \(Channel:ch2\)\(Type:4\)second\r?$", File.ReadAllLines(oLog2._Filename())(0))

            ' CLog cleans up by itself; CLog2 when its worker runs (_Write or _Run) once the time is due.
            Threading.Thread.Sleep(10000)
            oLog2._Run()
            ' Only the files older than _MaxDay days go; today's and the younger files of both
            ' loggers must remain.
            Assert.True(WaitFor(Function() Not File.Exists(oLog._Filename(dOlder)) AndAlso Not File.Exists(oLog2._Filename(dOlder)), 5000))
            Assert.True(File.Exists(oLog._Filename()))
            Assert.True(File.Exists(oLog2._Filename()))
            Assert.True(File.Exists(oLog._Filename(dYounger)))
            Assert.True(File.Exists(oLog2._Filename(dYounger)))
        Finally
            oLog.Dispose() ' ends the worker, which xunit waits for
            oLog2.Dispose()
        End Try
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port, which is released again for the mail
        ' server to bind.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Return iPort
    End Function

    <Fact>
    Public Sub MailReachesALocalServerWithSettingsFromAnEncryptedFile()
        Dim sFolder = NewFolder()
        Dim iPort = FreePort()
        ' The local SMTP server stores each message it receives under the mail folder, which is
        ' read back at the end.
        Dim oServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & iPort & " -c aiosmtpd.handlers.Mailbox " & sFolder & "mail") With {.UseShellExecute = False})
        Try
            ' The settings text is TripleDES-encrypted with "the key", turned into hex and written
            ' to the file, which _Initialization then reads with the same key.
            Dim sSettings = ZenvaLio._Crypt.modCrypt._StrCryptHex(ZenvaLio._Crypt.modCrypt._StrCryptTripleDES("/SMTP:127.0.0.1:" & iPort & " /FC:user /P:secret /SSL:0", "the key"), True)
            File.WriteAllText(sFolder & "settings.dat", sSettings)
            Dim oMail As New CMail With {._MailFrom = "from@example.org", ._MailTo = "to@example.org", ._MailCc = "cc@example.org"}
            Dim iInit As Integer, iEnd As Integer, sLog As String = Nothing, vErrors As New List(Of CMail.EnumError)
            AddHandler oMail._evInitializationCompleted, Sub() Threading.Interlocked.Increment(iInit)
            ' _evInformation hands over the SmtpClient and the message by reference, and this
            ' handler removes the credentials before sending.
            AddHandler oMail._evInformation, Sub(ByRef s As Net.Mail.SmtpClient, ByRef m As Net.Mail.MailMessage) s.Credentials = Nothing
            AddHandler oMail._evLog, Sub(m, e) sLog = e
            AddHandler oMail._evError, Sub(t, e) vErrors.Add(t)
            AddHandler oMail._evStatus, Sub(s) If s = CMail.EnumStatus.End Then Threading.Interlocked.Increment(iEnd)
            ' Given while the constructor's download of the default settings still runs.
            oMail._Initialization(sFolder & "settings.dat", "the key")
            ' Initialization counts as done once the event has fired and _Smtp shows the host and
            ' port taken from the file.
            Assert.True(WaitFor(Function() iInit >= 1 AndAlso oMail._Smtp = "127.0.0.1:" & iPort, 10000))

            Threading.Thread.Sleep(500)
            oMail._Send("Hello subject", "Hello body")
            ' A second mail is refused while the first is being sent.
            oMail._Send("again", "again")
            ' The refused second send is reported at once as one Undefined error. Both sends still
            ' end with an End status, which is why iEnd must reach 2.
            Assert.Equal({CMail.EnumError.Undefined}, vErrors.ToArray())
            Assert.True(WaitFor(Function() iEnd = 2, 15000))
            Assert.Equal("", sLog)
            Assert.Equal({CMail.EnumError.Undefined}, vErrors.ToArray())
            ' Exactly one message reached the server, so the refused send delivered nothing.
            Dim sReceived = File.ReadAllText(Directory.GetFiles(sFolder & "mail", "*", SearchOption.AllDirectories).Single())
            Assert.Contains("Subject: Hello subject", sReceived)
            Assert.Contains("Hello body", sReceived)

            vErrors.Clear()
            oMail._MailTo = ""
            ' With _MailTo empty, _Send reports Missing_To and still raises End, which makes three
            ' End statuses in all.
            oMail._Send("none", "none")
            Assert.Equal({CMail.EnumError.Missing_To}, vErrors.ToArray())
            Assert.Equal(3, iEnd)
        Finally
            oServer.Kill()
        End Try
    End Sub
End Class
