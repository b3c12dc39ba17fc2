#Region "  Imports  "

Imports System.Net.Mail


#End Region

Namespace _Mail
    Public Class CMail
        Implements IDisposable

#Region "  IDisposable Support  "

        Private disposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed Then
                If disposing Then
                End If
                Call Local_Finalize()
                Me.disposed = True
            End If
        End Sub

#End Region

#Region "  Declaration  "

#Region "  Enumerations  "

        Public Enum EnumError

            Undefined = 0
            Missing_Smtp = 1
            Missing_From = 2
            Missing_To = 3
        End Enum

        Public Enum EnumStatus

            None = 0
            LoadInProgress = 1
            SendInProgress = 2
            [End] = 3
        End Enum

#End Region

#Region "  Events  "

        Public Event _evError(ByVal Type As EnumError, ByVal ex As Exception)
        Public Event _evStatus(ByVal Status As EnumStatus)
        Public Event _evInformation(ByRef Smtp As SmtpClient, ByRef Mail As MailMessage)
        Public Event _evInitializationCompleted()
        Public Event _evLog(ByVal Mail As MailMessage, ByVal sError As String)

#End Region

#Region "  Properties  "

        Public Property _Smtp As String = "localhost"
        Public Property _MailFrom As String = ""
        Public Property _MailTo As String = ""
        Public Property _MailCc As String = ""
        Public Property _InitializationString As String = ""

#End Region

#End Region

#Region "  Constructors  "

        Public Sub New()
            Me.bgw_Download = New System.ComponentModel.BackgroundWorker
            Me.bgw_Download.WorkerSupportsCancellation = True

            stPrivate.Settings.Smtp = "smtp.gmail.com"
            stPrivate.Settings.MailToCrU = "YOUR_SMTP_USER"
            stPrivate.Settings.MailToCrP = "YOUR_SMTP_PASSWORD"
            stPrivate.Settings.MailToSSL = True
            Me._Smtp = stPrivate.Settings.Smtp

            Call Me._Initialization()
        End Sub

#End Region

