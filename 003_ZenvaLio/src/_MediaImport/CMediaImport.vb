' Copies a media file, or converts it by running an external command line such as ffmpeg, and
' reports errors through _evError and progress through _evPerc. _Convert goes to _Execute_Convert.
' With no command it does a plain copy. Otherwise it puts the source file and a temp file into the
' %1/%2 placeholders and runs the command through the nested CProcessMediaImport, which raises
' _evData for each line of output. oProcess__evData reads the Duration line into stPrivate.Length
' and turns each later time= line into a percentage. Because stPrivate is shared per instance, one
' instance should run one conversion at a time. _LengthFromFFMPEG reads a duration on its own by
' running ffmpeg -i and waiting for it to finish.
Imports System.Text

Namespace _MediaImport
	''' <summary>
	''' The public methods need the constructor to have run, because it sets _FFMPEG_Path, the error
	''' texts and oProcess.
	''' </summary>
	Public Class CMediaImport : Implements IDisposable

#Region " FINALIZE Instructions "

		''' <summary>
		''' Executes object disposing
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
		Private disposed As Boolean
		''' <summary>
		''' The disposed flag keeps Local_Finalize to a single run; a second run would call Dispose
		''' on an oProcess already set to Nothing.
		''' </summary>
		Private Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposed Then
				If disposing Then
					'Component disposal
				End If
				Local_Finalize()
				Me.disposed = True
			End If
		End Sub
