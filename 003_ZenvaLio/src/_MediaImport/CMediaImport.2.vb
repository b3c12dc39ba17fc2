Imports ZenvaLio._File
Imports ZenvaLio._Folder
Imports ZenvaLio._Time
Imports ZenvaLio._Misc
Imports ZenvaLio._Error

Namespace _MediaImport

    ''' <summary>
    ''' Wraps an external converter process (ffmpeg by default) or a plain file copy, and reports
    ''' failures through _evError and conversion progress through _evPerc. The progress comes from
    ''' parsing the child's redirected text lines.
    ''' </summary>
    Public Class CMediaImport : Implements IDisposable
        ''' <summary>
        ''' Set once by Dispose(Boolean), so a second Dispose call does nothing.
        ''' </summary>
        Private disposed As Boolean

#Region "Members"
        ''' <summary>
        ''' Error message prefixes indexed by EnumDescriptionError. They are filled in the
        ''' constructor and can be overwritten through the default _DescriptionError property.
        ''' </summary>
        Private _Msg() As String
        ''' <summary>
        ''' Per-conversion state shared between __Convert and the output handler. LengthMS must be
        ''' set from a duration line before progress lines can produce a meaningful percentage.
        ''' </summary>
        Private _Global As CProperties
        ''' <summary>
        ''' WithEvents lets ___Process_OutputDataReceived receive each non-empty line the child
        ''' process writes.
        ''' </summary>
        Private WithEvents oProcess As CWrapProcess
#End Region

#Region "Structur"
        ''' <summary>
        ''' FileNameTmp holds the converter's temporary output path during one __Convert call.
        ''' LengthMS holds the media length, parsed from the process output.
        ''' </summary>
        Private Structure CProperties
            Dim FileNameTmp As String
            Dim LengthMS As Long
        End Structure
#End Region

#Region "Enum"
        ''' <summary>
        ''' The numeric values double as indexes into _Msg, which is why they start at 0 and are
        ''' contiguous.
        ''' </summary>
        Public Enum EnumDescriptionError
            FileNotCopied = 0
            FileNotConverted = 1
            UndefinedError = 2
        End Enum
#End Region

#Region "Public Events"
        Public Event _evError(ByVal Description As String)
        Public Event _evPerc(ByVal Value As Single)
#End Region

#Region "Constructor"
        Public Sub New()
            'File
            Me._FFMPEG_Path = String.Empty
            'CopyFile
            Me._CopyFile_UIOption = FileIO.UIOption.AllDialogs
            Me._CopyFile_UICancelOption = FileIO.UICancelOption.DoNothing
            '
            Me._SleepMS = 0
            '
            Try
                'File
                Me._FFMPEG_Path = _GetFolder(System.Windows.Forms.Application.ExecutablePath)
                '
                With Me
                    ' ReDim takes an upper bound, so the highest enum value from _Enum_GetMax
                    ' gives one slot per value, 0 to 2.
                    ReDim ._Msg(_Enum_GetMax(GetType(CMediaImport.EnumDescriptionError)))
                    ._DescriptionError(EnumDescriptionError.FileNotConverted) = "Error converting file:" & vbNewLine & vbNewLine
                    ._DescriptionError(EnumDescriptionError.FileNotCopied) = "Error copy file to webserver:" & vbNewLine & vbNewLine
                    ._DescriptionError(EnumDescriptionError.UndefinedError) = "Undefined error"
                End With
                '

            Catch ex As Exception
            End Try
            '
            'Process
            oProcess = New CWrapProcess(False)
            '
        End Sub
#End Region

#Region "Destructor"
        Public Sub Dispose() Implements IDisposable.Dispose
            '
            Me.Dispose(True)
            '
            GC.SuppressFinalize(Me)
            '
        End Sub

        ''' <summary>
        ''' Only the managed wrapper and the message array are released. The disposing flag does not
        ''' change what is done.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            '
            If Not Me.disposed Then
                '
                Me.___Process_Dispose()
                '
                Me.disposed = True
                '
            End If
            '
        End Sub
#End Region

#Region "Property"
        Public Property _FFMPEG_Path() As String
        Public Property _CopyFile_UIOption() As FileIO.UIOption
        Public Property _CopyFile_UICancelOption() As FileIO.UICancelOption
        ''' <summary>
        ''' Writes into _Msg by enum value, so callers can localise the prefixes after construction.
        ''' </summary>
        Default Public WriteOnly Property _DescriptionError(ByVal Type As EnumDescriptionError) As String
            Set(ByVal Value As String)
                Me._Msg(Type) = Value
            End Set
        End Property

        ''' <summary>
        ''' Pause in milliseconds between polls while the converter runs. 0 keeps the wait loop
        ''' pumping messages without sleeping.
        ''' </summary>
        Public Property _SleepMS() As Long