#Region "  Finalize  "

        Private Sub Local_Finalize()
            Try
                If Me.bgw_Download.IsBusy Then Me.bgw_Download.CancelAsync()
                Me.bgw_Download.Dispose()
            Catch ex As Exception

            End Try
            Me.bgw_Download = Nothing

            Try
                If stPrivate.Mail IsNot Nothing Then
                    stPrivate.Mail.Dispose()
                    stPrivate.Mail = Nothing
                End If
                If stPrivate.Smtp IsNot Nothing Then
                    stPrivate.Smtp.Dispose()
                    stPrivate.Smtp = Nothing
                End If
            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region "  Functions Public  "

        Public Sub _Initialization(Optional ByVal File As String = "", Optional ByVal Key As String = "", Optional ByVal TimeOut As Long = 20000)
            Try
                stPrivate.Key = Key
                stPrivate.Timeout = TimeOut

                stPrivate.File = File
                If String.IsNullOrEmpty(stPrivate.File) Then stPrivate.File = "http://www.config-host.example/xtcom/xtdata.dat"

                If String.IsNullOrEmpty(Me._InitializationString) Then
                    ' A download still running ends unheard, and a new worker fetches this file.
                    If Me.bgw_Download.IsBusy Then
                        Me.bgw_Download.CancelAsync()
                        Me.bgw_Download = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                    End If
                    Me.bgw_Download.RunWorkerAsync()
                Else
                    Dim value As String = Me._InitializationString
                    Call Me._DecodeString_Extract(value)
                    RaiseEvent _evInitializationCompleted()
                End If

            Catch ex As Exception

            End Try
        End Sub
        Public Sub _Send(ByVal Subject As String, ByVal Body As String)
            Dim bMissing_To As Boolean = False
            Dim iSmtpPort As Integer = 0
            Dim sSmtpHost As String
            Dim Index As Integer
            Dim MailAdd As MailAddress = Nothing
            Dim src() As String = {}
            ' The mail and client of a send still running stay its own until it completes.
            If stPrivate.Smtp IsNot Nothing Then
                RaiseEvent _evError(EnumError.Undefined, New InvalidOperationException("A mail is still being sent"))
                RaiseEvent _evStatus(EnumStatus.End)
                Exit Sub
            End If
            Try
                If Not String.IsNullOrEmpty(Me._Smtp) Then

                    If Not String.IsNullOrEmpty(Me._MailFrom) Then

                        RaiseEvent _evStatus(EnumStatus.LoadInProgress)

                        stPrivate.Mail = New MailMessage
                        stPrivate.Mail.From = New MailAddress(Me._MailFrom)

                        'Chargement des destinataires
                        src = Split(Me._MailTo.Replace(",", ";"), ";")
                        For Index = 0 To (src.Length - 1)
                            If Not String.IsNullOrEmpty(src(Index)) Then
                                MailAdd = New MailAddress(src(Index))
                                stPrivate.Mail.To.Add(MailAdd)
                                MailAdd = Nothing
                                bMissing_To = True
                            End If
                        Next

                        'Chargement des destinataires ' En copie '
                        If Not String.IsNullOrEmpty(Me._MailCc) Then
                            src = Split(Me._MailCc.Replace(",", ";"), ";")
                            For Index = 0 To (src.Length - 1)
                                If Not String.IsNullOrEmpty(src(Index)) Then
                                    MailAdd = New MailAddress(src(Index))
                                    stPrivate.Mail.CC.Add(MailAdd)
                                    MailAdd = Nothing
                                End If
                            Next
                        End If

                        If bMissing_To Then

                            Me.vPorts.Clear()
                            sSmtpHost = Me._Smtp
                            iSmtpPort = 0
                            Call Me._SmtpExplode(sSmtpHost, iSmtpPort) 'explode chaine smtp > hote + port
                            If iSmtpPort > 0 Then Me.vPorts.Add(iSmtpPort)

                            'Configuration du mail
                            stPrivate.Mail.Subject = Subject
                            stPrivate.Mail.Body = Body

                            If iSmtpPort > 0 Then
                                stPrivate.Smtp = New SmtpClient(sSmtpHost, iSmtpPort)
                            Else
                                stPrivate.Smtp = New SmtpClient(sSmtpHost)
                            End If

                            If Not String.IsNullOrEmpty(stPrivate.Settings.MailToCrU) Then
                                stPrivate.Smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                                stPrivate.Smtp.Credentials = New System.Net.NetworkCredential(stPrivate.Settings.MailToCrU, stPrivate.Settings.MailToCrP)
                                stPrivate.Smtp.EnableSsl = stPrivate.Settings.MailToSSL
                            End If

                            RaiseEvent _evInformation(stPrivate.Smtp, stPrivate.Mail)

                            'Envoie du mail
                            RaiseEvent _evStatus(EnumStatus.SendInProgress)
                            AddHandler stPrivate.Smtp.SendCompleted, AddressOf Execute_SendCompleted
                            If Me.vPorts.Count = 0 Then Me.vPorts.Add(stPrivate.Smtp.Port)
                            Call Me._Perform_SendAsync()
                        Else
                            stPrivate.Mail.To.Clear()
                            stPrivate.Mail.Attachments.Clear()
                            stPrivate.Mail.Dispose()
                            stPrivate.Mail = Nothing
                            RaiseEvent _evError(EnumError.Missing_To, Nothing)
                            RaiseEvent _evStatus(EnumStatus.End)
                        End If
                    Else
                        RaiseEvent _evError(EnumError.Missing_From, Nothing)
                        RaiseEvent _evStatus(EnumStatus.End)
                    End If
                Else
                    RaiseEvent _evError(EnumError.Missing_Smtp, Nothing)
                    RaiseEvent _evStatus(EnumStatus.End)
                End If
            Catch ex As Exception
                RaiseEvent _evError(EnumError.Undefined, ex)
                RaiseEvent _evStatus(EnumStatus.End)
            End Try
            src = Nothing

            Erase src
        End Sub

#End Region

#Region "  Functions Private  "

        Private Sub _SmtpExplode(ByRef sSmtp As String, ByRef iPort As Integer)
            Dim src() As String = {}

            iPort = 0

            src = sSmtp.Split(":"c)
            If src.Length > 1 Then
                If IsNumeric(src(src.Length - 1)) Then
                    Try
                        iPort = CInt(Val(src(src.Length - 1)))
                        If iPort < 0 OrElse iPort > 65535 Then
                            iPort = 0
                        Else
                            ReDim Preserve src(0 To (src.Length - 2))
                            sSmtp = Join(src, ":")
                        End If
                    Catch ex As Exception
                        iPort = 0
                    End Try
                End If
            End If

            src = Nothing
        End Sub

#End Region

