Imports ZenvaLio._File
Imports ZenvaLio._Folder
Imports ZenvaLio._Drive
Imports ZenvaLio._Serialization

Public Class FileTests
    <Fact>
    Public Sub FilesAreWrittenQueriedCopiedMovedListedAndDeleted()
        ' Every path below is built by string concatenation, so sFolder & "a.txt" only lands
        ' inside the folder because NewFolder returns it with a trailing separator.
        Dim sFolder = NewFolder()
        Dim sFile = sFolder & "a.txt"
        Assert.True(modFile._WriteText(sFile, "hello"))
        Assert.True(modFile._Exist(sFile))
        Dim sText As String = Nothing
        Assert.True(modFile._ReadText(sFile, sText))
        Assert.Equal("hello", sText)
        ' _Size and FileInfo read the same file, so any difference between them comes from _Size
        ' itself.
        Assert.Equal(New FileInfo(sFile).Length, modFile._Size(sFile))
        Dim iSize As Long, sDate As String = Nothing
        ' _DateTime_Size fills both ByRef outputs in one call, and they must match the separate
        ' _Size and _DateTime results; the date text must not be empty.
        modFile._DateTime_Size(sFile, iSize, sDate)
        Assert.Equal(New FileInfo(sFile).Length, iSize)
        Assert.Equal(modFile._DateTime(sFile), sDate)
        Assert.False(String.IsNullOrEmpty(sDate))
        Assert.Equal("a.txt", modFile._GetFileName(sFile))
        ' Passing False leaves out the extension, so "a.txt" gives "a".
        Assert.Equal("a", modFile._GetFileName(sFile, False))
        Assert.Equal(".txt", modFile._GetExtension(sFile))
        ' The dot in the folder name v1.2 must not count: the last segment <yyyyMMdd> has no dot,
        ' so the extension is empty.
        Assert.Equal("", modFile._GetExtension(sFolder & "v1.2/<yyyyMMdd>"))
        ' The check goes through _IsSame rather than Assert.Equal, so the test does not depend on
        ' the exact spelling that _GetFolder returns.
        Assert.True(modFolder._IsSame(sFolder, modFile._GetFolder(sFile)))

        Assert.True(modFile._WriteBytes(sFolder & "b.bin", {1, 2, 3}))
        Dim vBytes As Byte() = Nothing
        Assert.True(modFile._ReadBytes(sFolder & "b.bin", vBytes))
        Assert.Equal(New Byte() {1, 2, 3}, vBytes)

        ' The copy c.txt is then moved to d.txt, which leaves a.txt and d.txt as the only text
        ' files at the top level.
        Assert.True(modFile._Copy(sFile, sFolder & "c.txt"))
        Assert.True(modFile._Move(sFolder & "c.txt", sFolder & "d.txt"))
        Assert.False(modFile._Exist(sFolder & "c.txt"))
        ' e.txt sits in a sub folder, so only the recursive listing sees it: _List finds two names
        ' and _ListWithSubFolder finds three.
        Directory.CreateDirectory(sFolder & "sub")
        File.WriteAllText(sFolder & "sub" & Path.DirectorySeparatorChar & "e.txt", "x")
        Dim vList As String() = Nothing
        modFile._List(sFolder & "*.txt", vList)
        ' Only bare file names are compared, sorted, so neither the listing order nor whether full
        ' paths come back affects the result.
        Assert.Equal({"a.txt", "d.txt"}, vList.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        modFile._ListWithSubFolder(sFolder & "*.txt", vList)
        Assert.Equal(3, vList.Length)
        Assert.True(modFile._Delete(sFolder & "d.txt"))
        Assert.False(modFile._Exist(sFolder & "d.txt"))
    End Sub

    <Fact>
    Public Sub CopyOrMoveFromAMissingSourceFailsAndKeepsTheTarget()
        Dim sFolder = NewFolder()
        File.WriteAllText(sFolder & "target.txt", "old")
        ' A missing source makes both _Copy and _Move return False, and neither of them touches an
        ' existing target, whose text stays "old".
        Assert.False(modFile._Copy(sFolder & "missing.txt", sFolder & "target.txt"))
        Assert.False(modFile._Move(sFolder & "missing.txt", sFolder & "target.txt"))
        Assert.Equal("old", File.ReadAllText(sFolder & "target.txt"))
    End Sub

    <Fact>
    Public Sub DatePlaceholdersAreExpanded()
        Dim d As New Date(2024, 3, 9, 14, 5, 7)
        ' Angle-bracket placeholders take their values from the given date. With 9 March 2024
        ' 14:05:07, <yyyy><MM><dd> gives 20240309 and <HH><mm> gives 1405; the seconds are not
        ' asked for.
        Assert.Equal("log_20240309_1405.txt", modFile._CustomizeParametrics("log_<yyyy><MM><dd>_<HH><mm>.txt", d))
        ' An offset inside the placeholder shifts the day: <dd-1> turns the 9th into 08, with no
        ' month boundary crossed here.
        Assert.Equal("log_20240308.txt", modFile._CustomizeParametrics("log_<yyyy><MM><dd-1>.txt", d))
    End Sub

    <Fact>
    Public Sub ProgramsAreRunAndWaitedFor()
        Dim sFolder = NewFolder()
        ' The path sits in single quotes inside the shell command. True together with the file
        ' existing right after the call shows that _RunAndWait waited for the process.
        Assert.True(modFile._RunAndWait("/bin/sh", "-c ""echo x > '" & sFolder & "run.txt'"""))
        Assert.True(File.Exists(sFolder & "run.txt"))
        ' Exit code 3 is nonzero, so _RunAndWait returns False.
        Assert.False(modFile._RunAndWait("/bin/sh", "-c ""exit 3"""))
        Assert.True(modFile._Run("/bin/sh", "-c ""echo y > '" & sFolder & "run2.txt'"""))
        ' _Run does not wait, so the file is polled for up to 3 s. The next line shows that a
        ' program which cannot be started makes _Run return False.
        Assert.True(WaitFor(Function() File.Exists(sFolder & "run2.txt"), 3000))
        Assert.False(modFile._Run(sFolder & "no-such-program", ""))
    End Sub

    <Fact>
    Public Sub FoldersAreCreatedListedAndDeleted()
        ' Neither level exists yet, so _Create must also make the intermediate "new" folder.
        Dim sFolder = NewFolder() & "new" & Path.DirectorySeparatorChar & "deep"
        Assert.False(modFolder._Exist(sFolder))
        Assert.True(modFolder._Create(sFolder))
        Assert.True(modFolder._Exist(sFolder))
        Assert.False(String.IsNullOrEmpty(modFolder._DateTime(sFolder)))
        ' _BackslashAdd appends a backslash rather than the platform separator, so even on a
        ' system that uses "/" the result ends in "\".
        Assert.Equal(sFolder & "\", modFolder._BackslashAdd(sFolder))
        Dim vList As String() = Nothing
        ' The parent "new" holds nothing but "deep", so exactly one entry is listed.
        modFolder._List(Path.GetDirectoryName(sFolder), vList)
        Assert.Single(vList)
        Assert.True(modFolder._Delete(sFolder))
        Assert.False(modFolder._Exist(sFolder))
        ' Each special folder comes back with a backslash added, and the _FFMpeg entry resolves to
        ' the folder of the running executable.
        Assert.Equal(modFolder._BackslashAdd(Path.GetTempPath()), modFolder._Name(modFolder.EnumFolder._Temporary))
        Assert.Equal(modFolder._BackslashAdd(AppDomain.CurrentDomain.BaseDirectory), modFolder._Name(modFolder.EnumFolder._Application))
        Assert.Equal(modFolder._BackslashAdd(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)), modFolder._Name(modFolder.EnumFolder._ApplicationDataUser))
        Assert.Equal(modFile._GetFolder(Windows.Forms.Application.ExecutablePath), modFolder._Name(modFolder.EnumFolder._FFMpeg))
    End Sub

    <Fact>
    Public Sub DriveSpaceAndUncFallback()
        Dim sFolder = NewFolder()
        Dim oDrive As New DriveInfo(Path.GetPathRoot(sFolder))
        ' Total space must equal what DriveInfo reports for the root of the temporary folder. A
        ' local path comes back from _ToUNC unchanged.
        Assert.Equal(oDrive.TotalSize, modDrive._SpaceTotal(sFolder))
        Assert.True(modDrive._SpaceFree(sFolder) > 0)
        Assert.Equal(sFolder, modDrive._ToUNC(sFolder))
    End Sub

    <Theory>
    <InlineData(CFileWatcher.EnumMode.FileSystem)>
    <InlineData(CFileWatcher.EnumMode.Timer)>
    Public Sub WatcherReportsCreatedChangedAndDeleted(ByVal Mode As CFileWatcher.EnumMode)
        ' The same scenario runs in both modes: creating, appending to and deleting one file must
        ' each be reported.
        Dim sFolder = NewFolder()
        Dim vSeen As New List(Of String)
        Dim oWatcher As New CFileWatcher(Mode, 100) With {._Key = "w", ._CheckFile = 100, ._NotifyAfterMilliseconds = 50}
        ' Events arrive on other threads, so every access to vSeen is locked. Entries read like
        ' "w:Changed:a.txt": the _Key set above, the change type, then the file name.
        AddHandler oWatcher._evFileChanged, Sub(k, t, f)
                                                SyncLock vSeen
                                                    vSeen.Add(k & ":" & t.ToString() & ":" & Path.GetFileName(f))
                                                End SyncLock
                                            End Sub
        ' The pause gives the watcher time to take up the pattern before the first write.
        oWatcher._FileName = sFolder & "*.txt"
        Threading.Thread.Sleep(600)
        Dim Seen As Func(Of String, Boolean) = Function(s)
                                                   SyncLock vSeen
                                                       Return vSeen.Contains(s)
                                                   End SyncLock
                                               End Function
        File.WriteAllText(sFolder & "a.txt", "1")
        ' The first write may be reported as either Created or Changed, so either one is accepted.
        Assert.True(WaitFor(Function() Seen("w:Created:a.txt") OrElse Seen("w:Changed:a.txt"), 5000))
        Threading.Thread.Sleep(1100)
        ' A Changed from the creation must not stand for the one of this append.
        SyncLock vSeen
            vSeen.Clear()
        End SyncLock
        File.AppendAllText(sFolder & "a.txt", "22")
        Assert.True(WaitFor(Function() Seen("w:Changed:a.txt"), 5000))
        File.Delete(sFolder & "a.txt")
        ' The deletion must be reported under the same file name once the file is gone.
        Assert.True(WaitFor(Function() Seen("w:Deleted:a.txt"), 5000))
        oWatcher.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a polling watcher with no _Key whose handler records entries such as
    ''' "Created:late.txt"; the caller sets _FileName.
    ''' </summary>
    Private Function TimerWatch(ByVal vSeen As List(Of String)) As CFileWatcher
        Dim oWatcher As New CFileWatcher(CFileWatcher.EnumMode.Timer, 100) With {._CheckFile = 100}
        AddHandler oWatcher._evFileChanged, Sub(k, t, f)
                                                SyncLock vSeen
                                                    vSeen.Add(t.ToString() & ":" & Path.GetFileName(f))
                                                End SyncLock
                                            End Sub
        Return oWatcher
    End Function

    <Fact>
    Public Sub TimerWatchOfAMissingFileStaysQuietUntilItIsCreatedThenSeesItDeleted()
        ' The watched file does not exist at first, so one second of polling must record nothing.
        ' Creation must then give exactly one Created and deletion exactly one Deleted, with no
        ' Changed between them.
        Dim sFile = NewFolder() & "late.txt"
        Dim vSeen As New List(Of String)
        Dim oWatcher = TimerWatch(vSeen)
        oWatcher._FileName = sFile
        Threading.Thread.Sleep(1000)
        Assert.Empty(vSeen)
        File.WriteAllText(sFile, "now")
        Assert.True(WaitFor(Function() vSeen.Count > 0, 3000))
        Assert.Equal({"Created:late.txt"}, vSeen)
        File.Delete(sFile)
        Assert.True(WaitFor(Function() vSeen.Count > 1, 3000))
        ' The extra 500 ms catches any late duplicate event before the whole list is compared.
        Threading.Thread.Sleep(500)
        Assert.Equal({"Created:late.txt", "Deleted:late.txt"}, vSeen)
        oWatcher.Dispose()
    End Sub

    <Fact>
    Public Sub TimerWatchOfANewNameWatchesOnlyTheNewFile()
        Dim sFolder = NewFolder()
        File.WriteAllText(sFolder & "old.txt", "1")
        Dim vSeen As New List(Of String)
        Dim oWatcher = TimerWatch(vSeen)
        oWatcher._FileName = sFolder & "old.txt"
        ' A file that already exists when the watch begins is reported once, as Created.
        Assert.True(WaitFor(Function() vSeen.Count > 0, 3000))
        ' After _FileName changes, the append to old.txt must go unreported and only the creation
        ' of new.txt is seen.
        oWatcher._FileName = sFolder & "new.txt"
        File.AppendAllText(sFolder & "old.txt", "2")
        File.WriteAllText(sFolder & "new.txt", "1")
        Assert.True(WaitFor(Function() vSeen.Count > 1, 3000))
        Threading.Thread.Sleep(500)
        Assert.Equal({"Created:old.txt", "Created:new.txt"}, vSeen)
        oWatcher.Dispose()
    End Sub

    <Fact>
    Public Sub CheckChangedSeesAChangedFile()
        Dim sFile = NewFolder() & "c.txt"
        File.WriteAllText(sFile, "1")
        ' With _CheckFileEvery at 50, each 100 ms pause spans at least one check interval.
        ' _IsChanged is False while the file is untouched and True after the append.
        Dim oCheck As New CCheckChanged With {._CheckFileEvery = 50, ._FileName = sFile}
        Threading.Thread.Sleep(100)
        Assert.False(oCheck._IsChanged())
        File.AppendAllText(sFile, "more")
        Threading.Thread.Sleep(100)
        Assert.True(oCheck._IsChanged())
    End Sub

    ''' <summary>
    ''' Public fields, a generic list and a non-ASCII name are what the XML round trip has to carry.
    ''' </summary>
    Public Class Sample
        Public Name As String
        Public Values As List(Of Integer)
    End Class

    ''' <summary>
    ''' The Serializable attribute is needed for the binary round trip.
    ''' </summary>
    <Serializable>
    Public Class SampleByte
        Public Name As String
    End Class

    ''' <summary>
    ''' Pack 1 with sequential layout removes padding, so an Integer and a Short take 4 + 2 = 6
    ''' bytes.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure SampleStruct
        Public A As Integer
        Public B As Short
    End Structure

    <Fact>
    Public Sub SerializationRoundTrips()
        ' The XML round trip runs with no encoding given, with UTF-8 and with UTF-16, and each
        ' must bring back the umlaut and the list.
        For Each oEncoding In {Nothing, Text.Encoding.UTF8, Text.Encoding.Unicode}
            Dim sXml = modSerialize._Serialize_Xml(New Sample With {.Name = "ä b", .Values = New List(Of Integer) From {1, 2}}, oEncoding)
            ' The target is typed as Object and already holds an instance of the expected class;
            ' the result is read back from that same variable.
            Dim oRead As Object = New Sample
            modSerialize._Deserialize_Xml(oRead, sXml)
            Assert.Equal("ä b", CType(oRead, Sample).Name)
            Assert.Equal({1, 2}, CType(oRead, Sample).Values)
        Next
        Dim oByte As Object = New SampleByte
        modSerialize._Deserialize_Byte(oByte, modSerialize._Serialize_Byte(New SampleByte With {.Name = "bin"}))
        Assert.Equal("bin", CType(oByte, SampleByte).Name)
        ' A = 258 spans two bytes and B = -2 is negative, so byte order and sign are both checked
        ' across the 6-byte round trip.
        Dim vStruct = modSerialize._StructToByte(New SampleStruct With {.A = 258, .B = -2})
        Assert.Equal(6, vStruct.Length)
        Dim oStruct As Object = New SampleStruct
        Assert.True(modSerialize._StructFromByte(oStruct, vStruct))
        Assert.Equal(258, CType(oStruct, SampleStruct).A)
        Assert.Equal(CShort(-2), CType(oStruct, SampleStruct).B)
        ' A 2-byte array is shorter than the structure's 6 bytes, so _StructFromByte returns
        ' False.
        Assert.False(modSerialize._StructFromByte(oStruct, {1, 2}))
    End Sub

    <Fact>
    Public Sub GZipRoundTrips()
        Dim oZip As New ZenvaLio._Zip.GZipStream
        Dim sText = String.Join(",", Enumerable.Range(0, 500))
        ' The comma-joined numbers 0 to 499 repeat digits heavily, so the compressed form must
        ' come out shorter than the input.
        Dim sZipped = oZip._Compress(sText)
        Assert.True(sZipped.Length < sText.Length)
        Assert.Equal(sText, oZip._Decompress(sZipped))
        Dim vBytes = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 7)).ToArray()
        ' The byte overloads must round-trip 1000 bytes of a repeating 0 to 6 pattern.
        Assert.Equal(vBytes, oZip._Decompress(oZip._Compress(vBytes)))
    End Sub

    <Fact>
    Public Sub Crc16IsTheComplementOfArc()
        ' The expected value is the given constant with all 16 bits inverted.
        Assert.Equal(CUShort(&HBB3D Xor &HFFFF), ZenvaLio._Crc.CRC16.ComputeChecksum(Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Fact>
    Public Sub LockHeldByAnotherWaitsForItsTimeouts()
        ' With TimeOutMS 300, a second _Lock on a key the object already holds, even from the same
        ' thread, waits about that long and then returns. The upper bound of 3 s allows for slow
        ' scheduling.
        Dim oLock As New ZenvaLio._Sync.CLock With {.TimeOutMS = 300}
        oLock._Lock("k", "first")
        Dim sw = Stopwatch.StartNew()
        oLock._Lock("k", "second")
        Assert.InRange(sw.ElapsedMilliseconds, 290L, 3000L)

        ' With TimeOutMS 0 the second caller is still blocked when TimeOutLogMS 200 raises
        ' _evNotifyTimeOutLog, whose two arguments give "k:waiting".
        Dim oLog As New ZenvaLio._Sync.CLock With {.TimeOutMS = 0, .TimeOutLogMS = 200}
        Dim sNotified As String = Nothing
        AddHandler oLog._evNotifyTimeOutLog, Sub(k, c) sNotified = k & ":" & c
        oLog._Lock("k", "first")
        Dim oThread As New Threading.Thread(Sub() oLog._Lock("k", "waiting")) With {.IsBackground = True}
        oThread.Start()
        Assert.True(WaitFor(Function() sNotified IsNot Nothing, 3000))
        Assert.Equal("k:waiting", sNotified)
        Assert.True(oThread.IsAlive)
        oThread.Abort()
    End Sub

    <Fact>
    Public Sub LockIsTakenOnceItsHolderUnlocks()
        ' The waiter must still be blocked after 300 ms and finish within 2 s of _UnLock, long
        ' before the 10 s timeout runs out.
        Dim oLock As New ZenvaLio._Sync.CLock With {.TimeOutMS = 10000}
        oLock._Lock("k", "first")
        Dim oThread As New Threading.Thread(Sub() oLock._Lock("k", "second")) With {.IsBackground = True}
        oThread.Start()
        Assert.False(oThread.Join(300))
        oLock._UnLock("k")
        Assert.True(oThread.Join(2000))
    End Sub
End Class
