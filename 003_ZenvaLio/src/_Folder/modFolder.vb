' Folder helpers for checking, creating, deleting and listing folders, reading their timestamps,
' turning paths into UNC names and finding known system and tool folders. Calls that touch the
' file system can run on a worker thread that is joined with a timeout in milliseconds, so an
' unreachable share cannot stall the caller for longer than that. A timeout counts as a missing
' folder or an empty result, and a timeout of zero or less runs the work on the calling thread.
' Create, Delete and the List methods clear _Error._Exception first, and Create and Delete store
' any exception there, so callers should read it right after the call.
Namespace _Folder
Public Module modFolder

    ''' <summary>
    ''' Members of EnumFolder that have no Environment.SpecialFolder value use EF_MAX minus 1 to 9,
    ''' that is -1001 to -1009. These are negative, so they cannot clash with SpecialFolder values,
    ''' which are never negative.
    ''' </summary>
    Private Const EF_MAX As Integer = -1000

    ''' <summary>
    ''' This wait in milliseconds applies to the Exist, Delete, Create and DateTime overloads that
    ''' take no timeout; the List overloads default to 0, which blocks.
    ''' </summary>
    Private Const TimeoutDefault As Integer = 1500

#Region "Folder: Get names"

    ''' <summary>
    ''' Terminate with slash (i.e. "\")
    ''' </summary>
    Public Function _BackslashAdd(ByVal Folder As String) As String
        Return ZenvaLio._String._AddAtEnd(Folder, "\")
    End Function

    Public Function _BackslashDelete(ByVal Folder As String) As String
        Return ZenvaLio._String._Remove(_String.EnumStringRemove.End, Folder, "\")
    End Function

    Public Function _Exist(ByVal Folder As String) As Boolean
        Return _Exist(Folder, TimeoutDefault)
    End Function

    ''' <summary>
    ''' Tries three ways in order and stops at the first match. First, a case-insensitive compare of
    ''' both paths with a trailing backslash. Next, the same compare after mapped drives become UNC
    ''' names. Last, a probe file is written into Folder1 and looked for in Folder2, which catches
    ''' two routes to one folder that the texts cannot show.
    ''' </summary>
    Public Function _IsSame(ByVal Folder1 As String, ByVal Folder2 As String) As Boolean
        Dim _Return As Boolean
        Dim sFile As String
        If String.Compare(_BackslashAdd(Folder1), _BackslashAdd(Folder2), True) = 0 Then
            _Return = True
        Else
            If String.Compare(_ToUNC(_BackslashAdd(Folder1)), _ToUNC(_BackslashAdd(Folder2)), True) = 0 Then
                _Return = True
            Else
                'could be same since equals or equals through UNC
                sFile = "FT_" & ZenvaLio._Misc._Guid_Get() & ".txt"
                Try
                    If ZenvaLio._File._WriteText(_BackslashAdd(Folder1) & sFile, "1", True, Nothing) Then
                        If ZenvaLio._File._Exist(_BackslashAdd(Folder2) & sFile) Then
                            _Return = True
                        End If
                        Try
                            ' Delete errors are ignored, so a probe file can be left behind in
                            ' Folder1.
                            ZenvaLio._File._Delete(_BackslashAdd(Folder1) & sFile)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        sFile = Nothing
        Return _Return
    End Function

#Region "Folder: UNC"

    ''' <summary>
    ''' Only a path that starts with a drive letter, colon and backslash is changed. For "Z:\a\b"
    ''' the drive part "Z:\" is resolved and "a\b" is appended after a backslash; shorter or other
    ''' paths are returned as given. Folder must not be Nothing, since its Length is read outside
    ''' the Try.
    ''' </summary>
    Public Function _ToUNC(ByVal Folder As String) As String
        Dim sDrive As String
        Dim _Return As String = Folder
        If Not (Folder.Length < 3) Then
            If Folder.Substring(1, 2) = ":\" Then
                sDrive = Folder.Substring(0, 3)
                Try
                    _Return = _BackslashAdd(ZenvaLio._Drive._ToUNC(sDrive)) & Folder.Substring(3)
                Catch ex As Exception
                End Try
            End If
        End If
        Return _Return
    End Function

#End Region

#End Region

#Region "Folder: Exists"

    ''' <summary>
    ''' With a positive Timeout the check runs on a worker thread and the caller waits at most
    ''' Timeout milliseconds. If the worker has not finished by then, the result is False and the
    ''' worker is aborted.
    ''' </summary>
    Public Function _Exist(ByVal Folder As String, ByVal Timeout As Long) As Boolean
        Dim bExists As Boolean = True
        Dim _Thread As System.Threading.Thread = Nothing
        Dim bOk As Boolean
        If Timeout > 0 Then
            'Not-Blocking method
            _Thread = New Threading.Thread(Sub() Sub_Exist(Folder, bExists))
            _Thread.Start()
            ' CInt needs Timeout to fit in an Integer; otherwise an OverflowException is raised
            ' here.
            bOk = _Thread.Join(CInt(Timeout))
            If Not (bOk) Then
                bExists = False
                _Thread.Abort()
            End If
            _Thread = Nothing
        Else
            'Blocking method
            Sub_Exist(Folder, bExists)
        End If
        Return bExists
    End Function

    ''' <summary>
    ''' Any exception, such as one from an invalid path, is reported as not existing.
    ''' </summary>
    Private Sub Sub_Exist(ByVal Folder As String, ByRef bExists As Boolean)
        Try
            bExists = My.Computer.FileSystem.DirectoryExists(Folder)
        Catch ex As Exception
            bExists = False
        End Try
    End Sub

#End Region

#Region "Folder: Delete"

    Public Function _Delete(ByVal Folder As String) As Boolean
        Return _Delete(Folder, TimeoutDefault)
    End Function

    ''' <summary>
    ''' A folder that is absent, or whose existence check times out, counts as success and nothing
    ''' is deleted. Otherwise the folder is removed with all its contents; on failure the result is
    ''' False and the exception is kept in _Error._Exception.
    ''' </summary>
    Public Function _Delete(ByVal Folder As String, ByVal TimeOut As Long) As Boolean
        Dim bOk As Boolean = True
        If _Exist(Folder, TimeOut) Then
            bOk = False
            _Error._Exception = Nothing
            Try
                My.Computer.FileSystem.DeleteDirectory(Folder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                bOk = True
            Catch ex As Exception
                _Error._Exception = ex
                bOk = False
            End Try
        End If
        Return bOk
    End Function

#End Region

#Region "Folder: DateTime"

    Public Enum EnumFolderDateTime As Integer
        CreationTime = 0        'Datetime: A System.DateTime structure set to the creation date and time for the specified file or directory. This value is expressed in local time.
        LastWriteTime = 1       'Datetime: A System.DateTime structure set to the date and time the specified file or directory was last written to. This value is expressed in local time.
        LastAccessTime = 2      'Datetime: A System.DateTime structure set to the date and time the specified file or directory was last accessed. This value is expressed in local time.
        CreationTimeUTC = 3     'Datetime: A System.DateTime structure set to the creation date and time for the specified file or directory. This value is expressed in UTC time.
        LastWriteTimeUTC = 4    'Datetime: A System.DateTime structure set to the date and time the specified file or directory was last written to. This value is expressed in UTC time.
        LastAccessTimeUTC = 5   'Datetime: A System.DateTime structure set to the date and time the specified file or directory was last accessed. This value is expressed in UTC time.
    End Enum

    ''' <summary>
    ''' Retrieves DateTime of last modify
    ''' </summary>
    ''' <returns>String in format "YYYYMMDD HHNNSS"</returns>
    Public Function _DateTime(ByVal Folder As String) As String
        Return _DateTime(Folder, EnumFolderDateTime.LastWriteTimeUTC, TimeoutDefault)
    End Function
    Public Function _DateTime(ByVal Folder As String, ByVal TimeOut As Long) As String
        Return _DateTime(Folder, EnumFolderDateTime.LastWriteTimeUTC, TimeOut)
    End Function
    ''' <summary>
    ''' Retrieves DateTime of the requested type
    ''' </summary>
    ''' <returns>String in format "YYYYMMDD HHNNSS"</returns>
    Public Function _DateTime(ByVal Folder As String, ByVal Type As EnumFolderDateTime) As String
        Return _DateTime(Folder, Type, TimeoutDefault)
    End Function

    ''' <summary>
    ''' Returns an empty string when the folder is missing or its check times out. dDateTime only
    ''' receives the value from the worker and is not passed back to the caller.
    ''' </summary>
    Public Function _DateTime(ByVal Folder As String, ByVal Type As EnumFolderDateTime, ByVal TimeOut As Long) As String
        Dim sDateTime As String = ""
        Dim dDateTime As DateTime 'in UTC mode
        If _Exist(Folder, TimeOut) Then
            sDateTime = _Execute_DateTime(Folder, Type, dDateTime, TimeOut)
        End If
        dDateTime = Nothing
        Return sDateTime
    End Function

    ''' <summary>
    ''' The DateTime travels back through a one-element list because a ByRef parameter such as
    ''' dDateTime cannot be used inside a lambda. The worker writes element 0, and the caller copies
    ''' it into dDateTime after the join.
    ''' </summary>
    Private Function _Execute_DateTime(ByVal Folder As String, ByVal Type As EnumFolderDateTime, ByRef dDateTime As DateTime, ByVal TimeOut As Long) As String
        Dim _Thread As System.Threading.Thread = Nothing
        Dim oList As New List(Of DateTime)(New DateTime() {dDateTime})
        Dim bOk As Boolean
        Dim sDateTime As String = ""
        If TimeOut > 0 Then
            'NotBlocking solution
            _Thread = New Threading.Thread(Sub() Sub_DateTime(Folder, Type, oList, sDateTime))
            _Thread.Start()
            'Waiting for results
            bOk = _Thread.Join(CInt(TimeOut))
            ' On timeout both results are reset, so the caller sees an empty string and the
            ' default DateTime.
            If Not (bOk) Then
                sDateTime = ""
                oList(0) = Nothing
                _Thread.Abort()
            End If
            _Thread = Nothing
        Else
            'Blocking solution
            Sub_DateTime(Folder, Type, oList, sDateTime)
        End If

        'Save to return
        dDateTime = oList(0)

        'Return
        _Execute_DateTime = sDateTime

        'Clear
        oList.Clear()
        oList = Nothing
        sDateTime = Nothing
    End Function

    ''' <summary>
    ''' Reads one timestamp of Folder. The Utc members give UTC and the others give local time, so
    ''' the returned string carries no zone and means whatever Type asked for.
    ''' </summary>
    Private Sub Sub_DateTime(ByVal Folder As String, ByVal Type As EnumFolderDateTime, ByRef oList As List(Of DateTime), ByRef sDateTime As String)
        Dim _Builder As New Text.StringBuilder 'DateTime format
        Dim dDateTime As DateTime = DateTime.MinValue 'in UTC mode
        Try
            'execute
            Select Case Type
                Case EnumFolderDateTime.CreationTime
                    dDateTime = System.IO.Directory.GetCreationTime(Folder)
                Case EnumFolderDateTime.LastWriteTime
                    dDateTime = System.IO.Directory.GetLastWriteTime(Folder)
                Case EnumFolderDateTime.LastAccessTime
                    dDateTime = System.IO.Directory.GetLastAccessTime(Folder)
                Case EnumFolderDateTime.CreationTimeUTC
                    dDateTime = System.IO.Directory.GetCreationTimeUtc(Folder)
                Case EnumFolderDateTime.LastWriteTimeUTC
                    dDateTime = System.IO.Directory.GetLastWriteTimeUtc(Folder)
                Case EnumFolderDateTime.LastAccessTimeUTC
                    dDateTime = System.IO.Directory.GetLastAccessTimeUtc(Folder)
            End Select
            'save to return
            oList(0) = dDateTime
            ' Builds eight digits of year, month and day, a space, then six digits of 24-hour
            ' hours, minutes and seconds. An exception before this point leaves the builder empty,
            ' so the result is an empty string.
            _Builder.AppendFormat("{0} {1}", _
                                  dDateTime.ToString("yyyyMMdd"), _
                                  dDateTime.ToString("HHmmss"))
        Catch ex As Exception
        End Try
        'Return
        sDateTime = _Builder.ToString

        'Clear
        dDateTime = DateTime.MinValue
        _Builder.Clear()
        _Builder = Nothing
    End Sub

#End Region

#Region "Folder: Get names"

#Region "Folder: Names by Enumerator"

    ''' <summary>
    ''' Members equal to an Environment.SpecialFolder value are passed straight to
    ''' Environment.GetFolderPath by _Name, while the negative members have their own cases there.
    ''' Every value must stay distinct, or the Select Case in _Name cannot reach the right branch.
    ''' </summary>
    Public Enum EnumFolder As Integer
        _ApplicationDataUser = Environment.SpecialFolder.ApplicationData
        _ApplicationDataAllUser = Environment.SpecialFolder.CommonApplicationData
        _ApplicationDataLocal = Environment.SpecialFolder.LocalApplicationData
        _Application = EF_MAX - 1
        _CommonDocuments = Environment.SpecialFolder.CommonDocuments
        _CommonMusic = Environment.SpecialFolder.CommonMusic
        _CommonPictures = Environment.SpecialFolder.CommonPictures
        _CommonVideos = Environment.SpecialFolder.CommonVideos
        _DesktopUser = Environment.SpecialFolder.Desktop
        _DesktopDirectoryUser = Environment.SpecialFolder.DesktopDirectory
        _FFMpeg = EF_MAX - 6
        _Mediainfo = EF_MAX - 5
        _MEncoder = EF_MAX - 7
        _MyComputer = Environment.SpecialFolder.MyComputer
        _MyDocuments = Environment.SpecialFolder.MyDocuments
        _MyMusic = Environment.SpecialFolder.MyMusic
        _MyPictures = Environment.SpecialFolder.MyPictures
        _MyVideos = Environment.SpecialFolder.MyVideos
        _ProgramFiles = Environment.SpecialFolder.ProgramFiles
        _ProgramFilesX86 = Environment.SpecialFolder.ProgramFilesX86
        _ProgramFilesCommon = Environment.SpecialFolder.CommonProgramFiles
        _ProgramFilesCommonX86 = Environment.SpecialFolder.CommonProgramFilesX86

        _ProgramsUser = Environment.SpecialFolder.Programs
        _StartupUser = Environment.SpecialFolder.Startup
        _System = Environment.SpecialFolder.System
        _SystemX86 = Environment.SpecialFolder.SystemX86
        _Temporary = EF_MAX - 4
        _TemporaryWeldaRix = EF_MAX - 2
        _Windows = EF_MAX - 3
        TVM_Shared = EF_MAX - 8
        TVM = EF_MAX - 9
    End Enum

#End Region

    ''' <summary>
    ''' Every result, including the empty string left when an exception is caught, passes through
    ''' _BackslashAdd. That is why other cases can append a subfolder name straight after a call to
    ''' _Name.
    ''' </summary>
    Public Function _Name(ByVal Type As EnumFolder) As String
        Dim _Return As String
        Dim sPath As String = ""
        Try
            Select Case Type
                Case EnumFolder._Application
                    sPath = AppDomain.CurrentDomain.BaseDirectory
                Case EnumFolder._FFMpeg
                    sPath = GetFfmpegInstallationPath()
                Case EnumFolder._MEncoder
                    ' With a debugger attached, a fixed path is used without checking. Otherwise
                    ' MENCODER.EXE is looked for in a shared subfolder of Common Program Files,
                    ' then in the same subfolder of its x86 variant, and the executable's own
                    ' folder is the fallback.
                    If Debugger.IsAttached Then
                        sPath = "S:\SOURCEVB.NET\Library\DLL External\Convert\"
                    Else
                        sPath = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommon) & "WeldaRixShared")
                        If False = ZenvaLio._File._Exist(sPath & "MENCODER.EXE") Then
                            sPath = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommonX86) & "WeldaRixShared")
                            If False = ZenvaLio._File._Exist(sPath & "MENCODER.EXE") Then
                                sPath = ZenvaLio._File._GetFolder(Application.ExecutablePath)
                            End If
                        End If
                    End If
                Case EnumFolder._Mediainfo
                    ' Same search as _MEncoder, but for MEDIAINFO.EXE.
                    If Debugger.IsAttached Then
                        sPath = "S:\SOURCEVB.NET\Library\DLL External\Mediainfo\"
                    Else
                        sPath = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommon) & "WeldaRixShared")
                        If False = ZenvaLio._File._Exist(sPath & "MEDIAINFO.EXE") Then
                            sPath = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommonX86) & "WeldaRixShared")
                            If False = ZenvaLio._File._Exist(sPath & "MEDIAINFO.EXE") Then
                                sPath = ZenvaLio._File._GetFolder(Application.ExecutablePath)
                            End If
                        End If
                    End If
                Case EnumFolder._Temporary
                    sPath = System.IO.Path.GetTempPath
                Case EnumFolder._TemporaryWeldaRix
                    sPath = _BackslashAdd(System.IO.Path.GetTempPath) & "WeldaRix"
                Case EnumFolder._Windows
                    ' Read from the windir environment variable rather than from a special folder.
                    sPath = Environment.GetEnvironmentVariable("windir")
                Case EnumFolder.TVM_Shared
                    sPath = _Name(EnumFolder._ProgramFilesCommon) & "WeldaRixShared"
                Case EnumFolder.TVM
                    sPath = GetWelsaLioRootFolder()
                Case Else
                    ' Case Else relies on every remaining member being a SpecialFolder value.
                    ' GetFolderPath returns an empty string for folders that do not exist on the
                    ' machine.
                    sPath = Environment.GetFolderPath(Type)
            End Select
        Catch ex As Exception
        End Try
        _Return = _BackslashAdd(sPath)
        sPath = Nothing
        Return _Return
    End Function

    ''' <summary>
    ''' Builds the root folder on the system drive: a SystemDrive of "D:" gives "D:" followed by the
    ''' separator and the folder name. An unset or blank variable falls back to "C:".
    ''' </summary>
    Friend Function GetWelsaLioRootFolder() As String
        Dim sysDrive As String = Environment.GetEnvironmentVariable("SystemDrive")
        If String.IsNullOrWhiteSpace(sysDrive) Then
            sysDrive = "C:"
        End If
        Return sysDrive & IO.Path.DirectorySeparatorChar & "WeldaRix"
    End Function

    ''' <summary>
    ''' Returns the first folder that holds FFMPEG.EXE, searching in this order: the fixed path when
    ''' a debugger is attached, the shared subfolder of Common Program Files, the same subfolder of
    ''' its x86 variant, then lib under the root folder. The executable's folder is returned last
    ''' without a check. Unlike _MEncoder, the debug path is used only if the file is actually
    ''' there.
    ''' </summary>
    Private Function GetFfmpegInstallationPath() As String
        If Debugger.IsAttached Then
            Dim FfmpegFolderPath = "S:\SOURCEVB.NET\Library\DLL External\Convert\"
            If (ZenvaLio._File._Exist(IO.Path.Combine(FfmpegFolderPath, "FFMPEG.EXE"))) Then
                Return FfmpegFolderPath
            End If
        End If
        Dim folderPath As String = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommon) & "WeldaRixShared")
        If (ZenvaLio._File._Exist(IO.Path.Combine(folderPath, "FFMPEG.EXE"))) Then
            Return folderPath
        End If
        folderPath = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommonX86) & "WeldaRixShared")
        If (ZenvaLio._File._Exist(IO.Path.Combine(folderPath, "FFMPEG.EXE"))) Then
            Return folderPath
        End If
        'standard welsalio installer.
        folderPath = _BackslashAdd(IO.Path.Combine(GetWelsaLioRootFolder(), "lib\"))
        If (ZenvaLio._File._Exist(IO.Path.Combine(folderPath, "FFMPEG.EXE"))) Then
            Return folderPath
        End If
        'probably folder near the executable
        folderPath = ZenvaLio._File._GetFolder(Application.ExecutablePath)
        Return folderPath

    End Function

#End Region

#Region "Folder: List"

    Public Sub _List(ByVal Folder As String, ByRef vArray() As String)
        _List(Folder, vArray, 0)
    End Sub

    ''' <summary>
    ''' vArray is always reset to an empty array first, so it is never Nothing on return. It stays
    ''' empty for an empty Folder, no subfolders, an error or a timeout.
    ''' </summary>
    Public Sub _List(ByVal Folder As String, ByRef vArray() As String, ByVal TimeOut As Long)
        Dim _Thread As System.Threading.Thread = Nothing
        Dim oList As New List(Of String)
        Dim bOk As Boolean
        vArray = Nothing
        vArray = Nothing
        vArray = New String() {}
        _Error._Exception = Nothing
        If Not (String.IsNullOrEmpty(Folder)) Then
            If TimeOut > 0 Then
                'Non blocking solution
                Dim oWorkList As List(Of String) = oList
                _Thread = New Threading.Thread(Sub() Sub_List(Folder, oWorkList))
                _Thread.Start()
                'Waiting for results
                bOk = _Thread.Join(CInt(TimeOut))
                If Not (bOk) Then
                    ' A timeout discards any partial results, so the caller gets either everything
                    ' or nothing. The worker keeps adding to its own list while it stops.
                    oList = New List(Of String)
                    _Thread.Abort()
                End If
                _Thread = Nothing
            Else
                'Blocking solution
                Sub_List(Folder, oList)
            End If
            If oList.Count > 0 Then
                vArray = oList.ToArray
            End If
        End If
        oList.Clear()
        oList = Nothing
    End Sub

    ''' <summary>
    ''' Lists only the direct subfolders, as full paths. Any exception, such as access denied,
    ''' leaves the list unchanged.
    ''' </summary>
    Private Sub Sub_List(ByVal Folder As String, ByRef oList As System.Collections.Generic.List(Of String))
        Dim vArray() As String = New String() {}
        Try
            vArray = IO.Directory.GetDirectories(Folder)
            oList.AddRange(vArray)
        Catch ex As Exception
        End Try
        vArray = Nothing
    End Sub

    Public Sub _ListWithSubFolder(ByVal Folder As String, ByRef vArray() As String)
        _ListWithSubFolder(Folder, vArray, 0)
    End Sub

    ''' <summary>
    ''' Same contract as _List, but the result holds every folder below Folder, not only its direct
    ''' children.
    ''' </summary>
    Public Sub _ListWithSubFolder(ByVal Folder As String, ByRef vArray() As String, ByVal TimeOut As Long)
        Dim _Thread As System.Threading.Thread = Nothing
        Dim oList As New List(Of String)
        Dim bOk As Boolean
        vArray = Nothing
        vArray = Nothing
        vArray = New String() {}
        _Error._Exception = Nothing
        If Not (String.IsNullOrEmpty(Folder)) Then
            If TimeOut > 0 Then
                'Non blocking solution
                Dim oWorkList As List(Of String) = oList
                _Thread = New Threading.Thread(Sub() Sub_ListWithSubFolder(Folder, oWorkList))
                _Thread.Start()
                'Waiting for results
                bOk = _Thread.Join(CInt(TimeOut))
                If Not (bOk) Then
                    ' The worker keeps adding to its own list while it stops.
                    oList = New List(Of String)
                    _Thread.Abort()
                End If
                _Thread = Nothing
            Else
                'Blocking solution
                Sub_ListWithSubFolder(Folder, oList)
            End If
            If oList.Count > 0 Then
                vArray = oList.ToArray
            End If
        End If
        oList.Clear()
        oList = Nothing
    End Sub

    ''' <summary>
    ''' Adds all children of a folder before descending into each in turn: for a root holding A and
    ''' B, where A holds A1, the list reads A, B, A1. Each recursive call has its own Try, so an
    ''' unreadable subfolder drops only its own branch and the loop goes on with its siblings.
    ''' </summary>
    Private Sub Sub_ListWithSubFolder(ByVal Folder As String, ByRef oList As System.Collections.Generic.List(Of String))
        Dim vArray() As String = New String() {}
        Dim i As Integer
        Try
            vArray = IO.Directory.GetDirectories(Folder)
            oList.AddRange(vArray)
            For i = 0 To vArray.Length - 1
                Sub_ListWithSubFolder(vArray(i), oList)
            Next i
        Catch ex As Exception
        End Try
        vArray = Nothing
    End Sub