#Region "  SendAsync  "

        Private WithEvents bgw_Download As System.ComponentModel.BackgroundWorker
        Private vPorts As New List(Of Integer)

        Private Function _Perform_SendAsync() As Boolean
            Dim iPort As Integer

            If Me.vPorts.Count > 0 Then
                Try
                    iPort = Me.vPorts.Item(0)
                    Me.vPorts.RemoveAt(0)
                    If stPrivate.Smtp.Port <> iPort Then stPrivate.Smtp.Port = iPort
                    stPrivate.Smtp.SendAsync(stPrivate.Mail, 1)
                Catch ex As Exception
                    ' A send that fails at once ends as a failed send would.
                    Call Me.Execute_SendCompleted(stPrivate.Smtp, New System.ComponentModel.AsyncCompletedEventArgs(ex, False, Nothing))

                End Try

                Return True
            Else
                Return False
            End If
        End Function

        Private Sub Execute_SendCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
            If Not (e.Error Is Nothing) Then
                If Me._Perform_SendAsync() Then Exit Sub
            End If


            Me.vPorts.Clear()
            If Not (e.Error Is Nothing) Then
                RaiseEvent _evLog(stPrivate.Mail, e.Error.Message.ToString)
            Else
                RaiseEvent _evLog(stPrivate.Mail, "")
            End If

            Try
                stPrivate.Mail.To.Clear()
                stPrivate.Mail.Attachments.Clear()
                stPrivate.Mail.Dispose()
                stPrivate.Mail = Nothing
            Catch ex As Exception

            End Try

            Try
                RemoveHandler stPrivate.Smtp.SendCompleted, AddressOf Execute_SendCompleted
                stPrivate.Smtp.Dispose()
                stPrivate.Smtp = Nothing
            Catch ex As Exception

            End Try

            If Not (e.Error Is Nothing) Then
                Try
                    RaiseEvent _evError(EnumError.Undefined, e.Error)
                Catch ex As Exception

                End Try
            End If

            Try
                RaiseEvent _evStatus(EnumStatus.End)
            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region "  Initialization Download  "

#Region "  Declaration  "

        Private Structure S_Private
            Dim Mail As MailMessage
            Dim Smtp As SmtpClient
            Dim Settings As S_Settings
            Dim Key As String
            Dim File As String
            Dim Timeout As Long
        End Structure

        Private Structure S_Settings
            Dim Smtp As String
            Dim MailToCrU As String
            Dim MailToCrP As String
            Dim MailToSSL As Boolean
        End Structure
        Private stPrivate As S_Private

#End Region

#Region "  Functions  "

        Private Sub _DecodeString(ByVal ValueToDecode As String)
            Dim value As String = ""
            Dim KeyInternal As String = stPrivate.Key

            If String.IsNullOrEmpty(KeyInternal) Then KeyInternal = "YOUR_DECRYPTION_KEY"

            Try
                value = _Crypt.modCrypt._StrDeCryptTripleDES(_Crypt.modCrypt._StrDeCryptHex(ValueToDecode, True), KeyInternal)
            Catch ex As Exception

            End Try

            Me._InitializationString = value
            Call Me._DecodeString_Extract(value)

            KeyInternal = Nothing
            value = Nothing
        End Sub
        Private Sub _DecodeString_Extract(ByVal ValuetoDecode As String)
            Dim value As String
            Dim sInternal As String

            sInternal = ValuetoDecode

            value = _String.modString._ExtractArg(sInternal, "/SMTP", ":")
            If Not String.IsNullOrEmpty(value) Then
                stPrivate.Settings.Smtp = value
                Me._Smtp = stPrivate.Settings.Smtp
            End If

            value = _String.modString._ExtractArg(sInternal, "/FC", ":")
            If Not String.IsNullOrEmpty(value) Then
                stPrivate.Settings.MailToCrU = value
                stPrivate.Settings.MailToCrP = _String.modString._ExtractArg(sInternal, "/P", ":")
                stPrivate.Settings.MailToSSL = _String.modString._ExtractArg(sInternal, "/SSL", ":") <> "0"
            End If
        End Sub

        Private Sub bgw_Download_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Download.DoWork
            Dim BufferFile As String
            Dim BufferData As String = ""

            BufferFile = _Folder.modFolder._Name(_Folder.modFolder.EnumFolder._Temporary) & "Mld_" & _Misc.modMiscellaneous._Guid_Get() & ".dat"

            Try
                My.Computer.Network.DownloadFile(stPrivate.File, BufferFile, "", "", False, CInt(stPrivate.Timeout), True)
                _File.modFile._ReadText(BufferFile, BufferData)
            Catch ex As Exception

            End Try

            _File.modFile._Delete(BufferFile)
            If sender.CancellationPending Then Exit Sub

            Call Me._DecodeString(BufferData)

            RaiseEvent _evInitializationCompleted()

            BufferData = Nothing
            BufferFile = Nothing

            Try
                If Not sender.CancellationPending Then sender.CancelAsync()
            Catch ex As Exception

            End Try
        End Sub

#End Region

#End Region

    End Class
End Namespace