#End Region

		''' <summary>
		''' Wraps one Process that redirects either standard output or standard error, never both.
		''' The outer class builds it with the default, so standard error is read, which is where
		''' ffmpeg writes its progress.
		''' </summary>
		Private Class CProcessMediaImport : Implements IDisposable

			Private oProcess As Process

			Private bOutputRedirect As Boolean

			''' <summary>
			''' Executes object disposing
			''' </summary>
			Public Sub Dispose() Implements IDisposable.Dispose
				Dispose(True)
				GC.SuppressFinalize(Me)
			End Sub
			Private disposed As Boolean
			Private Sub Dispose(ByVal disposing As Boolean)
				If Not Me.disposed Then
					If disposing Then
						'Component disposal
					End If
					Local_Finalize()
					Me.disposed = True
				End If
			End Sub

			''' <summary>
			''' Raised once for each non-empty line of the redirected stream. It comes from the
			''' Process event callbacks, so it may run on a worker thread rather than the UI thread.
			''' </summary>
			Public Event _evData(ByVal Data As String)

			''' <summary>
			''' UseShellExecute must be False for redirection to work. If setup throws, oProcess is
			''' left as Nothing and later calls fail inside their own Try blocks.
			''' </summary>
			Public Sub New(Optional ByVal bRedirectOutput As Boolean = False)
				Try
					bOutputRedirect = bRedirectOutput

					oProcess = New Process
					oProcess.StartInfo.UseShellExecute = False
					oProcess.StartInfo.CreateNoWindow = True
					If bOutputRedirect Then
						oProcess.StartInfo.RedirectStandardOutput = True
						AddHandler oProcess.OutputDataReceived, AddressOf Me.OutputData_Get
					Else
						oProcess.StartInfo.RedirectStandardError = True
						AddHandler oProcess.ErrorDataReceived, AddressOf Me.ErrorData_Get
					End If
				Catch ex As Exception
					oProcess = Nothing
				End Try
			End Sub
			''' <summary>
			''' Removes the same handler that the constructor attached, chosen by the same
			''' bOutputRedirect flag.
			''' </summary>
			Private Sub Local_Finalize()
				Try
					If bOutputRedirect Then
						RemoveHandler oProcess.OutputDataReceived, AddressOf Me.OutputData_Get
					Else
						RemoveHandler oProcess.ErrorDataReceived, AddressOf Me.ErrorData_Get
					End If
					oProcess.Dispose()
				Catch ex As Exception
				End Try
				oProcess = Nothing
			End Sub
			''' <summary>
			''' Runs synchronously. It polls HasExited, pumps the message queue with DoEvents so the
			''' UI keeps responding, and sleeps SleepMS between polls; with SleepMS 0 it polls
			''' without pausing. Errors from Start are swallowed, so the caller learns about failure
			''' only from what the command produced.
			''' </summary>
			Public Sub _Execute(ByVal SleepMS As Int64, ByVal Filename As String, ByVal Arguments As String)
				Try
					oProcess.StartInfo.FileName = Filename
					oProcess.StartInfo.Arguments = Arguments
					oProcess.Start()
					If bOutputRedirect Then
						oProcess.BeginOutputReadLine()
					Else
						oProcess.BeginErrorReadLine()
					End If

					' This is the loop for when to end the append.
					Do
						If oProcess.HasExited Then : Exit Do : End If

						Application.DoEvents()

						If SleepMS > 0 Then
							Call Threading.Thread.Sleep(SleepMS)
						End If
					Loop
					' The lines still on their way are delivered before the read is stopped.
					oProcess.WaitForExit()
				Catch ex As Exception
				End Try

				' Ends the asynchronous read started above; any error here, for example when no
				' read was ever begun, is ignored.
				Try
					If bOutputRedirect Then
						oProcess.CancelOutputRead()
					Else
						oProcess.CancelErrorRead()
					End If
				Catch ex As Exception
				End Try
			End Sub
			''' <summary>
			''' Sends standard output lines to the same handler, so callers get one _evData stream
			''' whichever redirection is used.
			''' </summary>
			Private Sub OutputData_Get(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
				ErrorData_Get(sender, e)
			End Sub
			Private Sub ErrorData_Get(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
				Dim sData As String

				sData = e.Data

				' Filters out the Nothing that marks the end of the stream, and also blank lines.
				If Not String.IsNullOrEmpty(sData) Then
					RaiseEvent _evData(sData)
				End If

				sData = ""
				sData = Nothing
			End Sub
		End Class

#Region " _evError "

		Public Event _evError(ByVal Description As String)

#End Region

#Region " _evPerc "

		Public Event _evPerc(ByVal Value As Single)

#End Region

		''' <summary>
		''' _FFMPEG_Path defaults to the executable's folder. The error-text array is sized from the
		''' enum, and any failure here is swallowed.
		''' </summary>
		Public Sub New()
			Dim sPath As String
			Dim iValue As Int64

			Try
				sPath = ZenvaLio._File.modFile._GetFolder(Application.ExecutablePath)
				_FFMPEG_Path = sPath

				iValue = ZenvaLio._Misc.modMiscellaneous._Enum_GetMax(GetType(EnumDescriptionError))
				ReDim vDescriptionError(iValue)

				_DescriptionError(EnumDescriptionError.FileNotConverted) = "File not converted"
				_DescriptionError(EnumDescriptionError.FileNotCopied) = "File not copied"
				_DescriptionError(EnumDescriptionError.UndefinedError) = "Undefined error"
			Catch ex As Exception
			End Try

			' Created outside the Try, so oProcess exists even if the setup above failed.
			oProcess = New CProcessMediaImport()
		End Sub
		Private Sub Local_Finalize()
			oProcess.Dispose()
			oProcess = Nothing

			vDescriptionError = Nothing
			vDescriptionError = Nothing
		End Sub

		''' <summary>
		''' WithEvents lets oProcess__evData handle every line the child process writes.
		''' </summary>
		Private WithEvents oProcess As CProcessMediaImport

		''' <summary>
		''' Used by _TranslateConversion and _LengthFromFFMPEG; a trailing backslash is added when
		''' it is used.
		''' </summary>
		Public Property _FFMPEG_Path As String = ""

		''' <summary>
		''' These two options apply only to the plain-copy path. Copying a converted temp file
		''' always uses OnlyErrorDialogs and ThrowException.
		''' </summary>
		Public Property _CopyFile_UIOption As FileIO.UIOption = FileIO.UIOption.AllDialogs
		Public Property _CopyFile_UICancelOption As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

		Private vDescriptionError() As String
		''' <summary>
		''' Lets callers replace the message texts, indexed by the enum's integer value, e.g.
		''' obj(EnumDescriptionError.FileNotCopied) = "Copy failed".
		''' </summary>
		Default Public WriteOnly Property _DescriptionError(ByVal Type As EnumDescriptionError) As String
			Set(ByVal Value As String)
				vDescriptionError(Type) = Value
			End Set
		End Property

		Public Enum EnumDescriptionError
			FileNotCopied
			FileNotConverted
			UndefinedError
		End Enum

		''' <summary>
		''' FileTemp holds the current conversion's temp path. Length is the source duration in
		''' milliseconds taken from the Duration line, and it is the divisor when progress is
		''' computed.
		''' </summary>
		Private Structure S_Private
			''' <summary>
			''' File temporaneo destinazione
			''' </summary>
			Public FileTemp As String
			Public Length As Int64
		End Structure
		Private stPrivate As S_Private

		Public Property _SleepMS As Int64 = 0

		Public Function _Convert(ByVal SourceFile As String, ByVal TargetFile As String, ByVal sCmdConversion As String, ByVal sArgument As String) As Boolean
			Dim sOutputConversion As String = ""
			Dim bResult As Boolean
			bResult = _Execute_Convert(SourceFile, TargetFile, sCmdConversion, sArgument, sOutputConversion)
			sOutputConversion = ""
			sOutputConversion = Nothing
			Return bResult
		End Function
		Public Function _Convert(ByVal SourceFile As String, ByVal TargetFile As String, ByVal sCmdConversion As String, ByVal sArgument As String, ByRef sCommandOutput As String) As Boolean
			Return _Execute_Convert(SourceFile, TargetFile, sCmdConversion, sArgument, sCommandOutput)
		End Function
		''' <summary>
		''' sCommandOutput receives the command and arguments after placeholder and path
		''' translation, trimmed. On a failed plain copy, the message is built by inserting at
		''' position 0 in reverse order, giving: line break, SourceFile, a space, the FileNotCopied
		''' text, then the exception message or the UndefinedError text.
		''' </summary>
		Private Function _Execute_Convert(ByVal SourceFile As String, ByVal TargetFile As String, ByVal sCmdConversion As String, ByVal sArgument As String, ByRef sCommandOutput As String)
			Dim bResult As Boolean = False
			Dim sbMsgError As New StringBuilder
			Dim sCmd As String

			If String.IsNullOrEmpty(sCmdConversion) Then
				If ZenvaLio._File.modFile._Copy(SourceFile, TargetFile, _CopyFile_UIOption, _CopyFile_UICancelOption) Then
					bResult = True
				Else
					If Not ZenvaLio._Error.modError._Exception Is Nothing Then
						sbMsgError.Append(ZenvaLio._Error.modError._Exception.Message)
					Else
						sbMsgError.Append(vDescriptionError(EnumDescriptionError.UndefinedError))
					End If
					sbMsgError.Insert(0, vDescriptionError(EnumDescriptionError.FileNotCopied))
					sbMsgError.Insert(0, " ")
					sbMsgError.Insert(0, SourceFile)
					sbMsgError.Insert(0, vbCrLf)
					RaiseEvent _evError(sbMsgError.ToString)
				End If
			Else
				' The converter writes to a GUID-named temp file beside the target, keeping the
				' target's extension, so a failed run leaves TargetFile untouched. The full path is
				' in the system's own form, since the converter is another program.
				stPrivate.FileTemp = IO.Path.GetFullPath(ZenvaLio._File.modFile._GetFolderFileName(TargetFile) & "_" & ZenvaLio._Misc.modMiscellaneous._Guid_Get & ZenvaLio._File.modFile._GetExtension(TargetFile))

				' Trasla il comando di conversione con inseriti i file da elaborare
				_TranslateConversion(sCmdConversion, sArgument, SourceFile, stPrivate.FileTemp)

				' Conversion messages start from SourceFile, and the failure text plus a space are
				' inserted before it later.
				sbMsgError.Append(SourceFile)

				' Removes any file already at the temp path, so the size check below reflects only
				' this run.
				ZenvaLio._File.modFile._Delete(stPrivate.FileTemp)
				' Conversione
				Try
					' sCmdConversion now holds the translated command, because
					' _TranslateConversion takes it ByRef.
					sCmd = sCmdConversion
					oProcess._Execute(_SleepMS, sCmd, sArgument)
				Catch ex As Exception
					sbMsgError.Append(vbCrLf)
					sbMsgError.Append(ex.Message)
					ZenvaLio._File.modFile._Delete(stPrivate.FileTemp)
				End Try

				' Success is judged only by the temp file existing with a non-zero size; the
				' process exit code is not read.
				If ZenvaLio._File.modFile._Size(stPrivate.FileTemp) > 0 Then
					If ZenvaLio._File.modFile._Copy(stPrivate.FileTemp, TargetFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
						' Conversione avvenuta con successo
						bResult = True
					Else
						' Errore durante la copia del file
						If Not ZenvaLio._Error.modError._Exception Is Nothing Then
							sbMsgError.Append(vbCrLf)
							sbMsgError.Append(ZenvaLio._Error.modError._Exception.Message)
						End If
						sbMsgError.Insert(0, " ")
						sbMsgError.Insert(0, vDescriptionError(EnumDescriptionError.FileNotCopied))
						RaiseEvent _evError(sbMsgError.ToString)
					End If
				Else
					' Errore durante la conversione del file
					sbMsgError.Insert(0, " ")
					sbMsgError.Insert(0, vDescriptionError(EnumDescriptionError.FileNotConverted))
					RaiseEvent _evError(sbMsgError.ToString)
				End If
				' The temp file is deleted whatever the outcome, so only TargetFile remains.
				ZenvaLio._File.modFile._Delete(stPrivate.FileTemp)
			End If

			' Risultato completo (comando + parametri)
			sCommandOutput = (sCmdConversion & " " & sArgument).Trim

			_Execute_Convert = bResult

			sbMsgError.Clear()
			sbMsgError = Nothing
			stPrivate.FileTemp = ""
			sCmd = ""
			sCmd = Nothing
			stPrivate.FileTemp = Nothing
		End Function
		''' <summary>
		''' Example: arguments "-i ""%1"" ""%2""" become the quoted source path and temp path. A
		''' command "ffmpeg.exe" with _FFMPEG_Path "C:\App" becomes "C:\App\FFMPEG.EXE". The search
		''' ignores case but inserts the uppercase name.
		''' </summary>
		Private Sub _TranslateConversion(ByRef sCmd As String, ByRef sArgument As String, _
																		ByVal SourceFile As String, ByVal TargetFile As String)
			Dim iPos As Int32
			Dim sb As New StringBuilder

			' Ricostruisce gli argomenti con i file sostituiti
			If Not String.IsNullOrEmpty(sArgument) Then
				sb.Clear()
				sb.Append(sArgument)
				sb.Replace("%1", SourceFile)
				sb.Replace("%2", TargetFile)

				sArgument = sb.ToString
			End If

			' Elimina i percorsi dai comandi FFMPEG
			If Not String.IsNullOrEmpty(sCmd) Then
				sb.Clear()
				sb.Append(sCmd)

				' Only the first FFMPEG.EXE is examined; when it starts the command or no backslash
				' precedes it, its 10 characters are replaced by _FFMPEG_Path plus FFMPEG.EXE, so a
				' bare program name gets the configured folder.
				iPos = sb.ToString.ToUpper.IndexOf("FFMPEG.EXE")
				If iPos >= 0 Then
					' A command "tools\ffmpeg.exe" is left as it is, because a backslash comes
					' right before the name.
					If iPos = 0 OrElse sb.Chars(iPos - 1) <> "\" Then
						sb.Remove(iPos, 10)
						sb.Insert(iPos, ZenvaLio._Folder.modFolder._BackslashAdd(_FFMPEG_Path) & "FFMPEG.EXE")
					End If
				End If

				sCmd = sb.ToString
			End If

			sb.Clear()
			sb = Nothing
		End Sub

		''' <summary>
		''' Handles two kinds of ffmpeg lines. "Duration: 00:01:30.50, ..." stores the 11 characters
		''' after the label, converted by _ToMillisecond, as stPrivate.Length; if that fails, Length
		''' is set to 0. A progress line such as "frame= 50 size= 512kB time=00:00:04.00
		''' bitrate=..." becomes an _evPerc value.
		''' </summary>
		Private Sub oProcess__evData(ByVal Data As String) Handles oProcess._evData
			Dim sdataRecv, sStartTime As String
			Dim sPart As String
			Dim sUpper As String

			Dim iPos As Int32

			Dim fPerc As Single
			Dim ilTime As Int64

			sStartTime = ""

			sdataRecv = Data.TrimStart

			If sdataRecv.ToUpper.StartsWith("DURATION: ") Then
				Try
					sPart = "Duration: "
					sStartTime = sdataRecv.Substring(sdataRecv.IndexOf(sPart) + sPart.Length, "00:00:00.00".Length)
				Catch ex As Exception
				End Try

				If Not String.IsNullOrEmpty(sStartTime) Then
					Try
						stPrivate.Length = ZenvaLio._Time.modTime._ToMillisecond(ZenvaLio._Time.modTime.EnumTimeObjectType.String, sStartTime)
					Catch ex As Exception
						stPrivate.Length = 0
					End Try
				Else
					stPrivate.Length = 0
				End If
			Else
				sUpper = sdataRecv.ToUpper
				' Only lines holding size= or Lsize= count as progress lines.
				If (sUpper.StartsWith("SIZE=")) OrElse (sUpper.IndexOf(" SIZE=") > -1) OrElse (sUpper.IndexOf(" LSIZE=") > -1) Then

					iPos = sdataRecv.ToUpper.IndexOf(" TIME=")
					If iPos > -1 Then

						Try
							' The 6 characters are the length of " TIME=". Cutting at the next
							' space then leaves just "00:00:04.00".
							sdataRecv = sdataRecv.Remove(0, iPos + 6).Trim
							' Ottiene la sezione necessaria
							iPos = sdataRecv.IndexOf(" ")
							If iPos > -1 Then
								sdataRecv = sdataRecv.Remove(iPos).Trim
							End If

							iPos = sdataRecv.IndexOf(".")
							If iPos < 0 Then
								iPos = sdataRecv.IndexOf(",")
							End If

							' A time without '.' or ',' is ignored, so no percentage is raised for
							' it.
							If iPos > -1 Then
								ilTime = ZenvaLio._Time.modTime._ToMillisecond(ZenvaLio._Time.modTime.EnumTimeObjectType.String, sdataRecv)
								fPerc = ZenvaLio._Misc.modMiscellaneous._Percentage_Calculate(ilTime, stPrivate.Length)

								RaiseEvent _evPerc(fPerc)
							End If
						Catch ex As Exception
						End Try
					End If
				End If
			End If

			sPart = ""
			sStartTime = ""
			sdataRecv = ""

			sPart = Nothing
			sStartTime = Nothing
			sdataRecv = Nothing
			sUpper = Nothing
		End Sub

		''' <summary>
		''' Runs ffmpeg -i on the file and waits for it to finish. It reads all of standard error
		''' before WaitForExit so a full pipe cannot block the child. It returns 0 when no duration
		''' is found, and stores any exception in modError._Exception.
		''' </summary>
		Public Function _LengthFromFFMPEG(ByVal sFile As String) As Int64
			Dim oProcess As System.Diagnostics.Process = Nothing
			Dim sTime As String
			Dim sRecv, sPart As String
			Dim oProcessOutput As IO.StreamReader = Nothing
			Dim ilTime As Int64, ilOut As Int64 = 0

			' Cleared first, so after the call _Exception reflects only this call.
			ZenvaLio._Error.modError._Exception = Nothing
			oProcess = New Process

			oProcess.StartInfo.CreateNoWindow = True
			oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
			oProcess.StartInfo.UseShellExecute = False
			oProcess.StartInfo.ErrorDialog = False
			oProcess.StartInfo.RedirectStandardError = True

			oProcess.StartInfo.FileName = ZenvaLio._Folder.modFolder._BackslashAdd(_FFMPEG_Path) & "ffmpeg.exe"
			oProcess.StartInfo.Arguments = "-i " & Chr(34) & sFile & Chr(34)

			Try
				Call oProcess.Start()
				oProcessOutput = oProcess.StandardError

				Try
					sRecv = oProcessOutput.ReadToEnd()
				Catch ex As Exception
					sRecv = ""
				End Try

				Call oProcess.WaitForExit()

				sPart = "Duration: "
				sTime = sRecv.Substring(sRecv.IndexOf(sPart) + sPart.Length, "00:00:00.00".Length)
			Catch ex As Exception
				ZenvaLio._Error.modError._Exception = ex
				sTime = ""
			End Try

			If Not String.IsNullOrEmpty(sTime) Then
				Try
					' Drops the separators and appends "0": "00:01:30.50" gives "00013050" & "0" =
					' "000130500", which parses to 130500 and is then converted as a Long time.
					If Not Int64.TryParse(sTime.Substring(0, 2) & sTime.Substring(3, 2) & sTime.Substring(6, 2) & sTime.Substring(9, 2) & "0", ilTime) Then
						ilTime = 0
					End If

					ilOut = ZenvaLio._Time.modTime._ToMillisecond(ZenvaLio._Time.modTime.EnumTimeObjectType.Long, ilTime)
				Catch ex As Exception
					ZenvaLio._Error.modError._Exception = ex
				End Try
			End If

			' ilOut stays 0 if the duration was missing or could not be parsed.
			_LengthFromFFMPEG = ilOut

			If Not oProcess Is Nothing Then
				oProcess.Dispose()
				oProcess = Nothing
			End If

			If Not oProcessOutput Is Nothing Then
				oProcessOutput.Dispose()
				oProcessOutput = Nothing
			End If

			sTime = ""
			sRecv = ""
			sPart = ""

			sTime = Nothing
			sRecv = Nothing
			sPart = Nothing
		End Function
	End Class
End Namespace