#End Region

#Region "Folder: Create"

    Public Function _Create(ByVal Folder As String) As Boolean
        Return _Create(Folder, TimeoutDefault)
    End Function

    ''' <summary>
    ''' An existing folder returns True without touching _Error._Exception. If the first check times
    ''' out, the folder is treated as missing and creation is attempted.
    ''' </summary>
    Public Function _Create(ByVal Folder As String, ByVal TimeOut As Long) As Boolean
        Dim bOk As Boolean = True
        If Not (_Exist(Folder, TimeOut)) Then
            _Error._Exception = Nothing
            Try
                ' CreateDirectory also creates any missing parent folders.
                My.Computer.FileSystem.CreateDirectory(Folder)
                ' Success is confirmed by a fresh check that uses TimeoutDefault, not the caller's
                ' TimeOut.
                bOk = _Exist(Folder)
            Catch ex As Exception
                _Error._Exception = ex
                bOk = False
            End Try
        End If
        Return bOk
    End Function

#End Region

#Region "Folder: Invalid Chars"

    ''' <summary>
    ''' With bAll False, control characters below code 32 are dropped, leaving only the printable
    ''' invalid characters; with True, every character from GetInvalidPathChars is returned.
    ''' </summary>
    Public Function _GetInvalidChars(ByVal bAll As Boolean) As Char()
        Dim vList As New List(Of Char)
        Dim i As Integer
        'add invalid path
        vList.AddRange(System.IO.Path.GetInvalidPathChars)
        If bAll = False Then
            ' Walks backwards so that RemoveAt does not shift the items still to be checked.
            For i = vList.Count - 1 To 0 Step -1
                If Asc(vList(i)) < 32 Then
                    vList.RemoveAt(i)
                End If
            Next i
        End If
        'convert to array
        _GetInvalidChars = vList.ToArray
        'clear
        vList.Clear()
        vList = Nothing
    End Function

#End Region

End Module
End Namespace
