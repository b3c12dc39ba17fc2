Imports ZenvaLio._String
Imports ZenvaLio._Date
Imports ZenvaLio._Time
Imports ZenvaLio._Crypt
Imports ZenvaLio._Misc

Public Class MiscTests
    <Fact>
    Public Sub StringsAreEnclosedTrimmedAndParsed()
        ' The single quote inside is doubled, and the whole value is wrapped in single quotes:
        ' it's → 'it''s'. The next line applies the same rule with double quotes.
        Assert.Equal("'it''s'", modString._CharEnclose("it's"))
        Assert.Equal("""a""""b""", modString._DoubleQuoteEnclose("a""b"))
        ' _AddAtEnd appends the suffix only when the text does not already end with it, so the
        ' second call leaves "C:\x\" unchanged.
        Assert.Equal("C:\x\", modString._AddAtEnd("C:\x", "\"))
        Assert.Equal("C:\x\", modString._AddAtEnd("C:\x\", "\"))
        ' BeginEnd strips one separator from each end. BeforeAfter keeps what lies between the
        ' first and the last separator. Before, with no separator present, yields an empty string
        ' rather than the whole text.
        Assert.Equal("a|b", modString._Remove(modString.EnumStringRemove.BeginEnd, "|a|b|", "|"))
        Assert.Equal("y", modString._Remove(modString.EnumStringRemove.BeforeAfter, "x|y|z", "|"))
        Assert.Equal("", modString._Remove(modString.EnumStringRemove.Before, "xyz", "|"))

        ' _Extract takes the command ByRef. Its option name matches case-insensitively ("opt"
        ' finds OPT). It returns the text between the outer angle brackets, keeping nested <b>. It
        ' removes the option from the command, leaving only "rest".
        Dim sCommand = "OPT<a<b>c> rest"
        Assert.Equal("a<b>c", modString._Extract(sCommand, "opt"))
        Assert.Equal("rest", sCommand)

        ' Without a name, arguments are split on spaces, and a double-quoted run stays one
        ' argument with its quotes dropped.
        Assert.Equal({"run", "two words", "/f:out.txt"}, modString._ExtractArg("run ""two words"" /f:out.txt"))
        Dim sArgs = "a ""x y"" /f:out.txt b"
        ' With a name, the value after "/f:" is returned and that argument is cut out of the ByRef
        ' string. The quotes of the remaining arguments are kept.
        Assert.Equal("out.txt", modString._ExtractArg(sArgs, "/f"))
        Assert.Equal("a ""x y"" b", sArgs)
    End Sub

    <Fact>
    Public Sub ByteArgumentsAreThoseOfTheText()
        ' The byte overload must split exactly like the string overload, including trailing spaces
        ' and input made only of spaces.
        For Each sText In {"a b  ", "   "}
            Assert.Equal(modString._ExtractArg(sText), modString._ExtractArg(Text.Encoding.ASCII.GetBytes(sText), Nothing))
        Next
    End Sub

    <Fact>
    Public Sub DaysOfWeekAndElapsedTime()
        ' Monday counts as 1 and Sunday as 7.
        Assert.Equal(1, modDate._DayOfWeek(New Date(2024, 3, 4)))
        Assert.Equal(7, modDate._DayOfWeek(New Date(2024, 3, 10)))
        Dim d As New Date(2024, 1, 1, 0, 0, 0)
        ' The difference is returned as a positive count when the dates come in reverse order.
        ' Passing True as the third argument gives the signed end minus start instead, here -1000.
        Assert.Equal(1500L, modDate._ElapsedMilliseconds(d, d.AddMilliseconds(1500)))
        Assert.Equal(1000L, modDate._ElapsedMilliseconds(d.AddSeconds(1), d))
        Assert.Equal(-1000L, modDate._ElapsedMilliseconds(d.AddSeconds(1), d, True))
    End Sub

    <Fact>
    Public Sub TimeCodesConvert()
        ' The expected texts are built from the current culture's time and decimal separators, so
        ' the test holds in any locale.
        Dim sTime = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        Dim sDecimal = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        ' 3723456 ms = 3600000 (1 h) + 120000 (2 min) + 3000 (3 s) + 456, shown as 01, 02, 03 and
        ' 456.
        Assert.Equal("01" & sTime & "02" & sTime & "03" & sDecimal & "456", modTime._ToStr(EnumTimeObjectType.Millisecond, 3723456L))
        ' A Long time code packs the digits hh mm ss ddd, so 10203456 is 01:02:03.456. The MS
        ' format keeps only minutes and seconds.
        Assert.Equal("02" & sTime & "03", modTime._ToStr(EnumTimeObjectType.Long, 10203456L, EnumTimeFormat.MS))
        Assert.Equal(3723456L, modTime._ToMillisecond(EnumTimeObjectType.Long, 10203456L))
        Assert.Equal(3723456L, modTime._ToMillisecond(EnumTimeObjectType.String, "01:02:03.456"))
        Assert.Equal(10203456L, modTime._ToNumber(EnumTimeObjectType.Millisecond, 3723456L))
        ' 50 frames at PAL's 25 per second last 2000 ms.
        Assert.Equal(2000L, modTime._ToMillisecond(50L, EnumFrame.Pal))
        ' The expected 49 matches 1990 × 25 / 1000 = 49.75, cut down to a whole frame.
        Assert.Equal(49L, modTime._ToFrame(EnumTimeObjectType.Millisecond, 1990L))
        Assert.Equal(30.0F, modTime._FramePerSecond(EnumFrame.Ntsc))
        ' The zero hour and minute fields are dropped and the seconds lose their leading zero:
        ' 00:00:05.120 → 5.120.
        Assert.Equal("5" & sDecimal & "120", modTime._RemoveZeroUnnecessary(EnumTimeFormat.HMSD, "00" & sTime & "00" & sTime & "05" & sDecimal & "120", False))
    End Sub

    <Fact>
    Public Sub NegativeTimeCodesKeepTheirSign()
        ' The sign is applied to the converted magnitude: -10203456 packed is -(1 h 2 min 3.456
        ' s).
        Assert.Equal(-3723456L, modTime._ToMillisecond(EnumTimeObjectType.Long, -10203456L))
        ' -3720 packed is -3.720 s, and 3.72 × 25 = 93 frames, keeping the minus sign.
        Assert.Equal(-93L, modTime._ToFrame(EnumTimeObjectType.Long, -3720L))
    End Sub

    <Fact>
    Public Sub SecondsWithMillisecondsAreReadFromText()
        ' In the SD format, "03.456" packs as seconds followed by three millisecond digits, giving
        ' 3456.
        Assert.Equal(3456L, modTime._ToNumber(EnumTimeObjectType.String, "03.456", EnumTimeFormat.SD))
    End Sub

    <Fact>
    Public Sub DatesPackLikeMillisecondsInEveryFormat()
        ' The date carries 1:02:03.456, the same as 3723456 ms, so every format must pack both
        ' inputs alike.
        Dim d As New Date(2024, 1, 1, 1, 2, 3, 456)
        For Each eFormat As EnumTimeFormat In [Enum].GetValues(GetType(EnumTimeFormat))
            Assert.Equal(modTime._ToNumber(EnumTimeObjectType.Millisecond, 3723456L, eFormat), modTime._ToNumber(EnumTimeObjectType.Date, d, eFormat))
        Next
        ' HMS drops the milliseconds, so the packed value ends in 000.
        Assert.Equal(10203000L, modTime._ToNumber(EnumTimeObjectType.Date, d, EnumTimeFormat.HMS))
    End Sub

    <Fact>
    Public Sub CryptRoundTripsAndCodes()
        ' The ciphertext must differ from the input. The round trip is compared after TrimEnd, so
        ' trailing whitespace in the decrypted text is tolerated.
        Dim sSecret = modCrypt._StrCryptTripleDES("licence text", "key")
        Assert.NotEqual("licence text", sSecret)
        Assert.Equal("licence text", modCrypt._StrDeCryptTripleDES(sSecret, "key").TrimEnd())
        ' Accented text must survive the TripleDES round trip.
        Assert.Equal("Città", modCrypt._StrDeCryptTripleDES(modCrypt._StrCryptTripleDES("Città", "key"), "key").TrimEnd())
        ' With DES and a short key, the round trip is compared exactly, without trimming.
        Assert.Equal("short", modCrypt._StrDeCryptDES(modCrypt._StrCryptDES("short", "k8"), "k8"))
        ' The hex coding must round-trip non-ASCII characters and "&" when True is passed both
        ' ways.
        Assert.Equal("ä&1", modCrypt._StrDeCryptHex(modCrypt._StrCryptHex("ä&1", True), True))
        ' Column lettering starts at 0 = A. 26 = AA, and 701 = 26 + 26 × 26 − 1 is the last
        ' two-letter value ZZ, so 702 starts the three-letter range.
        Assert.Equal({"A", "Z", "AA", "AB", "ZZ", "AAA"}, {0L, 25L, 26L, 27L, 701L, 702L}.Select(Function(n) modCrypt._NumberCryptExcel(n)).ToArray())
        Assert.Equal(702L, modCrypt._NumberDeCryptExcel("AAA"))
        For Each n In {0L, 1L, 54L, 55L, 123456789L}
            Assert.Equal(n, modCrypt._NumberDeCrypt(modCrypt._NumberCrypt(n)))
        Next
        ' 1295 = 36 × 36 − 1 is the largest two-digit base-36 value, so asking for the next string
        ' checks the carry into a third digit.
        Assert.Equal(1295.0, modCrypt._NumberDeCryptString36(modCrypt._NumberCryptString36(1295)))
        Assert.Equal(modCrypt._NumberCryptString36(1296), modCrypt._StringNextString36(modCrypt._NumberCryptString36(1295)))
    End Sub

    <Fact>
    Public Sub DesTakesKeysLongerThanEightCharacters()
        ' DES accepts a key longer than eight characters.
        Dim sSecret = modCrypt._StrCryptDES("payload", "a much longer key")
        Assert.NotEqual("", sSecret)
        Assert.Equal("payload", modCrypt._StrDeCryptDES(sSecret, "a much longer key"))
        ' Encrypting with only the first eight characters of the key gives the same result, so the
        ' key is cut to eight characters.
        Assert.Equal(sSecret, modCrypt._StrCryptDES("payload", "a much l"))
    End Sub

    <Fact>
    Public Sub IpHelpers()
        Dim sAddress As String = Nothing
        ' The endpoint's address is written into the ByRef string without the port.
        modMiscellaneous._Ip_GetIPv4(New Net.IPEndPoint(Net.IPAddress.Parse("10.1.2.3"), 5), sAddress)
        Assert.Equal("10.1.2.3", sAddress)
        Assert.Equal(New Net.IPEndPoint(Net.IPAddress.Loopback, 99), modMiscellaneous._Ip_GetAddressNetwork("127.0.0.1", 99))
        ' The test expects addresses that differ only in the last octet to count as the same, and
        ' a differing third octet not to.
        Assert.True(modMiscellaneous._Ip_AddressIsSame("192.168.1.255", "192.168.1.7"))
        Assert.False(modMiscellaneous._Ip_AddressIsSame("192.168.2.255", "192.168.1.7"))
        Assert.Equal("10.0.0.255", modMiscellaneous._Ip_AddressFromBroadcast("x.x.x.255", "10.0.0.9"))
        ' A short prefix is completed with 255 for every missing octet.
        Assert.Equal("172.16.255.255", modMiscellaneous._Ip_AddressFromBroadcast("172.16", "10.0.0.9"))
        Assert.NotEmpty(modMiscellaneous._Ip_LocalAddress())
        Assert.Equal("<a>", modMiscellaneous._Ip_StringUnPrepare(modMiscellaneous._Ip_StringPrepare("<a>")))
        ' The angle brackets are replaced by their character codes, 60 and 62, in the (chrN) form.
        ' _Ip_StringUnPrepare reverses this.
        Assert.Equal("(chr60)a(chr62)", modMiscellaneous._Ip_StringPrepare("<a>"))
    End Sub

    ''' <summary>
    ''' The negative member checks that the minimum is found by signed value.
    ''' </summary>
    Public Enum Sample
        Low = -3
        Mid = 2
        High = 9
    End Enum

    ''' <summary>
    ''' Next builds a chain, and the private Hidden list checks that cloning also copies non-public
    ''' fields into new objects.
    ''' </summary>
    Public Class Node
        Public Name As String
        Public [Next] As Node
        Private Hidden As List(Of Integer) = New List(Of Integer) From {1, 2}
        Public Function HiddenList() As List(Of Integer)
            Return Hidden
        End Function
    End Class

    <Fact>
    Public Sub ProcessesEnumsAndClones()
        Dim sName = Process.GetCurrentProcess().ProcessName
        ' The test runner itself is a process with this name, so at least one must be counted.
        Assert.True(modMiscellaneous._Process_CountInMemory(sName) >= 1)
        Assert.False(modMiscellaneous._Process_AlreadyInMemory("no-such-process-name"))
        Assert.Equal(Process.GetCurrentProcess().Id, modMiscellaneous._Process_GetInformation(sName).Id)
        ' The GUID text is expected without separators, as 32 characters.
        Assert.Equal(32, modMiscellaneous._Guid_Get().Length)
        Assert.Equal(-3L, modMiscellaneous._Enum_GetMin(GetType(Sample)))
        Assert.Equal(9L, modMiscellaneous._Enum_GetMax(GetType(Sample)))
        Assert.Equal(If(Environment.Is64BitProcess, 64, 32), modMiscellaneous._Cpu_32Or64Bit())
        ' 50 of 200 is 25 percent. A part larger than the whole is capped at 100.
        Assert.Equal(25.0F, modMiscellaneous._Percentage_Calculate(50, 200))
        Assert.Equal(100.0F, modMiscellaneous._Percentage_Calculate(300, 200))

        Dim oNode As New Node With {.Name = "a", .[Next] = New Node With {.Name = "b"}}
        ' _Clone must copy deeply: the nested node and the private list are new objects with the
        ' same contents.
        Dim oCopy = modMiscellaneous._Clone(oNode)
        Assert.NotSame(oNode.[Next], oCopy.[Next])
        Assert.Equal("b", oCopy.[Next].Name)
        Assert.NotSame(oNode.HiddenList(), oCopy.HiddenList())
        Assert.Equal({1, 2}, oCopy.HiddenList())
    End Sub

    <Fact>
    Public Sub ImagesFormsAndShortcuts()
        Dim sFolder = NewFolder()
        Using oBitmap As New Drawing.Bitmap(3, 2)
            oBitmap.Save(sFolder & "i.png", Drawing.Imaging.ImageFormat.Png)
        End Using
        Using oImage = modMiscellaneous._Image_Load(sFolder & "i.png")
            Assert.Equal(New Drawing.Size(3, 2), oImage.Size)
        End Using
        ' A missing file yields Nothing instead of an exception.
        Assert.Null(modMiscellaneous._Image_Load(sFolder & "missing.png"))

        Using oForm As New Windows.Forms.Form
            ' oNew gets TabIndex 1, the same index oB already holds.
            Dim oA As New Windows.Forms.Button With {.TabIndex = 0}, oB As New Windows.Forms.Button With {.TabIndex = 1}, oNew As New Windows.Forms.Button With {.TabIndex = 1}
            oForm.Controls.AddRange({oA, oB})
            oForm.Show()
            ' The results False and then True match whether the wait cursor was on before each
            ' call.
            Assert.False(modMiscellaneous._Mouse_WaitCursor(oForm, True))
            Assert.Equal(Windows.Forms.Cursors.WaitCursor, oForm.Cursor)
            Assert.True(modMiscellaneous._Mouse_WaitCursor(oForm, False))
            oForm.Controls.Add(oNew)
            ' Adding oNew at index 1 pushes oB from 1 to 2, while oA below it keeps 0.
            modMiscellaneous._Control_ModifyTabIndexValue(oForm, oNew)
            Assert.Equal({0, 2, 1}, {oA.TabIndex, oB.TabIndex, oNew.TabIndex})
        End Using

        ' The icon argument "path,3" is split into the icon path and the index 3.
        Assert.True(modMiscellaneous._Shortcut_Create("My tool", sFolder & "tool.lnk", "/usr/bin/tool", "-v", "/work", "/usr/share/tool.ico,3"))
        ' A shell link: a 76-byte header with the icon index at 56 and the show command at 60, then
        ' each string as a count and UTF-16 characters.
        Using oReader As New BinaryReader(File.OpenRead(sFolder & "tool.lnk"))
            Assert.Equal(76, oReader.ReadInt32())
            oReader.BaseStream.Position = 56
            ' The icon index is 3, and the show command is 1.
            Assert.Equal({3, 1}, {oReader.ReadInt32(), oReader.ReadInt32()})
            oReader.BaseStream.Position = 76
            ' The five strings follow in order: name, target, working folder, arguments, icon
            ' path. Each is a UInt16 character count followed by that many UTF-16 characters.
            Dim vStrings = Enumerable.Range(0, 5).Select(Function(i) Text.Encoding.Unicode.GetString(oReader.ReadBytes(2 * oReader.ReadUInt16()))).ToArray()
            Assert.Equal({"My tool", "/usr/bin/tool", "/work", "-v", "/usr/share/tool.ico"}, vStrings)
            ' The file must end right after the last string.
            Assert.Equal(oReader.BaseStream.Length, oReader.BaseStream.Position)
        End Using
    End Sub

    <Fact>
    Public Sub WindowsOnlyHelpersEndEmpty()
        ' The test expects these helpers to return empty results. _Wmi_GetStr still maps Account
        ' to its class name.
        Assert.Empty(modMiscellaneous._Wmi_Get(modMiscellaneous.EnumWmi.Account))
        Assert.Empty(modMiscellaneous._Wmi_GetObject(modMiscellaneous.EnumWmi.Account))
        Assert.Equal("Win32_Account", modMiscellaneous._Wmi_GetStr(modMiscellaneous.EnumWmi.Account))
        ' A zero window handle gives empty text and a False result for both send and post.
        Assert.Equal("", modMiscellaneous._SendMessage_TextGet(IntPtr.Zero))
        Assert.False(modMiscellaneous._SendMessage_TextSet(IntPtr.Zero, "x"))
        Assert.False(modMiscellaneous._PostMessage_TextSet(IntPtr.Zero, "x"))
    End Sub

    <Fact>
    Public Sub MemoryFileRecordsAreReadBack()
        ' A fresh name keeps runs from sharing a mapped file.
        Dim sName = "zl_" & Guid.NewGuid().ToString("N")
        ' Writer and reader open the same name with the same 100-byte capacity.
        Using oWriter As New CMemoryFile_Writer(CMemoryFile_Writer.EnumMode.Bytes, 100), oReader As New CMemoryFile_Reader(CMemoryFile_Reader.EnumMode.Bytes, 100)
            Assert.True(oWriter._Open(sName))
            Assert.True(oReader._Open(sName))
            Dim vReceived As New List(Of Byte())
            ' The reader raises the event from its own polling after _Start, hence the lock.
            ' ToArray stores a copy of each received array.
            AddHandler oReader._evReceivedByte, Sub(v)
                                                    SyncLock vReceived
                                                        vReceived.Add(v.ToArray())
                                                    End SyncLock
                                                End Sub
            Assert.True(oWriter._Write(New Byte() {7, 8, 9}))
            ' The writer can read back what it just wrote.
            Assert.Equal(New Byte() {7, 8, 9}, oWriter._Read())
            oReader._CheckFileChangeInterval = 50
            oReader._Start()
            Assert.True(WaitFor(Function() vReceived.Count > 0, 3000))
            oReader._Stop()
            Assert.Equal(New Byte() {7, 8, 9}, vReceived(0))
            ' Exactly 100 bytes fill the capacity and are accepted. New Byte(100) holds 101 bytes
            ' and is refused.
            Dim vFull = Enumerable.Range(1, 100).Select(Function(i) CByte(i)).ToArray()
            Assert.True(oWriter._Write(vFull))
            Assert.Equal(vFull, oWriter._Read())
            Assert.False(oWriter._Write(New Byte(100) {}))
        End Using

        Using oWriter As New CMemoryFile_Writer(CMemoryFile_Writer.EnumMode.Parse, 256), oReader As New CMemoryFile_Reader(CMemoryFile_Reader.EnumMode.Parse, 256)
            Assert.True(oWriter._Open(sName & "p"))
            Assert.True(oReader._Open(sName & "p"))
            ' The ring of 256 bytes keeps its 2-byte tail header, a record's prefix and terminator.
            Assert.False(oWriter._Write(New String("x"c, 251)))
            Dim vText As New List(Of String)
            AddHandler oReader._evReceived, Sub(v) vText.AddRange(v)
            ' The first read happens before any write.
            oReader._Read()
            ' 300 one-character records pass through a 256-byte ring while the reader drains it
            ' every 10 writes, so the ring wraps many times. The received text must equal the
            ' written sequence in order, where i = 1 gives "B" and i = 26 gives "A".
            For i = 1 To 300
                Assert.True(oWriter._Write(Chr(65 + i Mod 26)), "write " & i)
                If i Mod 10 = 0 Then oReader._Read()
            Next
            ' A final read picks up anything still pending before the comparison.
            oReader._Read()
            Assert.Equal(String.Concat(Enumerable.Range(1, 300).Select(Function(i) Chr(65 + i Mod 26))), String.Concat(vText))
        End Using
    End Sub
End Class
