Imports ZenvaLio._File

Namespace _Config

Public Partial Class CConfig : Implements IDisposable

#Region "- Construktor -"

    ''' <summary>
    ''' Defaults to file-system watching with a timer interval of 0. Watching stays off until
    ''' _CheckFileChanged is set.
    ''' </summary>
    Public Sub New()

        Me._Execute_New(CFileWatcher.EnumMode.FileSystem, 0)

    End Sub

    Public Sub New(ByVal CheckFileMode As CFileWatcher.EnumMode, Optional ByVal iTimerInterval As Int64 = 1000)

        Me._Execute_New(CheckFileMode, iTimerInterval)

    End Sub

    ''' <summary>
    ''' Here we check the file changes ONLY if the file was loaded using _LoadFile(); However, if we create new 
    ''' filename and the file not exists, we will not monitored until the user load the file. For changing the 
    ''' FileName property, we always need to close (Reset) the file change monitoring.
    ''' </summary>
    Private Sub _Execute_New(ByVal CheckFileMode As CFileWatcher.EnumMode, ByVal iTimerInterval As Int64)

        stPrivate.FileType = EnumFileType.Xml
        stPrivate.Delimiter = vbTab

        oFile = New CConfig_XML

        stPrivate.CheckFileMode = CheckFileMode
        stPrivate.CheckFileInterval = iTimerInterval

        stPrivate.oEncoding = System.Text.Encoding.UTF8
        stPrivate.Filename = ""
        stPrivate.WhenWrite = EnumWhenWriteMode.WriteImmediately

        ' Touches only the cached positions, so it does not need the header list.
        Me._InitFileData(EnumInitFileData.HeaderAndDetail)

        'Guard
        Try
            ' The list must exist before any read, write or load, because those methods index it
            ' without checking for Nothing.
            stPrivate.vHeader = New List(Of InterfaceConfig.C_Header)
        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
End Namespace