#End Region

#Region "Public"
        ''' <summary>
        ''' Overload for callers that do not need the expanded command line. It forwards to the
        ''' ByRef overload and discards the output.
        ''' </summary>
        Public Function _Convert(ByVal SourceFile As String, ByVal TargetFile As String, ByVal sCmdConversion As String, ByVal sArgument As String) As Boolean
            Dim uOutput As String = String.Empty
            '
            _Convert = CBool(Me.__Convert(SourceFile, TargetFile, sCmdConversion, sArgument, uOutput))
            '
            uOutput = String.Empty
            uOutput = Nothing
            '
        End Function

        ''' <summary>
        ''' sCommandOutput receives the command and arguments after placeholder substitution, joined
        ''' by a blank line.
        ''' </summary>
        Public Function _Convert(ByVal SourceFile As String, ByVal TargetFile As String, ByVal sCmdConversion As String, ByVal sArgument As String, ByRef sCommandOutput As String) As Boolean
            '
            Return CBool(Me.__Convert(SourceFile, TargetFile, sCmdConversion, sArgument, sCommandOutput))
            '
        End Function
#End Region

#Region "Private"

#Region "Process"
        ''' <summary>
        ''' Also drops _Msg, so the message prefixes cannot be used after disposal.
        ''' </summary>
        Private Sub ___Process_Dispose()
            '
            Me.oProcess.Dispose()
            Me.oProcess = Nothing
            Me._Msg = Nothing
            Me._Msg = Nothing
            '
        End Sub

        ''' <summary>
        ''' Raised by the wrapper from the Process data-received callback, which runs on a
        ''' thread-pool thread. Both _Global.LengthMS and the _evPerc event are therefore touched
        ''' off the caller's thread.
        ''' </summary>
        Private Sub ___Process_OutputDataReceived(ByVal [Data] As String) Handles oProcess._evDataReceived
            Dim sSearchKey As String
            Dim sLine As String
            Dim i As Integer
            Dim sLineUpper As String
            Dim sLength As String = String.Empty
            '
            sLine = [Data].TrimStart()
            Dim sngPerc As Single
            '
            If sLine.ToUpper.StartsWith("DURATION_MARK") Then
                Try
                    sSearchKey = "Duration: "
                    ' Takes the 11 characters after the key, a timestamp of the form hh:mm:ss,cc.
                    ' A line too short for this throws, leaving sLength empty so LengthMS becomes
                    ' 0 below.
                    sLength = sLine.Substring(sLine.IndexOf(sSearchKey) + sSearchKey.Length, 11)
                Catch ex As Exception
                End Try
                '
                If Not String.IsNullOrEmpty(sLength) Then
                    Try
                        ' Any parse failure resets the length to 0 rather than keeping the
                        ' previous file's value.
                        Me._Global.LengthMS = _ToMillisecond(EnumTimeObjectType.String, sLength)
                    Catch ex As Exception
                        Me._Global.LengthMS = 0
                    End Try
                Else
                    Me._Global.LengthMS = 0
                End If
            Else
                sLineUpper = sLine.ToUpper
                ' Only lines with one of the progress markers are considered. The first marker
                ' must start the line; the other two may appear anywhere in it.
                If sLineUpper.StartsWith("PROGRESS_MARK_1") OrElse sLineUpper.IndexOf("PROGRESS_MARK_2") >= 0 OrElse sLineUpper.IndexOf("PROGRESS_MARK_3") >= 0 Then
                    i = sLine.ToUpper.IndexOf("TIME_MARK")
                    If i >= 0 Then
                        Try
                            ' Drops everything before the time marker plus six characters from its
                            ' start, leaving the position text at the front.
                            sLine = sLine.Remove(0, i + 6).Trim
                            ' Cuts the text at the first blank line so only the time value is
                            ' handed to the parser.
                            i = sLine.IndexOf(vbNewLine & vbNewLine)
                            If i >= 0 Then
                                sLine = sLine.Remove(i).Trim
                            End If
                            i = sLine.IndexOf("TIME_SEPARATOR_1")
                            ' The text is parsed only when one of the two separators is present.
                            ' This skips lines whose marker is not followed by a usable time.
                            If i < 0 Then
                                i = sLine.IndexOf("TIME_SEPARATOR_2")
                            End If
                            If i >= 0 Then
                                ' The current position in milliseconds is compared with LengthMS
                                ' from the earlier duration line. Any exception here, including
                                ' from a zero length, is swallowed and no event is raised.
                                sngPerc = _Percentage_Calculate(_ToMillisecond(EnumTimeObjectType.String, sLine), Me._Global.LengthMS)
                                RaiseEvent _evPerc(sngPerc)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
            '
            sSearchKey = String.Empty
            sLength = String.Empty
            sLine = String.Empty
            sSearchKey = Nothing
            sLength = Nothing
            sLine = Nothing
            sLineUpper = Nothing
            '
        End Sub
