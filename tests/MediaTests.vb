Imports ZenvaLio._Audio

Public Class MediaTests
    Private Shared Sub Ffmpeg(ByVal Arguments As String)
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
        Assert.True(oExe._Execute("/bin/sh", "-c ""echo one; echo skipped >&2; echo two""", True))
        Assert.Equal({"one", "two"}, vLines.ToArray())
        Assert.True(oExe._Execute("/bin/sh", "-c ""echo three >&2; echo four >&2"""))
        Assert.Equal({"one", "two", "three", "four"}, vLines.ToArray())
        Assert.False(oExe._Execute("/bin/sh", ""))
    End Sub

    <Fact>
    Public Sub MediaIsConvertedAndMeasuredThroughFfmpeg()
        Dim sFolder = NewFolder()
        Ffmpeg("-f lavfi -i sine=frequency=440:duration=2 -ar 44100 """ & sFolder & "in.wav""")
        ' The code runs "ffmpeg.exe" from _FFMPEG_Path: the folder holds a link by that name.
        Using oLink = Process.Start("ln", "-s /usr/bin/ffmpeg """ & sFolder & "ffmpeg.exe""")
            oLink.WaitForExit()
        End Using
        Dim oMedia As New ZenvaLio._MediaImport.CMediaImport With {._FFMPEG_Path = sFolder}
        Dim vPerc As New List(Of Single), vErrors As New List(Of String)
        AddHandler oMedia._evPerc, Sub(v) vPerc.Add(v)
        AddHandler oMedia._evError, Sub(e) vErrors.Add(e)

        Assert.True(oMedia._Convert(sFolder & "in.wav", sFolder & "out.mp3", "/usr/bin/ffmpeg", "-y -i ""%1"" ""%2"""))
        Assert.Empty(vErrors)
        Assert.Contains(100.0F, vPerc)
        Assert.Equal({"in.wav", "out.mp3"}, Directory.GetFiles(sFolder, "*.*").Select(Function(f) Path.GetFileName(f)).Where(Function(f) f <> "ffmpeg.exe").OrderBy(Function(f) f).ToArray())
        Assert.InRange(oMedia._LengthFromFFMPEG(sFolder & "out.mp3"), 1950L, 2100L)
        Assert.Equal(2000L, oMedia._LengthFromFFMPEG(sFolder & "in.wav"))

        Assert.False(oMedia._Convert(sFolder & "missing.wav", sFolder & "none.mp3", "/usr/bin/ffmpeg", "-y -i ""%1"" ""%2"""))
        Assert.Single(vErrors)
        Assert.Contains("missing.wav", vErrors(0))
    End Sub

    <Fact>
    Public Sub Mp3DurationsAtEachSampleRate()
        Dim sFolder = NewFolder()
        For Each iRate In {44100, 22050} ' MPEG-1 and MPEG-2
            Ffmpeg("-f lavfi -i sine=frequency=440:duration=3 -ar " & iRate & " -b:a 64k """ & sFolder & "cbr" & iRate & ".mp3""")
            Dim oAudio As New CAudio With {._Filename = sFolder & "cbr" & iRate & ".mp3"}
            Assert.Equal(CAudio.Enum_Type.Mpeg, oAudio._FileType)
            Assert.InRange(oAudio._Duration, 2900, 3200)
        Next
        ' The Xing header of a variable-bitrate file is found through hidden strings, so its length
        ' is taken as for a constant bitrate: only the type and a positive length are known.
        Ffmpeg("-f lavfi -i sine=frequency=440:duration=3 -ar 44100 -q:a 4 """ & sFolder & "vbr.mp3""")
        Dim oVbr As New CAudio With {._Filename = sFolder & "vbr.mp3"}
        Assert.Equal(CAudio.Enum_Type.Mpeg, oVbr._FileType)
        Assert.True(oVbr._Duration > 0)
    End Sub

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
        Assert.Equal(867, oLayer1._Duration)

        File.WriteAllBytes(sFolder & "reserved.mp3", Frames({&HFF, &HF9, &H90, 0}, 312, 100))
        Dim oReserved As New CAudio With {._Filename = sFolder & "reserved.mp3"}
        Assert.Equal(CAudio.Enum_Type.None, oReserved._FileType)
        Assert.Equal(0, oReserved._Duration)
    End Sub

    <Fact>
    Public Sub PopupMenuGivesBackTheClickedKey()
        Using oForm As New Windows.Forms.Form, oMenu As New ZenvaLio._Menu.CMenu
            oForm.Show()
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
            Assert.True(oMenu._Show(oForm, 10, 10))
            Assert.Equal("recent", oMenu._SelectedItem)
            Assert.Equal("file", oMenu._SelectedItem(1))
            Assert.True(oContext.MenuItems(0).MenuItems(0).Checked)
        End Using
    End Sub

    <Fact>
    Public Sub WindowEnumerationNeedsUser32()
        Using oWnd As New ZenvaLio._WndEnumerator.CWndEnumerator
            Assert.Empty(oWnd.GetTopLevelWindows())
            Assert.Empty(oWnd.GetChildWindows(IntPtr.Zero))
        End Using
    End Sub
End Class
