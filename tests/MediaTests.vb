Imports ZenvaLio._Audio

Public Class MediaTests
    Private Shared Sub Ffmpeg(ByVal Arguments As String)
        ' Runs ffmpeg with errors only and overwriting on, waits for it to finish, and fails the
        ' test on a nonzero exit code.
        Using oProcess = Process.Start(New ProcessStartInfo("ffmpeg", "-loglevel error -y " & Arguments) With {.UseShellExecute = False})
            oProcess.WaitForExit()
            Assert.Equal(0, oProcess.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub ExternalProgramLinesAreRaised()
        Dim oExe As New ZenvaLio._ExternalExe.CExternalExe
        Dim vLines As New Collections.Concurrent.ConcurrentQueue(Of String)
        AddHandler oExe._evData, Sub(d) vLines.Enqueue(d)
        ' With True, the lines written to stdout are raised and "skipped", written to stderr, is
        ' not. Without the flag, the stderr lines "three" and "four" are raised.
        Assert.True(oExe._Execute("/bin/sh", "-c ""echo one; echo skipped >&2; echo two""", True))
        Assert.Equal({"one", "two"}, vLines.ToArray())
        Assert.True(oExe._Execute("/bin/sh", "-c ""echo three >&2; echo four >&2"""))
        Assert.Equal({"one", "two", "three", "four"}, vLines.ToArray())
        ' /bin/sh with empty arguments gives False.
        Assert.False(oExe._Execute("/bin/sh", ""))
        Dim vErrors As New List(Of String)
        AddHandler oExe._evError, Sub(e) vErrors.Add(e)
        ' A program that cannot be started returns False and raises _evError exactly once.
        Assert.False(oExe._Execute("/no/such/program", "x"))
        Assert.Single(vErrors)
    End Sub

    <Fact>
    Public Sub MediaIsConvertedAndMeasuredThroughFfmpeg()
        Dim sFolder = NewFolder()
        ' A two-second 440 Hz sine wave at 44.1 kHz serves as the input.
        Ffmpeg("-f lavfi -i sine=frequency=440:duration=2 -ar 44100 """ & sFolder & "in.wav""")
        ' The code runs "ffmpeg.exe" from _FFMPEG_Path, and a bare ffmpeg.exe in a command as
        ' "FFMPEG.EXE" from there: the folder holds links by both names.
        For Each sName In {"ffmpeg.exe", "FFMPEG.EXE"}
            Using oLink = Process.Start("ln", "-s /usr/bin/ffmpeg """ & sFolder & sName & """")
                oLink.WaitForExit()
            End Using
        Next
        ' _FFMPEG_Path points to the folder that holds the links, so the program name "ffmpeg.exe"
        ' given to _Convert is found there.
        Dim oMedia As New ZenvaLio._MediaImport.CMediaImport With {._FFMPEG_Path = sFolder}
        Dim vPerc As New List(Of Single), vErrors As New List(Of String)
        AddHandler oMedia._evPerc, Sub(v) vPerc.Add(v)
        AddHandler oMedia._evError, Sub(e) vErrors.Add(e)

        ' %1 and %2 in the argument template take the input and output paths. A successful run
        ' raises _evPerc with 100 and leaves no files besides in.wav and out.mp3.
        Assert.True(oMedia._Convert(sFolder & "in.wav", sFolder & "out.mp3", "ffmpeg.exe", "-y -i ""%1"" ""%2"""))
        Assert.Empty(vErrors)
        Assert.Contains(100.0F, vPerc)
        Assert.Equal({"in.wav", "out.mp3"}, Directory.GetFiles(sFolder, "*.*").Select(Function(f) Path.GetFileName(f)).Where(Function(f) f.ToLower() <> "ffmpeg.exe").OrderBy(Function(f) f).ToArray())
        ' _LengthFromFFMPEG is about 2000 here for the two-second input, so its unit is
        ' milliseconds.
        Assert.InRange(oMedia._LengthFromFFMPEG(sFolder & "out.mp3"), 1950L, 2100L)

        ' A missing input makes _Convert return False, and the single error message names the
        ' missing file.
        Assert.False(oMedia._Convert(sFolder & "missing.wav", sFolder & "none.mp3", "/usr/bin/ffmpeg", "-y -i ""%1"" ""%2"""))
        Assert.Single(vErrors)
        Assert.Contains("missing.wav", vErrors(0))
    End Sub

    <Fact>
    Public Sub Mp3DurationsAtEachSampleRate()
        Dim sFolder = NewFolder()
        ' Files at 64 kbit/s constant bit rate at each sample rate must be typed Mpeg and measured
        ' at about 3000 ms.
        For Each iRate In {44100, 22050} ' MPEG-1 and MPEG-2
            Ffmpeg("-f lavfi -i sine=frequency=440:duration=3 -ar " & iRate & " -b:a 64k """ & sFolder & "cbr" & iRate & ".mp3""")
            Dim oAudio As New CAudio With {._Filename = sFolder & "cbr" & iRate & ".mp3"}
            Assert.Equal(CAudio.Enum_Type.Mpeg, oAudio._FileType)
            Assert.InRange(oAudio._Duration, 2900, 3200)
        Next
    End Sub

    ''' <summary>
    ''' Builds Count frames of FrameSize bytes each, the header followed by zero bytes; New Byte(n)
    ''' {} has n + 1 elements, so the padding is FrameSize minus the header length.
    ''' </summary>
    Private Shared Function Frames(ByVal Header As Byte(), ByVal FrameSize As Integer, ByVal Count As Integer) As Byte()
        Dim vData As New List(Of Byte)
        For i = 1 To Count
            vData.AddRange(Header)
            vData.AddRange(New Byte(FrameSize - Header.Length - 1) {})
        Next
        Return vData.ToArray()
    End Function

    <Fact>
    Public Sub LayerOneIsReadAndTheReservedLayerRejected()
        Dim sFolder = NewFolder()
        ' MPEG-1 Layer I, 288 kbit/s, 44.1 kHz: 312-byte frames; 100 of them last 31200 * 8 / 288 ms.
        File.WriteAllBytes(sFolder & "l1.mp3", Frames({&HFF, &HFF, &H90, 0}, 312, 100))
        Dim oLayer1 As New CAudio With {._Filename = sFolder & "l1.mp3"}
        Assert.Equal(CAudio.Enum_Type.Mpeg, oLayer1._FileType)
        ' 31200 * 8 / 288 comes to 866.67, which the duration gives as 867.
        Assert.Equal(867, oLayer1._Duration)

        File.WriteAllBytes(sFolder & "reserved.mp3", Frames({&HFF, &HF9, &H90, 0}, 312, 100))
        Dim oReserved As New CAudio With {._Filename = sFolder & "reserved.mp3"}
        Assert.Equal(CAudio.Enum_Type.None, oReserved._FileType)
        Assert.Equal(0, oReserved._Duration)
    End Sub

    <Fact>
    Public Sub ASmallFileIsMeasuredAfterItsTag()
        Dim sFile = NewFolder() & "tagged.mp3"
        ' A 254-byte file: an ID3v2 tag of 10 + 36 bytes, then two MPEG-1 Layer III frames of
        ' 32 kbit/s at 44.1 kHz, 104 bytes each, which last 2 * 1152 / 44.1 ms.
        File.WriteAllBytes(sFile, New Byte() {73, 68, 51, 3, 0, 0, 0, 0, 0, 36}.Concat(New Byte(35) {}).Concat(Frames({&HFF, &HFB, &H10, &HC0}, 104, 2)).ToArray())
        Dim oAudio As New CAudio With {._Filename = sFile}
        Assert.Equal(CAudio.Enum_Type.Mpeg, oAudio._FileType)
        ' 2 * 1152 / 44.1 is about 52.2 ms, hence the range 51 to 53; the frames are counted after
        ' the tag is skipped.
        Assert.InRange(oAudio._Duration, 51, 53)
    End Sub

    <Fact>
    Public Sub PopupMenuGivesBackTheClickedKey()
        Using oForm As New Windows.Forms.Form, oMenu As New ZenvaLio._Menu.CMenu
            oForm.Show()
            ' The menu holds File, with Open and Recent beneath it, then a separator and Quit, so
            ' _MaxElement counts five. Open, added with True, is the item found Checked at the
            ' end.
            oMenu._Add("file", "File")
            oMenu._Add("open", "Open", True, "file")
            oMenu._Add("recent", "Recent", "file")
            oMenu._AddSeparator()
            oMenu._Add("quit", "Quit", False)
            Assert.Equal(5, oMenu._MaxElement())
            ' The click comes from a queued call while the menu is shown; Mono's ContextMenu.Hide
            ' then closes it, as a click on a real menu would.
            Dim oPrivate = GetType(ZenvaLio._Menu.CMenu).GetField("stPrivate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oMenu)
            Dim oContext = CType(oPrivate.GetType().GetField("oLocalMenu").GetValue(oPrivate), Windows.Forms.ContextMenu)
            oForm.BeginInvoke(New Action(Sub()
                                             oContext.MenuItems(0).MenuItems(1).PerformClick()
                                             oContext.GetType().GetMethod("Hide", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oContext, Nothing)
                                         End Sub))
            ' _Show returns True after the click. _SelectedItem gives the clicked key "recent",
            ' and _SelectedItem(1) gives "file", the key one level up.
            Assert.True(oMenu._Show(oForm, 10, 10))
            Assert.Equal("recent", oMenu._SelectedItem)
            Assert.Equal("file", oMenu._SelectedItem(1))
            Assert.True(oContext.MenuItems(0).MenuItems(0).Checked)
        End Using
    End Sub

    <Fact>
    Public Sub WindowEnumerationNeedsUser32()
        Using oWnd As New ZenvaLio._WndEnumerator.CWndEnumerator
            ' Both enumerations come back empty in an environment without the user32 calls they
            ' rely on.
            Assert.Empty(oWnd.GetTopLevelWindows())
            Assert.Empty(oWnd.GetChildWindows(IntPtr.Zero))
        End Using
    End Sub
End Class
