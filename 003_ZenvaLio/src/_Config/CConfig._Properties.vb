' Public settings of CConfig; setting the file name, the file type or the write mode acts at once,
' by reloading, by replacing the loader or by saving.
Imports ZenvaLio._Common._Generic
Imports ZenvaLio._File

Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    ''' <summary>
    ''' Turning this on creates the watcher, if none exists, with the mode and interval given at
    ''' construction, and points it at the current file; turning it off disposes the watcher. The
    ''' flag changes even when creating the watcher throws.
    ''' </summary>
    Public Property _CheckFileChanged() As Boolean
        Get
            Return stPrivate.oFileChanged.bCheck
        End Get
        Set(ByVal value As Boolean)

            If stPrivate.oFileChanged.bCheck = value Then Exit Property
            stPrivate.oFileChanged.bCheck = value

            'Guard
            Try

                If stPrivate.oFileChanged.bCheck Then
                    If oFileCheck Is Nothing Then oFileCheck = New CFileWatcher(stPrivate.CheckFileMode, stPrivate.CheckFileInterval)
                    oFileCheck._FileName = stPrivate.Filename
                Else
                    If Not oFileCheck Is Nothing Then oFileCheck.Dispose()
                    oFileCheck = Nothing
                End If

            Catch ex As Exception
            End Try

        End Set
    End Property

    Public Property _FileName() As String
        Get
            Return stPrivate.Filename
        End Get
        Set(ByVal value As String)

            ' A name that differs only in letter case counts as unchanged and triggers nothing.
            If String.Compare(stPrivate.Filename, value, True) = 0 Then Exit Property

            stPrivate.WhenWrite = EnumWhenWriteMode.WriteImmediately
            stPrivate.Filename = value
            ' HeaderSelect and the write mode go back to their defaults for the new file.
            stPrivate.HeaderSelect = 0

            If oFile Is Nothing Then GoTo exit_sub

            'Guard
            Try

                ' Empty strings, UNC paths, "X:\" paths and paths rooted at this system's separator
                ' are treated as files, and anything else is treated as in-memory XML text. Strings
                ' shorter than 3 characters make Substring throw, and the Catch then treats them
                ' as files.
                If String.IsNullOrEmpty(value) OrElse value.StartsWith("\\") OrElse value.StartsWith(IO.Path.DirectorySeparatorChar) OrElse value.Substring(1, 2) = ":\" Then
                    oFile._IsFilename = True
                Else
                    oFile._IsFilename = False
                End If

            Catch ex As Exception
                oFile._IsFilename = True

            End Try

            If stPrivate.oFileChanged.bCheck Then
                If oFileCheck Is Nothing Then oFileCheck = New CFileWatcher(stPrivate.CheckFileMode, stPrivate.CheckFileInterval)
                oFileCheck._FileName = stPrivate.Filename
            End If

            ' The new file is loaded at once; an empty name leaves the sections empty.
            Call _LoadFile()

exit_sub:

        End Set
    End Property

    ''' <summary>
    ''' Switching to WriteImmediately while a file name is set writes any pending changes through
    ''' _Save.
    ''' </summary>
    Public Property _WhenWrite() As EnumWhenWriteMode
        Get
            Return stPrivate.WhenWrite
        End Get
        Set(ByVal value As EnumWhenWriteMode)
            stPrivate.WhenWrite = value
            Select Case value
                Case EnumWhenWriteMode.WriteImmediately
                    If String.IsNullOrEmpty(stPrivate.Filename) Then Exit Property
                    Call _Save()
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Replaces the loader, and with it the WithEvents wiring, and picks UTF-8 for XML or
    ''' Encoding.Default for the other formats. The sections in memory are kept, so the next save
    ''' writes them in the new format. The new loader starts with _IsFilename False, and only the
    ''' _FileName setter sets it, so the type must be chosen before the name.
    ''' </summary>
    Public Property _FileType() As EnumFileType
        Get
            Return stPrivate.FileType
        End Get
        Set(ByVal value As EnumFileType)

            If stPrivate.FileType = value Then Exit Property
            stPrivate.FileType = value

            'Guard
            Try

                oFile = Nothing

                Select Case stPrivate.FileType

                    Case EnumFileType.Xml
                        stPrivate.oEncoding = System.Text.Encoding.UTF8
                        oFile = New CConfig_XML

                    Case EnumFileType.Windows
                        stPrivate.oEncoding = System.Text.Encoding.Default
                        oFile = New CConfig_Windows

                    Case EnumFileType.CSVWithSchema
                        stPrivate.oEncoding = System.Text.Encoding.Default
                        oFile = New CConfig_CSVWithSchema
                        ' Only the CSV loader reads a delimiter, so it is copied in here.
                        oFile._Delimiter = Me._Delimiter

                End Select

            Catch ex As Exception
            End Try

        End Set
    End Property

    Public Property _Delimiter() As String
        Get
            Return stPrivate.Delimiter
        End Get
        Set(ByVal value As String)

            If stPrivate.Delimiter = value Then Exit Property
            stPrivate.Delimiter = value

            ' The running loader gets the new delimiter at once.
            oFile._Delimiter = value

        End Set
    End Property

#Region "- Header -"

    Public Sub _HeaderSelect(ByVal Value As Int64)
        stPrivate.HeaderSelect = Math.Max(0, Value)
        ' A cached header position from before the selection no longer applies.
        _InitFileData(EnumInitFileData.HeaderAndDetail)
    End Sub

#End Region

End Class
End Namespace
