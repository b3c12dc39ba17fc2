' Runs an external program to completion and forwards each non-empty line it writes as events.
' CExternalExe._Execute builds a fresh nested cProcess for each call. That object starts the
' program with no window, reads either standard output or standard error asynchronously, and pumps
' the message loop until the program exits. Each line passes from cProcess._evDataReceived to
' CExternalExe._evData. After the run the cProcess is disposed and cleared, so every call starts
' from a new process object.
Imports System.Threading

Namespace _ExternalExe
    Public Class CExternalExe
        Implements IDisposable

        ''' <summary>
        ''' Owns one Process object for a single run; the redirect choice made in the constructor
        ''' decides which stream is read, which handler is attached, and which handler is later
        ''' detached and whose read is cancelled.
        ''' </summary>
        Private NotInheritable Class cProcess
            Implements IDisposable

            Private mvarFlagDisposed As Boolean
            '' PROPIEDADES: PRIVADAS
            Private mvarProcess As Process = Nothing
            Private mvarRedirectOutput As Boolean

            '' EVENTOS: PUBLICOS
            Public Event _evDataReceived(ByVal p0 As String)

            '' ESCRIBIR: CLASE
            Sub New(Optional RedirectOutput As Boolean = False)
                Try
                    mvarRedirectOutput = RedirectOutput
                    mvarProcess = New Process
                    ' UseShellExecute must be False for stream redirection to be allowed on the
                    ' process.
                    mvarProcess.StartInfo.UseShellExecute = False
                    mvarProcess.StartInfo.CreateNoWindow = True
                    ' Exactly one stream is redirected: standard output when asked, otherwise
                    ' standard error.
                    If mvarRedirectOutput Then
                        mvarProcess.StartInfo.RedirectStandardOutput = True
                        AddHandler mvarProcess.OutputDataReceived, AddressOf EventHandlerOutputDataReceived
                    Else
                        mvarProcess.StartInfo.RedirectStandardError = True
                        AddHandler mvarProcess.ErrorDataReceived, AddressOf EventHandlerErrorDataReceived
                    End If
                Catch ex As Exception
                    ' When setting up fails, the process field is left as Nothing.
                    mvarProcess = Nothing
                End Try
            End Sub

            '' METODOS: INTERFAZ: System.IDisposable
            Public Sub Dispose() _
                Implements System.IDisposable.Dispose
                '' No cambie este código. Coloque el código de limpieza en el método 'Dispose (Disposing as Boolean)'.
                do_Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            Private Sub do_Dispose(disposing As Boolean)
                ' The flag makes repeated Dispose calls run the cleanup only once; the disposing
                ' argument is not otherwise used.
                If Not Me.mvarFlagDisposed Then
                    Me.do_Dispose()
                    Me.mvarFlagDisposed = True
                End If
            End Sub

            '' MÉTODOS: PRIVADOS
            '' ver VBObjetos (Reglas de DISPOSE)
            Private Sub do_Dispose()
                Try
                    ' Detaches the same handler the constructor attached, chosen by the same flag,
                    ' before disposing the process; any exception here is swallowed and the field
                    ' is still cleared afterwards.
                    If mvarRedirectOutput Then
                        RemoveHandler mvarProcess.OutputDataReceived, AddressOf EventHandlerOutputDataReceived
                    Else
                        RemoveHandler mvarProcess.ErrorDataReceived, AddressOf EventHandlerErrorDataReceived
                    End If
                    mvarProcess.Dispose()
                Catch ex As Exception

                End Try
                mvarProcess = Nothing
            End Sub

            '' MÉTODOS: PÚBLICOS:
            Public Sub _Execute(VBSleepMS As Long, ByVal VBFileName As String, ByVal VBArguments As String)
                Try
                    mvarProcess.StartInfo.FileName = VBFileName
                    mvarProcess.StartInfo.Arguments = VBArguments
                    mvarProcess.Start()
                    If mvarRedirectOutput Then
                        ' Asynchronous reading can only begin after Start, and only on the stream
                        ' that was redirected.
                        mvarProcess.BeginOutputReadLine()
                    Else
                        mvarProcess.BeginErrorReadLine()
                    End If

                    ' Polls HasExited; with VBSleepMS of 0 or less it loops without pausing, while
                    ' a value of 50 sleeps 50 ms per turn between DoEvents calls.
                    Do While Not mvarProcess.HasExited
                        ''Wait
                        Application.DoEvents()
                        ' CInt throws for values above the Integer range; the Catch below absorbs
                        ' that and the wait ends.
                        If VBSleepMS > 0 Then Thread.Sleep(CInt(VBSleepMS))
                    Loop
                Catch ex As Exception

                End Try

                ' Stopping the asynchronous read sits in its own Try, so it runs even when
                ' starting or waiting failed.
                Try
                    If mvarRedirectOutput Then
                        mvarProcess.CancelOutputRead()
                    Else
                        mvarProcess.CancelErrorRead()
                    End If
                Catch ex As Exception

                End Try
            End Sub

            '' MÉTODOS: PRIVADOS
            Private Sub EventHandlerOutputDataReceived(ByVal sender As Object, _
                   ByVal e As System.Diagnostics.DataReceivedEventArgs)
                ' Both streams share one handler, so listeners see the same event whichever stream
                ' was chosen.
                EventHandlerErrorDataReceived(sender, e)
            End Sub

            Private Sub EventHandlerErrorDataReceived(ByVal sender As Object, _
                   ByVal e As System.Diagnostics.DataReceivedEventArgs)
                Dim sLINE As String = e.Data
                ' e.Data is Nothing when the stream closes; those calls and empty lines raise
                ' nothing. These handlers run from the process's asynchronous reader, not
                ' necessarily on the caller's thread.
                If Not String.IsNullOrEmpty(sLINE) Then
                    RaiseEvent _evDataReceived(sLINE)
                End If
                sLINE = String.Empty
                sLINE = Nothing
            End Sub
        End Class

        Private mvarFlagDisposed As Boolean
        ''   PROPIEDADES: PRIVADAS VBProcess
        Private WithEvents oProcess As cProcess
        ''' <summary>
        ''' Milliseconds handed to cProcess as the pause for each turn of its wait loop.
        ''' </summary>
        Private mvar_SleepMS As Long

        '' EVENTOS: PUBLICOS
        Public Event _evError(ByVal Description As String)
        Public Event _evData(ByVal Data As String)

        '' MÉTODOS: INTERFAZ: System.IDisposable
        Public Sub Dispose() _
                Implements System.IDisposable.Dispose
            '' No cambie este código. Coloque el código de limpieza en el método 'Dispose (Disposing as Boolean)'.
            do_Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        '' MÉTODOS: PRIVADOS
        Private Sub do_Dispose(disposing As Boolean)
            If Not Me.mvarFlagDisposed Then
                Me.do_Dispose()
                Me.mvarFlagDisposed = True
            End If
        End Sub

        '' ver VBObjetos (Reglas de DISPOSE)
        Private Sub do_Dispose()
            Try
                If oProcess IsNot Nothing Then oProcess.Dispose()
            Catch ex As Exception

            End Try
            oProcess = Nothing
        End Sub

        '' PUBLICOS PROPIEDAD _SleepMS
        Public Property _SleepMS() As Long
            Get
                Return mvar_SleepMS
            End Get
            Set(ByVal value As Long)
                mvar_SleepMS = value
            End Set
        End Property

        '' PUBLICOS
        Public Function _Execute(ByVal FileExe As String, ByVal sArgument As String, Optional bRedirectOutput As Boolean = False) As Boolean
            Dim bRet As Boolean = False
            If Not String.IsNullOrEmpty(sArgument) Then
                ' bRedirectOutput True reads standard output; False reads standard error.
                oProcess = New cProcess(bRedirectOutput)

                Try
                    oProcess._Execute(_SleepMS, FileExe, sArgument)
                    bRet = True
                Catch ex As Exception
                    RaiseEvent _evError(ex.Message.ToString)
                End Try
            End If

            _Execute = bRet

            ' Disposes and clears the per-call process on every path; in the empty-argument case
            ' the field is Nothing and nothing is disposed.
            Try
                If oProcess IsNot Nothing Then oProcess.Dispose()
            Catch ex As Exception

            End Try
            oProcess = Nothing
        End Function

        '' EVENTOS: PRIVADOS: VBProcess
        Private Sub PrcEventHandlerDataReceived(ByVal Data As String) Handles oProcess._evDataReceived
            ' Relays each line to this object's listeners on whatever thread raised it.
            RaiseEvent _evData(Data)
        End Sub
    End Class
End Namespace
