Imports ZenvaLio._Config

''' <summary>
''' Tests of CConfig across its INI, XML and CSV back ends. Each test writes input into a fresh
''' folder, opens it, reads, writes, and reopens it with a new instance to check what was persisted.
''' Further tests cover XML passed as text instead of a path, repeated sections chosen with
''' _HeaderSelect, reloading after another writer changes a watched file, and message translation
''' with user overrides.
''' </summary>
Public Class ConfigTests
    ''' <summary>
    ''' _FileType must be set first, because the _FileName setter skips loading when no parser
    ''' exists yet.
    ''' </summary>
    Private Shared Function Open(ByVal FileType As CConfig.EnumFileType, ByVal FileName As String) As CConfig
        Dim oCfg As New CConfig With {._FileType = FileType}
        oCfg._FileName = FileName
        Return oCfg
    End Function

    <Theory>
    <InlineData(CConfig.EnumFileType.Windows, "app.ini")>
    <InlineData(CConfig.EnumFileType.Xml, "app.xml")>
    Public Sub ReadWriteAndDeleteThroughEachBackEnd(ByVal FileType As CConfig.EnumFileType, ByVal Name As String)
        Dim sFile = NewFolder() & Name
        If FileType = CConfig.EnumFileType.Windows Then
            File.WriteAllText(sFile, "[Main]" & vbLf & "Name=Radio" & vbLf & "Port=29008" & vbLf & vbLf & "[Other]" & vbLf & "Key=1" & vbLf)
        Else
            File.WriteAllText(sFile, "<Settings><Main><Name>Radio</Name><Port>29008</Port></Main><Other><Key>1</Key></Other></Settings>")
        End If
        Dim oCfg = Open(FileType, sFile)
        ' Lookups ignore case, so "main" and "name" find [Main] Name.
        Assert.Equal("Radio", oCfg._Read("main", "name"))
        Assert.Equal("none", oCfg._Read("Main", "Missing", "none"))
        ' An integer picks a section by zero-based position: 1 is [Other], and 5 does not exist,
        ' so the default is returned.
        Assert.Equal("1", oCfg._Read(1, "Key"))
        Assert.Equal("x", oCfg._Read(5, "Key", "x"))
        Assert.Equal({"Main", "Other"}, oCfg._ReadHeaders())
        Assert.Equal(2, oCfg._MaxHeaders())
        Dim vValues As String() = Nothing
        ' Detail names come back upper-cased while values keep their case, and the values array is
        ' filled through the ByRef argument.
        Assert.Equal({"NAME", "PORT"}, oCfg._ReadDetails("Main", vValues))
        Assert.Equal({"Radio", "29008"}, vValues)

        Assert.True(oCfg._Write("Main", "Name", "TV"))
        Assert.True(oCfg._Write("Main", "Added", "yes"))
        Assert.True(oCfg._Write("New", "Key", "2"))
        ' The reread below expects an empty string for this key.
        Assert.True(oCfg._Write("Main", "Port", ""))
        Assert.True(oCfg._DeleteDetail("Other", "Key"))
        Assert.True(oCfg._DeleteHeader("Other"))
        oCfg.Dispose()

        ' A second instance on the same file shows what the writes persisted.
        Dim oRead = Open(FileType, sFile)
        Assert.Equal({"Main", "New"}, oRead._ReadHeaders())
        Assert.Equal("TV", oRead._Read("Main", "Name"))
        Assert.Equal("yes", oRead._Read("Main", "Added"))
        Assert.Equal("", oRead._Read("Main", "Port"))
        Assert.Equal("2", oRead._Read("New", "Key"))
        Assert.True(oRead._ClearAll())
        ' After _ClearAll, a fresh open finds no sections.
        Assert.Equal(0, Open(FileType, sFile)._MaxHeaders())
    End Sub

    <Fact>
    Public Sub XmlWithoutWrapperAndWithAttributes()
        Dim sFolder = NewFolder()
        ' The root element holds the section directly, with no wrapper element, and App is read as
        ' the section.
        File.WriteAllText(sFolder & "single.xml", "<App><Key>1</Key></App>")
        Dim oCfg = Open(CConfig.EnumFileType.Xml, sFolder & "single.xml")
        Assert.Equal("1", oCfg._Read("App", "Key"))
        Assert.True(oCfg._Write("App", "Key", "2"))
        Assert.Equal("2", Open(CConfig.EnumFileType.Xml, sFolder & "single.xml")._Read("App", "Key"))
        Assert.True(oCfg._DeleteHeader("App"))
        Assert.Equal(0, Open(CConfig.EnumFileType.Xml, sFolder & "single.xml")._MaxHeaders())

        ' This text does not start with "\\", the separator or "X:\" ("Ap" is not ":\"), so the
        ' setter parses it as XML instead of opening a file.
        Dim oText = Open(CConfig.EnumFileType.Xml, "<App><Key>1</Key></App>")
        Assert.Equal("1", oText._Read("App", "Key"))
        Assert.True(oText._ClearAll())
        Assert.Equal(0, oText._MaxHeaders())

        ' A section can also be an element with a name attribute, with the attributes of its child
        ' element as keys.
        File.WriteAllText(sFolder & "attr.xml", "<Root><S name=""App""><I K1=""a"" K2=""b""/></S></Root>")
        Dim oAttr = Open(CConfig.EnumFileType.Xml, sFolder & "attr.xml")
        Assert.Equal("a", oAttr._Read("App", "K1"))
        Assert.Equal("b", oAttr._Read("App", "K2"))
    End Sub

    <Fact>
    Public Sub XmlTextInsteadOfAFileName()
        Dim oCfg = Open(CConfig.EnumFileType.Xml, "<Settings><A><K>v</K></A></Settings>")
        Assert.Equal("v", oCfg._Read("A", "K"))
        Assert.True(oCfg._Write("B", "K", "w"))
        ' For XML text, writes go back into _FileName, which then holds the updated XML.
        Assert.Contains("<B>", oCfg._FileName)
        ' A key that is not a valid XML element name makes the write fail and leaves the text
        ' unchanged.
        Assert.False(oCfg._Write("C", "not a name", "x"))
        Assert.Contains("<B>", oCfg._FileName)
        Assert.Equal("w", Open(CConfig.EnumFileType.Xml, oCfg._FileName)._Read("B", "K"))
    End Sub

    <Fact>
    Public Sub CsvRowsTakeTheirColumnsFromTheSchema()
        Dim sFolder = NewFolder()
        File.WriteAllText(sFolder & "Schema.ini", "[data.csv]" & vbLf & "Format=Delimited(;)" & vbLf & "Col1=Name Text" & vbLf & "Col2=Level Long" & vbLf)
        File.WriteAllText(sFolder & "data.csv", "Alpha;1" & vbLf & "Beta;2" & vbLf)
        ' _FileType comes before _Delimiter in the initializer because the _Delimiter setter
        ' passes the value to the parser created by _FileType.
        Dim oCfg As New CConfig With {._FileType = CConfig.EnumFileType.CSVWithSchema, ._Delimiter = ";"}
        oCfg._FileName = sFolder & "data.csv"
        ' The Schema.ini section for data.csv names the columns: rows become sections Row1, Row2
        ' and so on, keyed by column name.
        Assert.Equal({"Row1", "Row2"}, oCfg._ReadHeaders())
        Assert.Equal("Beta", oCfg._Read("Row2", "Name"))
        Assert.Equal("1", oCfg._Read(0, "Level"))
        Assert.True(oCfg._Write("Row3", "Level", "3"))
        ' The new Row3 is appended with its unset Name column empty, giving ";3".
        Assert.Equal({"Alpha;1", "Beta;2", ";3"}, File.ReadAllLines(sFolder & "data.csv"))
    End Sub

    <Fact>
    Public Sub HeaderSelectReachesARepeatedSection()
        Dim sFile = NewFolder() & "rep.ini"
        ' [A] appears twice, and the loader keeps the two as separate headers at positions 0 and
        ' 2.
        File.WriteAllText(sFile, "[A]" & vbLf & "k=first" & vbLf & "[B]" & vbLf & "x=1" & vbLf & "[A]" & vbLf & "k=second" & vbLf)
        Dim oCfg = Open(CConfig.EnumFileType.Windows, sFile)
        Assert.Equal("first", oCfg._Read("A", "k"))
        ' Selecting position 2 makes "A" resolve to the second [A].
        oCfg._HeaderSelect(2)
        Assert.Equal("second", oCfg._Read("A", "k"))
        ' Selecting "B" by name leaves the second [A] in effect, and an empty name returns lookups
        ' to the first.
        oCfg._HeaderSelect("B")
        Assert.Equal("second", oCfg._Read("A", "k"))
        oCfg._HeaderSelect("")
        Assert.Equal("first", oCfg._Read("A", "k"))
    End Sub

    <Fact>
    Public Sub AnotherWriterChangesTheFile()
        Dim sFile = NewFolder() & "watch.ini"
        File.WriteAllText(sFile, "[A]" & vbLf & "k=1" & vbLf)
        ' Timer mode polls every 100 ms; setting _CheckFileChanged below creates the watcher for
        ' the current file name.
        Dim oCfg As New CConfig(ZenvaLio._File.CFileWatcher.EnumMode.Timer, 100) With {._FileType = CConfig.EnumFileType.Windows}
        oCfg._FileName = sFile
        Dim iEvents As Integer
        AddHandler oCfg._evFileChanged, Sub(t) Threading.Interlocked.Increment(iEvents)
        oCfg._CheckFileChanged = True
        Assert.Equal("1", oCfg._Read("A", "k"))
        ' The pause separates the rewrite from the file's original write.
        Threading.Thread.Sleep(1500)
        File.WriteAllText(sFile, "[A]" & vbLf & "k=22" & vbLf)
        Assert.True(WaitFor(Function() iEvents > 0, 5000))
        Assert.True(oCfg._Write("A", "n", "7"))
        ' The write after the change event still reads "22", so the new content was loaded and not
        ' overwritten with the old data.
        Assert.Equal("22", oCfg._Read("A", "k"))
        oCfg.Dispose()
    End Sub

    <Fact>
    Public Sub MessagesAreTranslatedWithUserOverrides()
        Dim sFolder = NewFolder()
        File.WriteAllText(sFolder & "lang.xml", "<Settings><M1><Msg>Hello</Msg><Translate>Hallo</Translate></M1><M2><Msg>Bye</Msg><Translate>Tschuess</Translate></M2></Settings>")
        File.WriteAllText(sFolder & "user.xml", "<Settings><U1><Msg>hello</Msg><Translate>Servus</Translate></U1></Settings>")
        ' Matching ignores case, and entries in the user file take precedence over lang.xml.
        Dim oMsg As New ZenvaLio._Message.CMsg With {._Filename = sFolder & "lang.xml", ._FilenameUser = sFolder & "user.xml", ._CheckFileChanged = True}
        Assert.Equal("Servus", oMsg._Translate("HELLO"))
        Assert.Equal("Tschuess", oMsg._Translate("bye"))
        ' Text with no entry is returned unchanged.
        Assert.Equal("Unknown", oMsg._Translate("Unknown"))
        Threading.Thread.Sleep(1500)
        File.WriteAllText(sFolder & "lang.xml", "<Settings><M1><Msg>Bye</Msg><Translate>Ciao</Translate></M1></Settings>")
        ' With _CheckFileChanged set, the rewritten lang.xml is picked up within the wait.
        Assert.True(WaitFor(Function() oMsg._Translate("Bye") = "Ciao", 6000))
        oMsg.Dispose()
    End Sub
End Class
