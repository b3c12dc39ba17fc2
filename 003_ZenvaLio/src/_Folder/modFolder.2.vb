' Resolves, inspects, lists, creates and deletes file-system folders, and guards slow file-system
' calls with a timeout. Most public entry points have overloads that default the timeout to 1500
' ms, except the listing routines, which default to 0 and so run inline. A timed call starts a
' worker thread on a private wrapper and joins it for the timeout. If the thread is still running
' when the timeout ends, the call aborts it and returns a neutral result. Results come back from
' the thread through captured locals or a one-element list. Creation and deletion failures are
' stored in the shared _Exception instead of being thrown.
Imports System
Imports System.IO
Imports System.Management
Imports System.Text
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports ZenvaLio._Error.modError
Imports ZenvaLio._Misc.modMiscellaneous
Imports ZenvaLio._String.modString

Namespace _Folder
    Public Module modFolder

        ''' <summary>
        ''' Folder kinds accepted by _Name. Members equal to an Environment.SpecialFolder value are
        ''' passed straight to Environment.GetFolderPath. The custom members use negative values so
        ''' they cannot clash with SpecialFolder, which is non-negative. For example, _FFMpeg is
        ''' -1006, _Mediainfo is -1005 and _MEncoder is -1007.
        ''' </summary>
        Enum EnumFolder
            _ApplicationDataUser = Environment.SpecialFolder.ApplicationData
            _ApplicationDataAllUser = Environment.SpecialFolder.CommonApplicationData
            _ApplicationDataLocal = Environment.SpecialFolder.LocalApplicationData
            _Application = -1000 - 1
            _CommonDocuments = Environment.SpecialFolder.CommonDocuments
            _CommonMusic = Environment.SpecialFolder.CommonMusic
            _CommonPictures = Environment.SpecialFolder.CommonPictures
            _CommonVideos = Environment.SpecialFolder.CommonVideos
            _DesktopUser = Environment.SpecialFolder.Desktop
            _DesktopDirectoryUser = Environment.SpecialFolder.DesktopDirectory
            _FFMpeg = -1000 - 6
            _Mediainfo = _FFMpeg + 1
            _MEncoder = _FFMpeg - 1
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
            _Temporary = -1000 - 4
            _TemporaryBitOnLive = -1000 - 2
            _Windows = -1000 - 3
        End Enum

        ''' <summary>
        ''' Selects which directory timestamp _DateTime reads, either in local time or in UTC.
        ''' </summary>
        Enum EnumFolderDateTime
            CreationTime
            LastWriteTime
            LastAccessTime
            CreationTimeUTC
            LastWriteTimeUTC
            LastAccessTimeUTC
        End Enum

        ''' <summary>
        ''' Used throughout the module, so paths can be joined by plain concatenation, as in _Name
        ''' and _IsSame.
        ''' </summary>
        Function _BackslashAdd(ByVal Folder As String) As String
            ' Ordnern mit abschliessendem Backslash versehen, falls fehlt
            Return _AddAtEnd(Folder, "\")
        End Function

        ''' <summary>
        ''' Delegates to the string module's end-trimming routine with a backslash as the character
        ''' to strip.
        ''' </summary>
        Function _BackslashDelete(ByVal Folder As String) As String
            ' Ordnern abschliessende Backslashes entfernen
            Return _Remove(EnumStringRemove.End, Folder, "\")
        End Function

        ''' <summary>
        ''' Uses the default 1500 ms guard, so an unreachable network path yields False instead of
        ''' blocking the caller.
        ''' </summary>
        Function _Exist(ByVal Folder As String) As Boolean
            ' Verzeichnis vorhanden?
            Return _Exist(Folder, 1500)
        End Function

        ''' <summary>
        ''' Decides identity in three stages of increasing cost. First the paths are compared
        ''' case-insensitively with a trailing backslash, so "C:\Data" and "c:\data\" match. Then
        ''' the drive-letter forms are compared after conversion to UNC. Last, a GUID-named temp
        ''' file is written into Folder1 and looked for in Folder2. Any exception leaves the result
        ''' False.
        ''' </summary>
        Function _IsSame(ByVal Folder1 As String, ByVal Folder2 As String) As Boolean
            ' Sind Ordner identisch?

            Dim bResult As Boolean, sTestFile As String


            If String.Compare(_BackslashAdd(Folder1), _BackslashAdd(Folder2), True) = 0 Then
                bResult = True
            ElseIf String.Compare(_ToUNC(_BackslashAdd(Folder1)), _ToUNC(_BackslashAdd(Folder2)), True) = 0 Then
                bResult = True
            Else

                ' The GUID makes the probe file name unique, so a file already present in Folder2
                ' cannot produce a false match.
                sTestFile = ".is_same_" & _Guid_Get() & ".tmp"

                Try

                    ' The probe is only looked for and deleted when the write succeeded. If it
                    ' never reached Folder1, the result stays False.
                    If _File.modFile._WriteText(_BackslashAdd(Folder1) & sTestFile, "a", True, Nothing) = True Then

                        If _File.modFile._Exist(_BackslashAdd(Folder2) & sTestFile) = True Then bResult = True

                        ' A failed cleanup is ignored, because the comparison result has already
                        ' been determined.
                        Try
                            _File.modFile._Delete(_BackslashAdd(Folder1) & sTestFile)
                        Catch ex As Exception

                        End Try
                    End If


                Catch ex As Exception

                End Try
            End If

            _IsSame = bResult
            sTestFile = Nothing
        End Function

        ''' <summary>
        ''' Only paths of the form "X:\..." are converted. Any other input, or a failure in the
        ''' drive module, returns Folder unchanged. For example, with "D:\Media\x", "D:\" is passed
        ''' to the drive module. If that returns "\\host\share", the result is
        ''' "\\host\share\Media\x".
        ''' </summary>
        Function _ToUNC(ByVal Folder As String) As String
            ' Ordnerpfad von Laufwerksbuchstaben in UNC-Pfade ueberfuehren

            Dim sLetter As String

            _ToUNC = Folder

            If Folder.Length >= 3 Then
                ' Index 1 must hold ":\", so a relative or UNC path is never treated as a drive
                ' path.
                If Folder.Substring(1, 2) = ":\" Then
                    sLetter = Folder.Substring(0, 3)


                    Try
                        ' Exit Function keeps the converted value. Without it, the result would
                        ' still be correct, but this makes the success path explicit.
                        _ToUNC = _BackslashAdd(_Drive.modDrive._ToUNC(sLetter)) & Folder.Substring(3)
                        Exit Function
                    Catch ex As Exception

                    End Try

                End If
            End If
        End Function

        ''' <summary>
        ''' A Timeout of 0 or less checks inline on the calling thread. Otherwise the check runs on
        ''' a worker thread that writes into bExist through the lambda closure.
        ''' </summary>
        Function _Exist(ByVal Folder As String, ByVal Timeout As Long) As Boolean
            ' Verzeichnis vorhanden?

            Dim vvThread As Thread, bExist As Boolean

            bExist = True

            If Timeout > 0 Then
                vvThread = New Threading.Thread(Sub() _FunctionExist(Folder, bExist))
                vvThread.Start()

                ' Join returns False when the worker is still running after Timeout milliseconds.
                ' The folder is then reported as absent, and the worker's later write to bExist no
                ' longer matters.
                If vvThread.Join(Timeout) = False Then
                    ' Timeout
                    bExist = False ' nicht als Fehler, da nicht vorhanden 
                    vvThread.Abort()
                End If
                vvThread = Nothing
            Else
                ' kein Timeout-Intervall / Gefahr laengeren Unterbrechens des Programms
                _FunctionExist(Folder, bExist)
            End If

            _Exist = bExist
        End Function

        ''' <summary>
        ''' The worker body for _Exist. Exist is ByRef so the inline call and the thread lambda can
        ''' both write the caller's variable.
        ''' </summary>
        Private Sub _FunctionExist(ByVal Folder As String, ByRef Exist As Boolean)
            ' Kapsel zum Verbergen kritischer Bereiche für Threadabbrueche

            Try

                ' DirectoryExists itself reports False for a missing or inaccessible path. The
                ' Catch covers anything that still throws.
                Exist = My.Computer.FileSystem.DirectoryExists(Folder)

            Catch ex As Exception
                ' Access Error, Ordner kann nicht existieren

                Exist = False
            End Try
        End Sub

        ''' <summary>
        ''' Uses the default 1500 ms existence guard before deleting.
        ''' </summary>
        Public Function _Delete(ByVal Folder As String) As Boolean
            ' Ordner loeschen

            Return _Delete(Folder, 1500)
        End Function

        ''' <summary>
        ''' Returns True when the folder is absent or its existence check timed out, since there is
        ''' then nothing to delete. Returns False only when deletion of an existing folder throws,
        ''' and in that case _Exception holds the cause.
        ''' </summary>
        Public Function _Delete(ByVal Folder As String, ByVal TimeOut As Long) As Boolean
            ' Ordner loeschen

            _Delete = True

            If _Exist(Folder, TimeOut) Then

                _Delete = False

                ' _Exception is cleared first, so after a successful call it does not still hold
                ' an error from an earlier operation.
                _Exception = Nothing

                Try

                    ' DeleteAllContents removes files and subfolders recursively, so a non-empty
                    ' folder is deleted too.
                    My.Computer.FileSystem.DeleteDirectory(Folder, DeleteDirectoryOption.DeleteAllContents)

                    Return True

                Catch ex As Exception
                    _Exception = ex
                    _Delete = False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Defaults to the last-write time in UTC with a 1500 ms timeout.
        ''' </summary>
        Function _DateTime(ByVal Folder As String) As String
            ' Atribut-Verfallszeit eines Ordners abrufen

            Return _DateTime(Folder, EnumFolderDateTime.LastWriteTimeUTC, 1500)
        End Function

        Function _DateTime(ByVal Folder As String, ByVal TimeOut As Long) As String
            ' Atribut-Verfallszeit eines Ordners abrufen

            Return _DateTime(Folder, EnumFolderDateTime.LastWriteTimeUTC, TimeOut)
        End Function

        Function _DateTime(ByVal Folder As String, ByVal Type As EnumFolderDateTime) As String
            ' Atribut-Verfallszeit eines Ordners abrufen

            Return _DateTime(Folder, Type, 1500)
        End Function

        ''' <summary>
        ''' Returns String.Empty when the folder is missing, the existence check times out, the read
        ''' times out or the read throws. Otherwise it returns the time as short date, a space, and
        ''' long time, formatted with the current culture. The Date produced alongside the string is
        ''' discarded here.
        ''' </summary>
        Function _DateTime(ByVal Folder As String, ByVal Type As EnumFolderDateTime, ByVal TimeOut As Long) As String
            ' Atribut-Verfallszeit eines Ordners abrufen

            Dim vTime As Date

            _DateTime = String.Empty

            If _Exist(Folder, TimeOut) Then
                _DateTime = _FunctionDataTime(Folder, Type, vTime, TimeOut)
            End If

            vTime = Nothing
        End Function

        ''' <summary>
        ''' VB lambdas cannot capture ByRef parameters. So the Date is passed to the worker inside a
        ''' one-element list, and the list's slot is copied back into vTime after the worker ends.
        ''' </summary>
        Private Function _FunctionDataTime(ByVal Folder As String, _
                                           ByVal Type As EnumFolderDateTime, ByRef vTime As Date, ByVal TimeOut As Long) As String
            ' Kapsel zum Verbergen kritischer Bereiche für Threadabbrueche

            Dim vvThread As Thread, sValue As String = String.Empty

            Dim slDateTime As Collections.Generic.List(Of Date)

            slDateTime = New Collections.Generic.List(Of Date)

            slDateTime.Add(vTime)

            If TimeOut > 0 Then
                ' Ja, sichere Funktion mit Timeout-Unterstuetzung

                vvThread = New Threading.Thread(Sub() _FunktionDataTime(Folder, Type, slDateTime, sValue))
                vvThread.Start()

                ' On timeout, both outputs are reset so the caller receives an empty string and a
                ' default Date, whatever the worker might still write.
                If vvThread.Join(TimeOut) = False Then
                    ' Timeout
                    sValue = String.Empty
                    slDateTime.Item(0) = Nothing
                    vvThread.Abort()
                End If
                vvThread = Nothing
            Else
                ' kein Timeout-Intervall / Gefahr laengeren Unterbrechens des Programms
                _FunktionDataTime(Folder, Type, slDateTime, sValue)
            End If

            vTime = slDateTime.Item(0)

            _FunctionDataTime = sValue

            slDateTime.Clear() : slDateTime = Nothing : sValue = Nothing
        End Function

        ''' <summary>
        ''' Reads the timestamp selected by Type and writes it to slot 0 of the list. It also builds
        ''' the display string. If the read throws, Value becomes an empty string and slot 0 keeps
        ''' its previous value.
        ''' </summary>
        Private Sub _FunktionDataTime(ByVal Folder As String, _
                                      ByVal Type As EnumFolderDateTime, ByRef vTime As Collections.Generic.List(Of Date), ByRef Value As String)

            Dim sReturn As Text.StringBuilder : sReturn = New Text.StringBuilder()
            Dim vDate As Date = Nothing

            Try

                Select Case Type
                    Case EnumFolderDateTime.CreationTime
                        vDate = IO.Directory.GetCreationTime(Folder)
                    Case EnumFolderDateTime.LastWriteTime
                        vDate = IO.Directory.GetLastWriteTime(Folder)
                    Case EnumFolderDateTime.LastAccessTime
                        vDate = IO.Directory.GetLastAccessTime(Folder)
                    Case EnumFolderDateTime.CreationTimeUTC
                        vDate = IO.Directory.GetCreationTimeUtc(Folder)
                    Case EnumFolderDateTime.LastWriteTimeUTC
                        vDate = IO.Directory.GetLastWriteTimeUtc(Folder)
                    Case EnumFolderDateTime.LastAccessTimeUTC
                        vDate = IO.Directory.GetLastAccessTimeUtc(Folder)
                End Select

                vTime.Item(0) = vDate

                ' "d" and "T" are the standard short-date and long-time patterns of the current
                ' culture, so the output differs between locales.
                sReturn.AppendFormat("{0} {1}", vDate.ToString("d"), vDate.ToString("T"))

            Catch ex As Exception
            End Try

            Value = sReturn.ToString()

            vDate = Nothing

            sReturn.Clear() : sReturn = Nothing
        End Sub

        ''' <summary>
        ''' Maps an EnumFolder value to a folder path that always ends in a backslash. If resolution
        ''' throws, whatever sTemp held at that point is returned instead.
        ''' </summary>
        Function _Name(ByVal Type As EnumFolder) As String
            ' Initialen Applikationsverzeichnispfad abrufen

            Dim sTemp As String = String.Empty

            Try

                Select Case Type
                    Case EnumFolder._Application
                        Dim sExecutable As String = AppDomain.CurrentDomain.BaseDirectory
                        sTemp = sExecutable


                    ' Without a debugger, the FFMpeg_for_Windows folder is tried under Common
                    ' Program Files, then under its x86 counterpart, then the executable's folder
                    ' is used. A candidate is accepted when it contains Tools\ffmpeg.exe, but the
                    ' folder itself is returned, not the Tools subfolder.
                    Case EnumFolder._FFMpeg
                        If Diagnostics.Debugger.IsAttached Then
                            sTemp = "M:\Werkzeuge\"
                        Else
                            ' Installationsverzeichnis und Arbeitsverzeichnis sind identisch
                            sTemp = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommon) & "FFMpeg_for_Windows")

                            ' _Name of a SpecialFolder already ends in a backslash, so the
                            ' subfolder name can be appended directly.
                            If _File.modFile._Exist(sTemp & "Tools\ffmpeg.exe") = False Then
                                ' x86 Installations-Variante versuchen
                                sTemp = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommonX86) & "FFMpeg_for_Windows")

                                If _File.modFile._Exist(sTemp & "Tools\ffmpeg.exe") = False Then
                                    ' Mutmaßliches Tool-Verzeichnis
                                    sTemp = _File.modFile._GetFolder(Application.ExecutablePath)
                                End If
                            End If
                        End If


                    ' Follows the same search order as _FFMpeg, but a candidate qualifies through
                    ' Tools\mencoder.exe.
                    Case EnumFolder._MEncoder
                        If Diagnostics.Debugger.IsAttached Then
                            sTemp = "M:\Werkzeuge\"
                        Else

                            ' Installationsverzeichnis und Arbeitsverzeichnis sind identisch
                            sTemp = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommon) & "FFMpeg_for_Windows")

                            If _File.modFile._Exist(sTemp & "Tools\mencoder.exe") = False Then
                                ' x86 Installations-Variante versuchen
                                sTemp = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommonX86) & "FFMpeg_for_Windows")

                                If _File.modFile._Exist(sTemp & "Tools\mencoder.exe") = False Then
                                    ' Mutmaßliches Tool-Verzeichnis
                                    sTemp = _File.modFile._GetFolder(Application.ExecutablePath)
                                End If
                            End If
                        End If


                    ' Follows the same search order, but MediaInfo.exe is looked for directly in
                    ' the candidate folder, not in Tools.
                    Case EnumFolder._Mediainfo
                        If Diagnostics.Debugger.IsAttached Then
                            sTemp = "M:\Werkzeuge\"
                        Else

                            ' Installationsverzeichnis und Arbeitsverzeichnis sind identisch
                            sTemp = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommon) & "FFMpeg_for_Windows")

                            If _File.modFile._Exist(sTemp & "MediaInfo.exe") = False Then
                                ' x86 Installations-Variante versuchen
                                sTemp = _BackslashAdd(_Name(EnumFolder._ProgramFilesCommonX86) & "FFMpeg_for_Windows")

                                If _File.modFile._Exist(sTemp & "MediaInfo.exe") = False Then
                                    ' Mutmaßliches Tool-Verzeichnis
                                    sTemp = _File.modFile._GetFolder(Application.ExecutablePath)
                                End If
                            End If
                        End If


                    Case EnumFolder._Temporary
                        sTemp = IO.Path.GetTempPath

                    Case EnumFolder._TemporaryBitOnLive
                        ' Adds a fixed BOLD subfolder under the user's temp path. Whether that
                        ' folder exists is not checked.
                        sTemp = _BackslashAdd(IO.Path.GetTempPath) & "BOLD\"

                    Case EnumFolder._Windows
                        sTemp = Environment.GetEnvironmentVariable("WINDIR")

                    ' Every remaining member carries a SpecialFolder value, so the cast is valid
                    ' for them.
                    Case Else
                        sTemp = Environment.GetFolderPath(CType(Type, Environment.SpecialFolder))
                End Select

            Catch ex As Exception
            End Try

            _Name = _BackslashAdd(sTemp)
            sTemp = Nothing
        End Function

        ''' <summary>
        ''' Defaults the timeout to 0, so listing runs inline without a worker thread.
        ''' </summary>
        Sub _List(ByVal Folder As String, ByRef vArray() As String)
            ' Folder im angegebenen Verzeichnis ausgeben

            _List(Folder, vArray, 0)
        End Sub

        ''' <summary>
        ''' Lists the immediate subfolders of Folder as full paths into vArray. vArray is replaced
        ''' first, so the caller always receives an array, and an empty one when Folder is empty or
        ''' missing, access fails or the timeout expires.
        ''' </summary>
        Sub _List(ByVal Folder As String, ByRef vArray() As String, ByVal TimeOut As Long)
            ' Folder im angegebenen Verzeichnis ausgeben

            Dim slAllFiles As Collections.Generic.List(Of String), vvThread As Thread

            slAllFiles = New Collections.Generic.List(Of String)

            Erase vArray : vArray = Nothing

            vArray = New String() {}

            _Exception = Nothing

            ' Verzeichnis angegeben?
            If String.IsNullOrEmpty(Folder) = False Then
                ' Ja, nach Daten abfragen

                If TimeOut > 0 Then
                    ' Ja, sichere Funktion mit Timeout-Unterstuetzung

                    Dim slWorkFiles As Collections.Generic.List(Of String) = slAllFiles
                    ' The lambda captures slWorkFiles, not slAllFiles. Reassigning slAllFiles on
                    ' timeout then detaches the result from the list the worker is filling.
                    vvThread = New Threading.Thread(Sub() _ArrayFolder(Folder, slWorkFiles))

                    vvThread.Start()

                    If vvThread.Join(TimeOut) = False Then
                        ' Timeout: the worker keeps adding to its own list while it stops
                        slAllFiles = New List(Of String)
                        vvThread.Abort()
                    End If
                    vvThread = Nothing
                Else
                    ' kein Timeout-Intervall / Gefahr laengeren Unterbrechens des Programms
                    _ArrayFolder(Folder, slAllFiles)
                End If

                ' ToArray copies the list, so clearing the list afterwards does not affect vArray.
                If slAllFiles.Count > 0 Then vArray = slAllFiles.ToArray

            End If ' Verzeichnis angegeben?

            slAllFiles.Clear()
            slAllFiles = Nothing
        End Sub

        ''' <summary>
        ''' GetDirectories returns full paths for one level only. Any exception leaves slFolder
        ''' unchanged.
        ''' </summary>
        Private Sub _ArrayFolder(ByVal Folder As String, ByRef slFolder As Collections.Generic.List(Of String))
            ' Kapsel zum Verbergen kritischer Bereiche für Threadabbrueche

            Dim sAllFiles() As String = Nothing

            Erase sAllFiles : sAllFiles = Nothing
            sAllFiles = New String() {}

            Try
                sAllFiles = IO.Directory.GetDirectories(Folder)
                slFolder.AddRange(sAllFiles)

            Catch ex As Exception
            End Try

            Erase sAllFiles : sAllFiles = Nothing
        End Sub

        ''' <summary>
        ''' Defaults the timeout to 0, so the recursive walk runs inline.
        ''' </summary>
        Sub _ListWithSubFolder(ByVal Folder As String, ByRef vArray() As String)
            ' Folder im angegebenen Verzeichnis ausgeben

            _ListWithSubFolder(Folder, vArray, 0)
        End Sub

        ''' <summary>
        ''' Works like _List, but collects every descendant folder at every depth. Before the walk
        ''' starts, vArray is reset to an empty array and _Exception is cleared.
        ''' </summary>
        Sub _ListWithSubFolder(ByVal Folder As String, ByRef vArray() As String, ByVal TimeOut As Long)
            ' Folder im angegebenen Verzeichnis ausgeben

            Dim slAllFiles As Collections.Generic.List(Of String), vvThread As Thread

            slAllFiles = New Collections.Generic.List(Of String)

            Erase vArray : vArray = Nothing

            vArray = New String() {}

            _Exception = Nothing

            ' Verzeichnis angegeben?
            If String.IsNullOrEmpty(Folder) = False Then
                ' Ja, nach Daten abfragen

                If TimeOut > 0 Then
                    ' Ja, sichere Funktion mit Timeout-Unterstuetzung

                    Dim slWorkFiles As Collections.Generic.List(Of String) = slAllFiles
                    ' A deep tree can take long, which is what the timeout guards. On expiry the
                    ' partial list is discarded, not returned.
                    vvThread = New Threading.Thread(Sub() _ArrayFolderWithSub(Folder, slWorkFiles))

                    vvThread.Start()

                    If vvThread.Join(TimeOut) = False Then
                        ' Timeout: the worker keeps adding to its own list while it stops
                        slAllFiles = New List(Of String)
                        vvThread.Abort()
                    End If
                    vvThread = Nothing
                Else
                    ' kein Timeout-Intervall / Gefahr laengeren Unterbrechens des Programms
                    _ArrayFolderWithSub(Folder, slAllFiles)
                End If

                If slAllFiles.Count > 0 Then vArray = slAllFiles.ToArray

            End If ' Verzeichnis angegeben?

            slAllFiles.Clear()
            slAllFiles = Nothing
        End Sub

        ''' <summary>
        ''' Walks the tree depth-first, adding all children of a folder before descending into each
        ''' one. For example, if A holds B and C, and B holds D, the result is A\B, A\C, A\B\D.
        ''' </summary>
        Private Sub _ArrayFolderWithSub(ByVal Folder As String, ByRef slFolder As Collections.Generic.List(Of String))
            ' Kapsel zum Verbergen kritischer Bereiche für Threadabbrueche

            Dim sAllFiles() As String = Nothing, vCount As Integer


            Erase sAllFiles : sAllFiles = Nothing
            sAllFiles = New String() {}

            Try
                sAllFiles = IO.Directory.GetDirectories(Folder)
                slFolder.AddRange(sAllFiles)

                ' Each recursive call has its own Try. So an inaccessible subfolder drops only its
                ' own branch, and the loop continues with its siblings.
                For vCount = 0 To sAllFiles.Length - 1
                    _ArrayFolderWithSub(sAllFiles(vCount), slFolder)
                Next
            Catch ex As Exception
            End Try

            Erase sAllFiles : sAllFiles = Nothing
        End Sub

        ''' <summary>
        ''' Uses the default 1500 ms guard for the existence checks.
        ''' </summary>
        Public Function _Create(ByVal Folder As String) As Boolean
            ' Verzeichnis erzeugen

            Return _Create(Folder, 1500)
        End Function

        ''' <summary>
        ''' Returns True when the folder already exists. Otherwise it creates the folder and reports
        ''' whether a fresh existence check now finds it. On an exception, the cause goes to
        ''' _Exception and the result is False.
        ''' </summary>
        Public Function _Create(ByVal Folder As String, ByVal TimeOut As Long) As Boolean
            ' Verzeichnis erzeugen

            Dim outError As Exception

            _Create = True

            If _Exist(Folder, TimeOut) = False Then
                _Exception = Nothing

                Try
                    ' CreateDirectory also creates any missing parent folders on the path.
                    My.Computer.FileSystem.CreateDirectory(Folder)

                    Return _Exist(Folder)


                Catch ex As Exception
                    outError = ex
                    _Exception = outError
                    _Create = False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Starts from the platform's invalid path characters. With bAll True, the full set is
        ''' returned. With bAll False, control characters with codes 0 to 31 are removed, leaving
        ''' only the printable ones.
        ''' </summary>
        Function _GetInvalidChars(ByVal bAll As Boolean) As Char()
            ' Array der unzulaessigen Zeichen einer Datei oder eines Ordners abrufen
            Dim lsReturn As Collections.Generic.List(Of Char), vCount As Integer

            lsReturn = New Collections.Generic.List(Of Char)
            lsReturn.AddRange(System.IO.Path.GetInvalidPathChars)

            If bAll = False Then
                ' Nicht alle (auch die ersten 32 Zeichen) filtern, normale Filterung

                For vCount = lsReturn.Count - 1 To 0 Step -1
                    ' The loop runs backwards so RemoveAt does not shift the indexes still to be
                    ' visited.
                    If Asc(lsReturn.Item(vCount)) <= 31 Then
                        ' logisch !
                        lsReturn.RemoveAt(vCount)
                    End If
                Next

            End If


            _GetInvalidChars = lsReturn.ToArray
            lsReturn.Clear() : lsReturn = Nothing

        End Function

    End Module
End Namespace