#End Region

        ''' <summary>
        ''' Returns Boolean boxed as Object; the public overloads convert it with CBool.
        ''' </summary>
        Private Function __Convert(ByVal SourceFile As String, ByVal TargetFile As String, ByVal sCmdConversion As String, ByVal sArgument As String, ByRef sCommandOutput As String) As Object
            Dim Process_FileName As String
            Dim _Result As Boolean = False
            Dim sErrorMsg As New Text.StringBuilder

            ' With no command, the source is copied to the target unchanged, using the configured
            ' dialog options.
            If String.IsNullOrEmpty(sCmdConversion) Then

                If (_Copy(SourceFile, TargetFile, Me._CopyFile_UIOption, Me._CopyFile_UICancelOption)) Then
                    _Result = True
                Else
                    ' _Exception comes from the copy helper. When it is Nothing, the
                    ' undefined-error text is used instead.
                    If Not _Exception Is Nothing Then
                        sErrorMsg.Append(_Exception.Message)
                    Else
                        sErrorMsg.Append(_Msg(2))
                    End If
                    '
                    sErrorMsg.Insert(0, _Msg(0))
                    sErrorMsg.Insert(0, vbNewLine & vbNewLine)
                    sErrorMsg.Insert(0, SourceFile)
                    sErrorMsg.Insert(0, "Error copy file from the client to app container:" & vbNewLine & vbNewLine)
                    '
                    RaiseEvent _evError(sErrorMsg.ToString)
                End If

            Else
                ' The converter writes to a unique temporary name derived from the target plus a
                ' GUID, keeping the target's extension. This way the target is only replaced after
                ' a successful run.
                Me._Global.FileNameTmp = _GetFolderFileName(TargetFile) & "_" & _Guid_Get() & _GetExtension(TargetFile)
                ' Both the command and the arguments are passed ByRef and rewritten in place. The
                ' process call and sCommandOutput therefore see the substituted values.
                Me.__Convert_Common_Argument(sCmdConversion, sArgument, SourceFile, Me._Global.FileNameTmp)

                sErrorMsg.Append(SourceFile)
                ' Removes any leftover file of that name, so the size check below reflects only
                ' this run.
                _Delete(Me._Global.FileNameTmp)
                Try
                    Process_FileName = sCmdConversion
                    ' Blocks until the process exits while pumping UI messages. Progress events
                    ' arrive during this call.
                    Me.oProcess._Process_Run(_SleepMS, Process_FileName, sArgument)
                Catch ex As Exception
                    sErrorMsg.Append("Error copy file from the client to app container:" & vbNewLine & vbNewLine)
                    sErrorMsg.Append(ex.Message)
                    _Delete(Me._Global.FileNameTmp)
                End Try

                ' Success of the converter is judged by a non-empty temporary file, not by an exit
                ' code.
                If _Size(Me._Global.FileNameTmp) > 0 Then
                    ' ThrowException here makes a cancelled copy fail instead of silently doing
                    ' nothing.
                    If _Copy(Me._Global.FileNameTmp, TargetFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
                        _Result = True
                    Else
                        If Not _Exception Is Nothing Then
                            sErrorMsg.Append("Error copy file from the client to app container:" & vbNewLine & vbNewLine)
                            sErrorMsg.Append(_Exception.Message)
                        End If
                        '
                        sErrorMsg.Insert(0, vbNewLine & vbNewLine)
                        sErrorMsg.Insert(0, _Msg(0))
                        '
                        RaiseEvent _evError(sErrorMsg.ToString)
                    End If
                Else
                    sErrorMsg.Insert(0, vbNewLine & vbNewLine)
                    sErrorMsg.Insert(0, _Msg(1))
                    '
                    RaiseEvent _evError(sErrorMsg.ToString)
                End If
                ' The temporary file is removed on every outcome of the conversion branch.
                _Delete(Me._Global.FileNameTmp)
            End If

            ' Trim removes the blank-line separator when both the command and the argument are
            ' empty.
            sCommandOutput = (sCmdConversion & (vbNewLine & vbNewLine) & sArgument).Trim

            '
            __Convert = _Result
            '
            sErrorMsg.Clear()
            sErrorMsg = Nothing
            ' Clears the shared temporary name so the handler and the next call start fresh.
            ' LengthMS is not reset here.
            Me._Global.FileNameTmp = String.Empty
            Process_FileName = String.Empty
            Process_FileName = Nothing
            Me._Global.FileNameTmp = Nothing
            '
        End Function

        ''' <summary>
        ''' Fills placeholders in the argument template and points a bare ffmpeg reference at the
        ''' bundled copy.
        ''' </summary>
        Private Sub __Convert_Common_Argument(ByRef sCmdExe As String, ByRef sArgument As String, ByVal SourceFile As String, ByVal TargetFileTmp As String)
            '
            Dim sTmp As New System.Text.StringBuilder
            '
            If Not String.IsNullOrEmpty(sArgument) Then
                With sTmp
                    .Clear()
                    .Append(sArgument)
                    ' INFILETMP must be replaced before INFILE, because INFILE is its prefix. In
                    ' the reverse order, INFILETMP would become the source path followed by TMP.
                    .Replace("INFILETMP", TargetFileTmp)
                    .Replace("INFILE", SourceFile)
                    sArgument = .ToString
                End With
            End If
            '
            If Not String.IsNullOrEmpty(sCmdExe) Then
                With sTmp
                    .Clear()
                    .Append(sCmdExe)
                    'ffmpeg.exe distribuido con el programa. Hay que reemplazarlo por la ruta completa
                    Dim i As Integer = .ToString.ToUpper.IndexOf("FFMPEG")
                    ' A match at index 0, or one already preceded by a backslash, is left as
                    ' written. Only a later unqualified occurrence gets the folder prefix.
                    If i > 0 Then
                        If Not .Chars(i - 1) = "\" Then
                            ' Ten characters are removed starting at the match. They are replaced
                            ' by the bundled folder path followed by FFMPEG.
                            .Remove(i, 10)
                            .Insert(i, _BackslashAdd(_FFMPEG_Path) & "FFMPEG")
                        End If
                    End If
                    sCmdExe = .ToString
                End With
            End If
            sTmp.Clear()
            sTmp = Nothing
            '
        End Sub
#End Region

#Region "Function"
        ''' <summary>
        ''' Returns the media length by running the bundled ffmpeg on the file and reading the
        ''' Duration value from its standard error. Failures leave the result at 0, with any
        ''' exception stored in _Exception.
        ''' </summary>
        Public Function _LengthFromFFMPEG(ByVal sFile As String) As Long
            Dim ProcessFFMPEG As Process = Nothing
            Dim linesoutput As IO.StreamReader = Nothing
            Dim OutPutErrorData As String
            Dim OutPutErrorData_SearchKey, sLength As String
            Dim sLength_long As Long
            Dim Result As Long = 0
            '
            _Exception = Nothing
            '
            ProcessFFMPEG = New Process
            ProcessFFMPEG.StartInfo.CreateNoWindow = True
            ProcessFFMPEG.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            ProcessFFMPEG.StartInfo.UseShellExecute = False
            ProcessFFMPEG.StartInfo.ErrorDialog = False
            ' To avoid deadlocks, read the redirected output
            ' before waiting for the process to exit.
            ProcessFFMPEG.StartInfo.RedirectStandardError = True
            ProcessFFMPEG.StartInfo.FileName = _BackslashAdd(_FFMPEG_Path) & "FFMPEG.EXE"
            ' With nul as the output, ffmpeg reads the file without writing a result. The file
            ' name is quoted so spaces and quotes survive argument splitting.
            ProcessFFMPEG.StartInfo.Arguments = "-i " & __QuoteArgument(sFile) & " -sameq nul"
            '
            Try
                ProcessFFMPEG.Start()
                linesoutput = ProcessFFMPEG.StandardError
                Try
                    OutPutErrorData = linesoutput.ReadToEnd
                Catch ex As Exception
                    OutPutErrorData = String.Empty
                End Try
                ProcessFFMPEG.WaitForExit()
                OutPutErrorData_SearchKey = "Duration: "
                '
                sLength = OutPutErrorData.Substring(OutPutErrorData.IndexOf(OutPutErrorData_SearchKey) + OutPutErrorData_SearchKey.Length, 11)
            Catch ex As Exception
                _Exception = ex
                sLength = String.Empty
            End Try

            If Not String.IsNullOrEmpty(sLength) Then
                Try
                    ' 00:00:28,20
                    If Not Long.TryParse(sLength.Substring(0, 2) & sLength.Substring(3, 2) & sLength.Substring(6, 2) & sLength.Substring(9, 2) & "00", sLength_long) Then
                        sLength_long = 0
                    End If
                    Result = _ToMillisecond(EnumTimeObjectType.Long, sLength_long)
                Catch ex As Exception
                    _Exception = ex
                End Try
            End If
            '
            _LengthFromFFMPEG = Result
            '
            If Not ProcessFFMPEG Is Nothing Then
                ' The process is disposed before its reader. Both are checked for Nothing because
                ' Start may have thrown before they were assigned.
                ProcessFFMPEG.Dispose()
                ProcessFFMPEG = Nothing
            End If
            '
            If Not linesoutput Is Nothing Then
                linesoutput.Dispose()
                linesoutput = Nothing
            End If
            '
            sLength = String.Empty
            OutPutErrorData = String.Empty
            OutPutErrorData_SearchKey = String.Empty
            '
            sLength = Nothing
            OutPutErrorData = Nothing
            OutPutErrorData_SearchKey = Nothing
            '
        End Function

        ''' <summary>
        ''' Quotes one value using the Windows argument-parsing rules. A run of backslashes is
        ''' doubled when it precedes a quote or the closing quote, and a quote gets one extra
        ''' escaping backslash.
        ''' </summary>
        Private Shared Function __QuoteArgument(ByVal sValue As String) As String
            Dim sb As New System.Text.StringBuilder("""")
            Dim nBackslash As Integer = 0
            If sValue Is Nothing Then sValue = String.Empty
            ' Backslashes are counted rather than written immediately, because how many to emit
            ' depends on the character that follows them.
            For Each c As Char In sValue
                If c = "\"c Then
                    nBackslash += 1
                ElseIf c = """"c Then
                    ' Example: the input a\"b has one pending backslash before the quote, so 1*2+1
                    ' = 3 backslashes are written and the output is "a\\\"b".
                    sb.Append("\"c, nBackslash * 2 + 1)
                    sb.Append(c)
                    nBackslash = 0
                Else
                    sb.Append("\"c, nBackslash)
                    sb.Append(c)
                    nBackslash = 0
                End If
            Next
            ' A trailing run is doubled so it does not escape the closing quote. For example,
            ' C:\dir\ becomes "C:\dir\\".
            sb.Append("\"c, nBackslash * 2)
            sb.Append(""""c)
            Return sb.ToString
        End Function
#End Region

#Region "Class"
        ''' <summary>
        ''' Owns one reusable Process. It forwards each non-empty line from the chosen stream
        ''' through _evDataReceived and runs the process synchronously from the caller's point of
        ''' view.
        ''' </summary>
        Private NotInheritable Class CWrapProcess : Implements IDisposable
            Private disposed As Boolean
            Public Event _evDataReceived(ByVal Data As String)
            Private oProcess As Process = Nothing
            Private _RedirectOutput As Boolean

            ''' <summary>
            ''' Only one stream is redirected and handled, chosen by RedirectOutput. Process_Dispose
            ''' and _Process_Run branch on the same flag. On failure oProcess stays Nothing, and
            ''' later calls then fail inside their own catches.
            ''' </summary>
            Public Sub New(Optional ByVal RedirectOutput As Boolean = False)
                Try
                    Me._RedirectOutput = RedirectOutput
                    Me.oProcess = New Process
                    Me.oProcess.StartInfo.UseShellExecute = False
                    Me.oProcess.StartInfo.CreateNoWindow = True
                    If Me._RedirectOutput Then
                        Me.oProcess.StartInfo.RedirectStandardOutput = True
                        AddHandler Me.oProcess.OutputDataReceived, AddressOf Me.Process_OutputDataReceived
                    Else
                        Me.oProcess.StartInfo.RedirectStandardError = True
                        AddHandler Me.oProcess.ErrorDataReceived, AddressOf Me.Process_ErrorDataReceived
                    End If
                Catch ex As Exception
                    Me.oProcess = Nothing
                End Try
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                '
                Me.Dispose(True)
                '
                GC.SuppressFinalize(Me)
                '
            End Sub

            Private Sub Dispose(ByVal disposing As Boolean)
                '
                If Not Me.disposed Then
                    '
                    Me.Process_Dispose()
                    '
                    Me.disposed = True
                    '
                End If
                '
            End Sub

            Private Sub Process_Dispose()
                Try
                    If Me._RedirectOutput Then
                        ' The handler removed mirrors the one added in the constructor, selected
                        ' by the same flag.
                        RemoveHandler Me.oProcess.OutputDataReceived, AddressOf Me.Process_OutputDataReceived
                    Else
                        RemoveHandler Me.oProcess.ErrorDataReceived, AddressOf Me.Process_ErrorDataReceived
                    End If
                    Me.oProcess.Dispose()
                Catch ex As Exception
                End Try
                Me.oProcess = Nothing
            End Sub

            ''' <summary>
            ''' The same Process object is reused for every run, with only FileName and Arguments
            ''' replaced. Asynchronous reading is cancelled after each run, so the next run can
            ''' begin reading again.
            ''' </summary>
            Public Sub _Process_Run(ByVal SleepMS As Long, ByVal FileName As String, ByVal Arguments As String)
                Try
                    Me.oProcess.StartInfo.FileName = FileName
                    Me.oProcess.StartInfo.Arguments = Arguments
                    Me.oProcess.Start()
                    If Me._RedirectOutput Then
                        Me.oProcess.BeginOutputReadLine()
                    Else
                        Me.oProcess.BeginErrorReadLine()
                    End If
                    ' Polling with DoEvents keeps a Windows Forms UI responsive, and lets
                    ' data-received events be raised while the caller waits.
                    Do Until Me.oProcess.HasExited
                        System.Windows.Forms.Application.DoEvents()
                        If SleepMS > 0 Then
                            System.Threading.Thread.Sleep(CInt(SleepMS))
                        End If
                    Loop
                Catch ex As Exception
                End Try
                '
                Try
                    ' Stops the asynchronous reader after exit. Errors are ignored, for example
                    ' when Start failed and reading never began.
                    If Me._RedirectOutput Then
                        Me.oProcess.CancelOutputRead()
                    Else
                        Me.oProcess.CancelErrorRead()
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Both streams funnel into one handler, so the outer class sees a single event
            ''' whichever stream is redirected.
            ''' </summary>
            Private Sub Process_OutputDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
                Me.Process_ErrorDataReceived(sender, e)
            End Sub

            Private Sub Process_ErrorDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
                Dim sData As String = e.Data
                ' Process raises a null Data when the stream closes. Empty and null lines are not
                ' forwarded.
                If Not String.IsNullOrEmpty(sData) Then
                    RaiseEvent _evDataReceived(sData)
                End If
                sData = String.Empty
                sData = Nothing
            End Sub
        End Class
#End Region
    End Class

End Namespace
