' Runs an external program with no window, waits for it to end while keeping the UI message loop
' running, and passes each non-empty line it writes to _evData. A run reads either standard output
' or standard error, never both. The public class builds a new inner wrapper for every call, runs
' it, then disposes it. The inner class owns the Process and its event wiring. Start failures are
' reported through _evError rather than thrown.
Namespace _ExternalExe
Public Class CExternalExe : Implements IDisposable
    ''' <summary>
    ''' The redirect choice made in the constructor fixes both the stream that is read and the
    ''' handler that is attached. Local_Finalize detaches that same handler.
    ''' </summary>
    Private Class CProcessExternalExe : Implements IDisposable
#Region "Pattern Dispose"
        Private disposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        Private Sub Dispose(ByVal disposing As Boolean)
            If disposed Then Exit Sub
            If disposing Then
                ' Rilascia le risorse qui.
            End If
            ' Rilascia le risorse condivise qui.
            Local_Finalize()
            disposed = True
        End Sub
#End Region

        Public Event _evData(ByVal Data As String)

        Private oProcess As System.Diagnostics.Process = Nothing
        ''' <summary>
        ''' True reads standard output and False reads standard error. The other stream is not
        ''' redirected.
        ''' </summary>
        Private bOutputRedirect As Boolean

        Public Sub New(Optional ByVal bRedirectOutput As Boolean = False)
            Try
                bOutputRedirect = bRedirectOutput

                oProcess = New System.Diagnostics.Process

                ' Stream redirection is only allowed when the shell is not used to start the
                ' process.
                oProcess.StartInfo.UseShellExecute = False

                oProcess.StartInfo.CreateNoWindow = True

                If bOutputRedirect Then
                    oProcess.StartInfo.RedirectStandardOutput = True

                    AddHandler oProcess.OutputDataReceived, AddressOf OutputData_Get
                Else
                    oProcess.StartInfo.RedirectStandardError = True

                    AddHandler oProcess.ErrorDataReceived, AddressOf ErrorData_Get
                End If
            Catch ex As Exception
                ' A failed setup leaves oProcess Nothing, so a later _Execute throws to its caller.
                oProcess = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' When the constructor failed, oProcess is Nothing, so the RemoveHandler call lands in the
        ''' Catch and disposal still completes.
        ''' </summary>
        Private Sub Local_Finalize()
            Try
                If bOutputRedirect Then
                    RemoveHandler oProcess.OutputDataReceived, AddressOf OutputData_Get
                Else
                    RemoveHandler oProcess.ErrorDataReceived, AddressOf ErrorData_Get
                End If
                oProcess.Dispose()
            Catch ex As Exception
            End Try

            oProcess = Nothing
        End Sub

        ''' <summary>
        ''' SleepMS is the pause between checks for exit. With 50, the loop checks about 20 times a
        ''' second; with 0, it loops on DoEvents alone.
        ''' </summary>
        Public Sub _Execute(ByVal SleepMS As Long, ByVal Filename As String, ByVal Arguments As String)
            oProcess.StartInfo.FileName = Filename
            oProcess.StartInfo.Arguments = Arguments

            ' A program that cannot be started throws to the caller, which reports it.
            oProcess.Start()

            Try
                If bOutputRedirect Then
                    ' The line reading can only begin after Start. The data events it raises
                    ' arrive on a background thread, so _evData subscribers may run off the UI
                    ' thread.
                    oProcess.BeginOutputReadLine()
                Else
                    oProcess.BeginErrorReadLine()
                End If

                While Not oProcess.HasExited
                    ' DoEvents keeps the calling form responsive during the wait, but it also lets
                    ' UI events run in the middle of this call.
                    Application.DoEvents()
                    If SleepMS > 0 Then Call System.Threading.Thread.Sleep(CInt(SleepMS))
                End While
                ' The lines still on their way are delivered before the read is stopped.
                oProcess.WaitForExit()
            Catch ex As Exception
            End Try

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
        ''' Output lines go through the same handler as error lines, so both modes raise _evData the
        ''' same way.
        ''' </summary>
        Private Sub OutputData_Get(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs)
            ErrorData_Get(sender, e)
        End Sub

        Private Sub ErrorData_Get(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs)
            Dim Data As String = e.Data

            ' A Nothing value marks the end of the stream. Blank lines are dropped along with it.
            If Not String.IsNullOrEmpty(Data) Then RaiseEvent _evData(Data)

            Data = ""
            Data = Nothing
        End Sub
    End Class

#Region "Pattern Dispose"
    Private disposed As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub Dispose(ByVal disposing As Boolean)
        If disposed Then Exit Sub
        If disposing Then
            ' Rilascia le risorse qui.
        End If
        ' Rilascia le risorse condivise qui.
        Local_Finalize()
        disposed = True
    End Sub
#End Region

    Public Event _evError(ByVal Description As String)
    Public Event _evData(ByVal Data As String)

    ''' <summary>
    ''' With WithEvents, the Handles clause below follows each new wrapper assigned here without
    ''' needing AddHandler.
    ''' </summary>
    Private WithEvents oProcess As CProcessExternalExe

    Public Sub New()
        oProcess = Nothing

        Me._SleepMS = 0
    End Sub

    Private Sub Local_Finalize()
        Try : If oProcess IsNot Nothing Then oProcess.Dispose()
        Catch ex As Exception
        End Try
        oProcess = Nothing
    End Sub

    ''' <summary>
    ''' The poll delay passed to every run. The constructor sets it to 0.
    ''' </summary>
    Public Property _SleepMS As Long

    Public Function _Execute(ByVal FileExe As String, ByVal sArgument As String, Optional ByVal bRedirectOutput As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        ' A Nothing or empty argument string skips the run entirely and returns False without
        ' raising _evError.
        If Not String.IsNullOrEmpty(sArgument) Then
            oProcess = New CProcessExternalExe(bRedirectOutput)

            Try
                oProcess._Execute(Me._SleepMS, FileExe, sArgument)

                ' True means the program was started and waited for. It does not reflect the exit
                ' code.
                bReturn = True
            Catch ex As Exception
                RaiseEvent _evError(ex.Message.ToString)
            End Try
        End If

        ' The wrapper is disposed whether the run succeeded or failed, so each call starts with a
        ' fresh Process.
        Try : If oProcess IsNot Nothing Then oProcess.Dispose()
        Catch ex As Exception
        End Try
        oProcess = Nothing

        Return bReturn
    End Function

    ''' <summary>
    ''' Relays each line from the inner wrapper unchanged.
    ''' </summary>
    Private Sub oProcess__evData(ByVal Data As String) Handles oProcess._evData
        RaiseEvent _evData(Data)
    End Sub
End Class
End Namespace
