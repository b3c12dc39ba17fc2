' Detects whether a file's size or timestamp changed since it was last read, checking no more
' often than a set interval. Setting _FileName to a different name, compared case-insensitively,
' calls _LoadInformation. That method stores the size and date obtained from
' modFile._DateTime_Size, records the UTC time and restarts the stopwatch. _IsChanged later
' reloads and compares the fresh values against the stored ones once the stopwatch has passed
' _CheckFileEvery milliseconds.
Imports ZenvaLio._Stuff

Namespace _File
    Public Class CCheckChanged
        Implements IDisposable

        Private mvarFlagDisposed As Boolean

        '' METODOS PUBLICOS ACCIONES
        Public Property _DateTime As String
            Get
                Return mvar_DateTime
            End Get
            Set(value As String)
                mvar_DateTime = value
            End Set
        End Property
        Public Property _FileSize As Long
            Get
                Return mvar_FileSize
            End Get
            Set(value As Long)
                mvar_FileSize = value
            End Set
        End Property
        Public Property _LastCheckFile As Date
            Get
                Return mvar_LastCheckFile
            End Get
            Set(value As Date)
                mvar_LastCheckFile = value
            End Set
        End Property
        Public Property _CheckFileEvery As Long
            Get
                Return mvar_CheckFileEvery
            End Get
            Set(value As Long)
                mvar_CheckFileEvery = value
            End Set
        End Property
        '' Timeout load information
        Public Property _TimeoutLoadInformation As Long
            Get
                Return mvar_TimeoutLoadInformation
            End Get
            Set(value As Long)
                mvar_TimeoutLoadInformation = value
            End Set
        End Property

        '' METODOS PÚBLICOS ACCIONES
        Sub New()
            Const sNULL As String = ""
            Const LNULL As Long = 0
            _DateTime = sNULL
            _FileSize = LNULL
            _LastCheckFile = Nothing
            _CheckFileEvery = LNULL
            ' Defaults to 2000 ms, handed to the size and date lookup on every load.
            _TimeoutLoadInformation = 2000 '' MS
            '' Clases
            mvarItems._FileName = String.Empty
            ' The new stopwatch is not running, so its elapsed time stays 0 and _IsChanged returns
            ' False until _LoadInformation restarts it.
            mvarItems._Stopwatch = New Stopwatch
        End Sub

        '' INTERFAZ: IDisposable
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

        '' PROPIEDAD Define el nombre completo del archivo 
        '' Obtiene latamaño y la fecha del archivo
        Public Property _FileName As String
            Get
                Return mvarItems._FileName
            End Get
            Set(value As String)
                ' The comparison is case-insensitive, so assigning "A.TXT" after "a.txt" keeps the
                ' old values and loads nothing.
                If String.Compare(mvarItems._FileName, value, True) <> 0 Then
                    mvarItems._FileName = value
                    _LoadInformation()
                End If
            End Set
        End Property
        '' SECCION MÉTODOS: PRIVADOS
        '' Clases ver VBObjetos (Reglas de DISPOSE)
        Private mvar_DateTime As String
        Private mvar_FileSize As Long
        Private mvar_LastCheckFile As DateTime
        Private mvar_CheckFileEvery As Long
        Private mvar_TimeoutLoadInformation As Long

        ''' <summary>
        ''' Holds the file name and the stopwatch that times the interval since the last load.
        ''' </summary>
        Private Structure mtp_Items
            Public _FileName As String
            Public _Stopwatch As Stopwatch
        End Structure

        '' Se instancia ( Define Te registro todos los valores en NULOS )
        Private mvarItems As mtp_Items

        '' Se eliminan las variables
        Private Sub do_Dispose()
            ' A failed Reset is swallowed so both fields are cleared in any case.
            Try
                mvarItems._Stopwatch.Reset()
            Catch ex As Exception

            End Try
            mvarItems._Stopwatch = Nothing '' asigna nulo
            mvarItems._FileName = Nothing
        End Sub
        '' Comprueba la modificacion
        Public Function _IsChanged() As Boolean
            Dim bRet As Boolean = False

            Dim VBDate As String = String.Empty

            ' An interval of zero or less disables checking, so the result is always False.
            If _CheckFileEvery > 0 Then
                ' For example, with _CheckFileEvery at 1000, a call 800 ms after the last load
                ' returns False without touching the file, while a call at 1200 ms reloads.
                If mvarItems._Stopwatch.ElapsedMilliseconds > _CheckFileEvery Then
                    Const lNULL As Long = 0
                    Const s_NULL As String = ""
                    Dim VBFileSize As Long = lNULL
                    Dim VBDateTime As String = s_NULL

                    ''' Obtiene La informacion del archivo
                    VBDateTime = _DateTime
                    VBFileSize = _FileSize
                    _LoadInformation()

                    '' Comprueba los cambios en el archivo
                    If VBFileSize <> _FileSize Then
                        bRet = True
                    Else
                        '' Compara las dos fechas obtenidas
                        If String.Compare(_DateTime, VBDateTime) <> 0 Then bRet = True
                    End If ''If ( VBFileSize <> _FileSize )
                End If '' If ( mvarItems._Stopwatch.ElapsedMilliseconds > _CheckFileEvery ) Then
            End If

            VBDate = Nothing

            _IsChanged = bRet
        End Function
        '' MÉTODOS: PUBLICOS
        Public Sub _LoadInformation()
            Dim VBFileName As String = mvarItems._FileName
            ' The current values go in as starting values, and whatever the helper leaves in these
            ' locals is stored back into the properties.
            Dim VBFileSize As Long = _FileSize
            Dim VBDateTime As String = _DateTime

            modFile._DateTime_Size(VBFileName, VBFileSize, VBDateTime, _TimeoutLoadInformation)
            '' Asigna valores
            _DateTime = VBDateTime
            _FileSize = VBFileSize
            _LastCheckFile = Nothing

            '' Obtiene valores
            _LastCheckFile = DateTime.UtcNow
            Call mvarItems._Stopwatch.Restart()
        End Sub
    End Class
End Namespace
