' Provides file helpers for existence, size, product version, timestamps, listing, moving,
' copying, deleting, byte and text I/O, process launch, and expansion of date placeholders in path
' templates. The probes for version, existence, size, listing and timestamps do their real work in
' a private Sub_ routine. The public method either calls that routine directly when the timeout is
' zero or less, or runs it on a new thread joined for that many milliseconds, falling back to an
' empty, zero or False result when Join expires. Many operations call _Exist first with the same
' timeout. Failures are caught rather than thrown: many methods clear
' ZenvaLio._Error.modError._Exception on entry and store any caught exception there, so a caller
' must read that slot before the next call resets it. Names containing '<' or '>' are treated as
' placeholder templates for _CustomizeParametrics and are split by hand instead of with the Path
' methods.
Imports System.Text
Imports System.IO

Namespace _File

''' <summary>モジュールファイル</summary>
Public Module modFile
    ''' <summary>
    ''' Join limit in milliseconds for every shortcut overload that omits a timeout. The _List and
    ''' _ListWithSubFolder shortcuts are the exception: they pass 0 and so run on the calling thread
    ''' with no limit.
    ''' </summary>
    Private Const TimeoutDefault As Integer = 1500      'Timeout

    '***************************************************
    '*ファイルバージョン
    '***************************************************
    ''' <summary>ファイルバージョン</summary>
    ''' <param name="File">ファイル名</param>
    ''' <returns>Success: バージョン</returns>
    Public Function _Version(ByVal File As String) As String
        ' This shortcut spends up to TimeoutDefault on the existence check and up to
        ' TimeoutDefault again on the version read, so it can wait about 3000 ms in total.
        Return _Version(File, TimeoutDefault)
    End Function

    ''' <summary>ファイルバージョン</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Timeout">タイムアウト[msec]</param>
    ''' <returns>Success: バージョン</returns>
    Public Function _Version(ByVal File As String, ByVal Timeout As Long) As String
        'ローカル変数
        Dim th As System.Threading.Thread   'スレッド
        Dim ret As Boolean                  'Timeout未発生
        Dim sVersion As String              'Version
        Dim bEnable As Boolean

        ' The empty string is what comes back for a missing file, a timeout, or an exception while
        ' reading the version resource.
        sVersion = ""

        th = Nothing
        bEnable = True
        'ファイルの存在
        If _Exist(File, Timeout) Then
            If Timeout > 0 Then
                ' The lambda captures the local sVersion, so the ByRef assignment inside
                ' Sub_Version writes this method's variable, and the value is visible here once
                ' Join returns True.
                th = New System.Threading.Thread(Sub() Call Sub_Version(File, sVersion))
                th.Start()
                ' Join waits at most Timeout milliseconds. It returns False when the worker is
                ' still running at that point, and the result is then forced back to empty.
                ret = th.Join(CInt(Timeout))
                If ret = False Then
                    'Timeout発生
                    sVersion = ""
                    'スレッド破棄
                    th.Abort()
                End If
                th = Nothing
            Else
                ' With Timeout zero or less the version is read on the calling thread with no time
                ' limit.
                Call Sub_Version(File, sVersion)
            End If
        End If

        _Version = sVersion

        'メモリの開放
        sVersion = Nothing
        Return _Version
    End Function

    ''' <summary>ファイルのバージョンを取得</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="sVersion">バージョン</param>
    Private Sub Sub_Version(ByVal File As String, ByRef sVersion As String)
        'Catch errors here
        Try
            'バージョン取得
            sVersion = FileVersionInfo.GetVersionInfo(File).ProductVersion
        Catch ex As Exception
            ' Any exception from GetVersionInfo becomes an empty version instead of reaching the
            ' caller.
            sVersion = ""
        End Try
    End Sub

    '***************************************************
    '*ファイルの存在
    '***************************************************
    ''' <summary>ファイルの存在</summary>
    ''' <param name="File">ファイル名</param>
    ''' <returns>Success: ファイル=存在する</returns>
    Public Function _Exist(ByVal File As String) As Boolean
        ' With TimeoutDefault, a path that does not answer within 1500 ms is reported as not
        ' existing.
        Return _Exist(File, TimeoutDefault)
    End Function

    ''' <summary>ファイルの存在</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Timeout">タイムアウト[msec]</param>
    ''' <returns>Success: ファイル=存在する</returns>
    Public Function _Exist(ByVal File As String, ByVal Timeout As Long) As Boolean
        Dim th As System.Threading.Thread   'スレッド
        Dim ret As Boolean                  'Timeout未発生
        Dim bExists As Boolean

        ' Starts as True. The worker overwrites it with the real answer, the timeout path forces
        ' it to False, and the direct call always assigns it inside Sub_Exist.
        bExists = True

        th = Nothing
        ' Timeout above zero runs the check on a worker thread bounded by Join; zero or less
        ' checks inline and can block for as long as the file system takes.
        If Timeout > 0 Then
            Try
                ' The lambda captures bExists, so the ByRef write in Sub_Exist reaches this
                ' method's local variable.
                th = New System.Threading.Thread(Sub() Call Sub_Exist(File, bExists))
                th.Start()
                ret = th.Join(CInt(Timeout))
                ' When Join gives up, the file is reported as missing whatever the worker might
                ' still find.
                If ret = False Then
                    'Timeout発生
                    bExists = False
                    'スレッド破棄
                    th.Abort()
                End If
            Catch ex As Exception
            End Try
            th = Nothing
        Else
            Call Sub_Exist(File, bExists)
        End If

        _Exist = bExists

        Return _Exist
    End Function

    ''' <summary>ファイルの存在</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="bExists">ファイル存在</param>
    Private Sub Sub_Exist(ByVal File As String, ByRef bExists As Boolean)
        'Catch errors here
        Try
            ' An exception from FileExists, for example on a malformed path, counts as the file
            ' not existing.
            bExists = My.Computer.FileSystem.FileExists(File)
        Catch ex As Exception
            bExists = False
        End Try
    End Sub

    '***************************************************
    '*ファイルサイズ
    '***************************************************
    ''' <summary>ファイルサイズの取得</summary>
    ''' <param name="File">ファイル名</param>
    ''' <returns>Success: ファイルサイズ (Error時 = 0)</returns>
    Public Function _Size(ByVal File As String) As Long
        ' Both the existence check and the size read use TimeoutDefault, each bounded separately.
        Return _Size(File, TimeoutDefault)
    End Function

    ''' <summary>ファイルサイズの取得</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <returns>Success: ファイルサイズ (Error時 = 0)</returns>
    Public Function _Size(ByVal File As String, ByVal TimeOut As Long) As Long
        Dim lSize As Long

        ' A result of 0 covers a missing file, an empty file, a timeout and a failed read alike.
        ' Because the existence check and the size read each get the full TimeOut, the call can
        ' wait up to twice TimeOut, for example 3000 ms with the default.
        lSize = 0
        If _Exist(File, TimeOut) Then
            lSize = _Execute_Size(File, TimeOut)
        End If

        Return lSize
    End Function

    ''' <summary>ファイルサイズの取得実態</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <returns>Success: ファイルサイズ (Error時 = 0)</returns>
    Private Function _Execute_Size(ByVal File As String, ByVal TimeOut As Long) As Long
        Dim th As System.Threading.Thread   'スレッド
        Dim ret As Boolean                  'Timeout未発生
        Dim lSize As Long

        lSize = 0
        th = Nothing

        'エラーリセット
        ZenvaLio._Error.modError._Exception = Nothing

        ' The module error slot was cleared just above. After this call it holds only an exception
        ' raised by GetFileInfo, or Nothing, since a timeout records no exception.
        If TimeOut > 0 Then
            'あり
            th = New System.Threading.Thread(Sub() Call Sub_Size(File, lSize))
            th.Start()
            ret = th.Join(CInt(TimeOut))
            If ret = False Then
                'Timeout発生
                lSize = 0
                'スレッド破棄
                th.Abort()
            End If
            th = Nothing
        Else
            'なし
            Call Sub_Size(File, lSize)
        End If

        _Execute_Size = lSize

        Return _Execute_Size
    End Function

    ''' <summary>ファイルサイズの取得実態</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="lSize">ファイルサイズ</param>
    Private Sub Sub_Size(ByVal File As String, ByRef lSize As Long)
        'Catch errors here
        Try
            ' On exception lSize keeps the value it came in with (0 from _Execute_Size), and the
            ' exception is stored in the module error slot instead of being thrown.
            lSize = My.Computer.FileSystem.GetFileInfo(File).Length
        Catch ex As Exception
            ZenvaLio._Error.modError._Exception = ex
        End Try
    End Sub

    '***************************************************
    '*ファイルの実行と待機
    '***************************************************
    ''' <summary>ファイルの実行と待機</summary>
    ''' <param name="Filename">ファイル名</param>
    ''' <param name="Arguments">引数</param>
    ''' <param name="iWindowStyle">ウィンドウの状態</param>
    ''' <returns>Success: 成功</returns>
    Public Function _RunAndWait(ByVal Filename As String, _
                                ByVal Arguments As String, _
                                Optional ByVal iWindowStyle As System.Diagnostics.ProcessWindowStyle = ProcessWindowStyle.Normal) As Boolean
        ' Declared outside the Try so the release block below can dispose the process whether or
        ' not the Try finished.
        Dim Proc As Process = Nothing       'プロセス

        ' The result stays False unless the process starts and exits with code 0. A non-zero exit
        ' code or any exception while creating or starting the process gives False.
        _RunAndWait = False

        'Catch errors here
        Try
            'プロセスの生成
            Proc = New Process
            'プロセスに渡す処理を格納しておく変数を作成する
            Proc.StartInfo.FileName = Filename
            'コマンドラインオプションの指定
            Proc.StartInfo.Arguments = Arguments
            'ウィンドウの状態を設定する
            Proc.StartInfo.WindowStyle = iWindowStyle

            'プロセスの起動
            Proc.Start()
            'アプリケーションが閉じられるまで待機する
            Proc.WaitForExit()
            ' WaitForExit is called without a limit, so the calling thread is blocked until the
            ' launched program ends. ExitCode is read before Close because Close releases the
            ' handle that the exit code comes from.
            Dim ExitCode As Integer = Proc.ExitCode     '戻り値
            Proc.Close()
            _RunAndWait = If(ExitCode = 0, True, False)
        Catch ex As Exception
        End Try

        'プロセスの開放
        Try
            If Proc IsNot Nothing Then
                ' Dispose runs in its own Try, so a failure there cannot change the result already
                ' set. It also covers the path where an exception skipped Close.
                Call Proc.Dispose()
            End If
        Catch ex As Exception
        End Try
        Proc = Nothing

        Return _RunAndWait
    End Function

    '***************************************************
    '*ファイルの実行
    '***************************************************
    ''' <summary>ファイルの実行</summary>
    ''' <param name="Filename">ファイル名</param>
    ''' <param name="Arguments">引数</param>
    ''' <param name="iWindowStyle">ウィンドウの状態</param>
    ''' <returns>Success: 成功</returns>
    Public Function _Run(ByVal Filename As String, _
                    ByVal Arguments As String, _
                    Optional ByVal iWindowStyle As System.Diagnostics.ProcessWindowStyle = ProcessWindowStyle.Normal) As Boolean
        Dim Proc As Process = Nothing

        _Run = False

        'Catch errors here
        Try
            'プロセスの生成
            Proc = New Process
            'プロセスに渡す処理を格納しておく変数を作成する
            Proc.StartInfo.FileName = Filename
            'コマンドラインオプションの指定
            Proc.StartInfo.Arguments = Arguments
            'ウィンドウの状態を設定する
            Proc.StartInfo.WindowStyle = iWindowStyle
            'プロセスの起動
            Proc.Start()
            ' Close releases only this object's resources; the started process keeps running. True
            ' here means only that Start did not throw.
            Proc.Close()
            _Run = True
        Catch ex As Exception
        End Try

        'プロセスの開放
        Try
            If Proc IsNot Nothing Then
                Call Proc.Dispose()
            End If
        Catch ex As Exception
        End Try
        Proc = Nothing

        Return _Run
    End Function

    '***************************************************
    '*拡張子の変換
    '***************************************************
    ''' <summary>拡張子の変換</summary>
    ''' <param name="File">ファイル名</param>
    ''' <returns>Success: 拡張子</returns>
    Public Function _GetExtension(ByVal File As String) As String
        Dim iPos As Integer
        Dim Extension As String

        ' The result is empty for Nothing, for an empty name, when no extension is found, or when
        ' an exception occurs.
        Extension = ""
        If Not String.IsNullOrEmpty(File) Then
            'Catch errors here
            Try
                ' A name with '<' or '>' is a placeholder template, so its extension is found by
                ' scanning for the last dot instead of calling Path.GetExtension.
                If File.IndexOf("<") >= 0 OrElse File.IndexOf(">") >= 0 Then
                    'パラメトリックパスの場合

                    'ドットの位置の取得
                    iPos = File.LastIndexOf(".")

                    'ドットの発見の場合
                    If iPos > File.LastIndexOfAny(New Char() {"\"c, "/"c}) Then
                        ' The dot must come after the last '\' or '/', otherwise it belongs to a
                        ' folder name. In 'C:\v1.2\<yyyy>' the dot at index 5 precedes the
                        ' separator at 7, so the result stays empty, while 'C:\Log\<yyyy>.txt'
                        ' yields '.txt'. The dot is included, as Path.GetExtension does.
                        Extension = File.Substring(iPos)
                    End If
                Else
                    'パラメトリックパスでない場合
                    Extension = Path.GetExtension(File)
                End If
            Catch ex As Exception
            End Try
        End If

        _GetExtension = Extension

        Return _GetExtension
    End Function

    '***************************************************
    '*ファイルのフォルダー名(バックスラッシュ付き)への変換
    '***************************************************
    ''' <summary>ファイルのフォルダー名(バックスラッシュ付き)への変換</summary>
    ''' <param name="File">ファイル名</param>
    ''' <returns>Success: フォルダー名</returns>
    Public Function _GetFolder(ByVal File As String) As String
        Dim iPos As Integer
        Dim sFolder As String

        ' The result is empty for Nothing, for an empty name, or when an exception occurs.
        sFolder = ""
        If Not String.IsNullOrEmpty(File) Then
            'Catch errors here
            Try
                ' For templates only '\' counts as a separator here, whereas _GetExtension also
                ' accepts '/'.
                If File.IndexOf("<") >= 0 OrElse File.IndexOf(">") >= 0 Then
                    'ウィンドウズのファイルセパレータの位置の取得
                    iPos = File.LastIndexOf("\")
                    'バックスラッシュの発見の場合
                    If iPos > 0 Then
                        ' iPos must be above 0, so a name with no backslash, or only one at the
                        ' very start, gives an empty folder. For 'C:\Log\<yyyy>.csv', iPos is 6
                        ' and 'C:\Log' is handed to _BackslashAdd.
                        sFolder = ZenvaLio._Folder.modFolder._BackslashAdd(File.Substring(0, iPos))
                    End If
                Else
                    ' For an ordinary path, Path.GetDirectoryName supplies the folder, for example
                    ' 'C:\Log' for 'C:\Log\a.csv', and it also passes through _BackslashAdd.
                    sFolder = ZenvaLio._Folder.modFolder._BackslashAdd(Path.GetDirectoryName(File))
                End If
            Catch ex As Exception
            End Try
        End If

        _GetFolder = sFolder

        Return _GetFolder
    End Function

    '***************************************************
    '*ファイル(拡張子付き)の抽出
    '***************************************************
    ''' <summary>ファイル(拡張子付き)の抽出</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="bWithExtension">拡張子</param>
    ''' <returns>Success: ファイル</returns>
    Public Function _GetFileName(ByVal File As String, Optional bWithExtension As Boolean = True) As String
        Dim iPos As Integer
        Dim sFile As String

        ' The result is empty for Nothing, for an empty name, or when an exception occurs.
        sFile = ""
        If Not String.IsNullOrEmpty(File) Then
            'Catch errors here
            Try
                ' For templates only '\' separates folders, matching _GetFolder, so the two
                ' results split the same name at the same place.
                If File.IndexOf("<") >= 0 OrElse File.IndexOf(">") >= 0 Then
                    'パラメトリックパスの場合

                    'ウィンドウズのファイルセパレータの位置の取得
                    iPos = File.LastIndexOf("\")

                    '最終セパレータ発見の場合、左側を削除
                    If iPos >= 0 Then
                        ' Everything up to and including the last backslash is dropped, so
                        ' 'C:\Log\<yyyy>.csv' becomes '<yyyy>.csv'. With no backslash the whole
                        ' name is kept.
                        File = File.Substring(iPos + 1)
                    End If

                    '拡張子含む decision
                    If bWithExtension Then
                        sFile = File
                    Else
                        'ドットの位置の取得
                        iPos = File.LastIndexOf(".")
                        'ドットが発見の場合、右側を削除
                        If iPos > 0 Then
                            ' The name is cut at its last dot: '<yyyy>.csv' becomes '<yyyy>', and
                            ' 'a.b.csv' becomes 'a.b'.
                            File = File.Substring(0, iPos)
                        Else
                            '先頭にある場合
                            If iPos = 0 Then
                                ' A name whose last dot is its first character, such as '.csv',
                                ' leaves nothing when the extension is removed.
                                File = ""
                            End If
                        End If
                        sFile = File
                    End If
                Else
                    If bWithExtension Then
                        ' Ordinary paths go through the Path methods, which treat both '\' and '/'
                        ' as separators.
                        sFile = Path.GetFileName(File)
                    Else
                        sFile = Path.GetFileNameWithoutExtension(File)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        _GetFileName = sFile

        Return _GetFileName
    End Function

    '***************************************************
    '*フォルダを含むファイル名の取得(拡張子なし)
    '***************************************************
    Public Function _GetFolderFileName(ByVal File As String) As String
        ' Joins the folder from _GetFolder with the extensionless name from _GetFileName.
        ' 'C:\Log\a.csv' gives the folder text followed by 'a', and any part that fails
        ' contributes an empty string.
        Return _GetFolder(File) & _GetFileName(File, False)
    End Function


    '***************************************************
    '*ファイルの移動
    '***************************************************
    ''' <summary>ファイルの移動</summary>
    ''' <param name="Source">元</param>
    ''' <param name="Target">先</param>
    ''' <returns>成功</returns>
    Public Function _Move(ByVal Source As String, ByVal Target As String) As Boolean
        ' The existence check and the target delete each get TimeoutDefault.
        Return _Move(Source, Target, TimeoutDefault)
    End Function

    ''' <summary>ファイルの移動</summary>
    ''' <param name="Source">元</param>
    ''' <param name="Target">先</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <returns>成功</returns>
    Public Function _Move(ByVal Source As String, ByVal Target As String, ByVal TimeOut As Long) As Boolean
        ' The target is deleted once the source is found, so a missing source leaves the target
        ' and returns False.
        _Move = False

        'ファイルの存在
        If _Exist(Source, TimeOut) Then
            '先の削除
            Call _Delete(Target, TimeOut)
            'エラーリセット
            ZenvaLio._Error.modError._Exception = Nothing
            'Catch errors here
            Try
                ' The two-argument MoveFile does not overwrite, which is why the target was
                ' deleted first. If that delete failed, for example because the target is open,
                ' the move throws here and its exception is what the module slot keeps, since the
                ' slot was reset after the delete.
                My.Computer.FileSystem.MoveFile(Source, Target)
                _Move = True
            Catch ex As Exception

                'エラー発生
                ZenvaLio._Error.modError._Exception = ex
                _Move = False

            End Try
        End If

        Return _Move
    End Function

    '***************************************************
    '*ファイルの移動 with ProgressBar
    '***************************************************
    ''' <summary>ファイルの移動 with ProgressBar</summary>
    ''' <param name="Source">元</param>
    ''' <param name="Target">先</param>
    ''' <param name="showUI">プログレス表示オプション</param>
    ''' <param name="onUserCancel">キャンセルオプション</param>
    ''' <returns>成功</returns>
    ''' <remarks>ファイルの移動 with ProgressBar</remarks>
    Public Function _MoveWithProgressBar(ByVal Source As String, _
                                         ByVal Target As String, _
                                         ByVal showUI As Microsoft.VisualBasic.FileIO.UIOption, _
                                         ByVal onUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption) As Boolean
        ' Uses the same timeout defaults as _Move.
        Return _MoveWithProgressBar(Source, Target, TimeoutDefault, showUI, onUserCancel)
    End Function

    ''' <summary>ファイルの移動 with ProgressBar</summary>
    ''' <param name="Source">元</param>
    ''' <param name="Target">先</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <param name="showUI">プログレス表示オプション</param>
    ''' <param name="onUserCancel">キャンセルオプション</param>
    ''' <returns>成功</returns>
    ''' <remarks>ファイルの移動 with ProgressBar</remarks>
    Public Function _MoveWithProgressBar(ByVal Source As String, _
                                         ByVal Target As String, _
                                         ByVal TimeOut As Long, _
                                         ByVal showUI As Microsoft.VisualBasic.FileIO.UIOption, _
                                         ByVal onUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption) As Boolean
        ' Unlike _Move, the target is deleted before the source is checked. A missing source
        ' therefore still removes an existing target and the call returns False.
        _MoveWithProgressBar = False

        '先の削除
        Call _Delete(Target, TimeOut)

        'ファイルの存在
        If _Exist(Source, TimeOut) Then
            'エラーリセット
            ZenvaLio._Error.modError._Exception = Nothing
            'Catch errors here
            Try
                ' showUI may display the shell progress dialog. With UICancelOption.ThrowException
                ' a user cancel arrives as an exception and gives False, while DoNothing lets
                ' MoveFile return normally, so True is returned.
                My.Computer.FileSystem.MoveFile(Source, Target, showUI, onUserCancel)
                _MoveWithProgressBar = True
            Catch ex As Exception

                'エラー発生
                ZenvaLio._Error.modError._Exception = ex
                _MoveWithProgressBar = False

            End Try
        End If

        Return _MoveWithProgressBar
    End Function


    '***************************************************
    '*ファイルリストアップ ※注 数百GBになると数十秒かかります
    '***************************************************
    ''' <summary>ファイルリストアップ ※注 数百GBになると数十秒かかります</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="vArray">リストアップされたファイル</param>
    Public Sub _List(ByVal File As String, ByRef vArray As String())
        ' Passes 0 instead of TimeoutDefault, so the listing runs on the calling thread with no
        ' time limit.
        _List(File, vArray, 0L)
    End Sub

    ''' <summary>ファイルリストアップ ※注 数百GBになると数十秒かかります</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="vArray">リストアップされたファイル</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    Public Sub _List(ByVal File As String, ByRef vArray As String(), ByVal TimeOut As Long)
        ' File combines a folder and a search pattern, for example 'C:\Data\*.csv'. _GetFolder
        ' supplies the folder and _GetFileName the pattern '*.csv'.
        Call _Execute_List(File, vArray, TimeOut, False)
    End Sub

    ''' <summary>ファイルリストアップ(再帰モード) ※注 数百GBになると数十秒かかります</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="vArray">リストアップされたファイル</param>
    Public Sub _ListWithSubFolder(ByVal File As String, ByRef vArray As String())
        ' Passes 0, so the recursive listing also runs inline with no time limit.
        _ListWithSubFolder(File, vArray, 0L)
    End Sub

    ''' <summary>ファイルリストアップ(再帰モード) ※注 数百GBになると数十秒かかります</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="vArray">リストアップされたファイル</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    Public Sub _ListWithSubFolder(ByVal File As String, ByRef vArray As String(), ByVal TimeOut As Long)
        Call _Execute_List(File, vArray, TimeOut, True)
    End Sub

    ''' <summary>
    ''' Worker for _Execute_List that appends the results of one Directory.GetFiles call to oList.
    ''' Any exception, such as a missing folder or a denied subfolder met while searching
    ''' AllDirectories, is swallowed, and oList then gets no entries from this call.
    ''' </summary>
    Private Sub Sub_List(ByVal File As String, ByVal bSubFolder As Boolean, ByRef oList As List(Of String))
        'ローカル変数
        Dim vArray() As String      'リストアップされたファイル

        'リストアップ
        vArray = New String() {}
        Try
            If bSubFolder Then
                ' AllDirectories searches every subfolder below the folder, using the pattern
                ' taken from the file-name part with its extension.
                vArray = System.IO.Directory.GetFiles(_GetFolder(File), _GetFileName(File), System.IO.SearchOption.AllDirectories)
            Else
                vArray = System.IO.Directory.GetFiles(_GetFolder(File), _GetFileName(File), System.IO.SearchOption.TopDirectoryOnly)
            End If

            ' oList refers to the caller's list object, so AddRange fills the same list the caller
            ' holds.
            Call oList.AddRange(vArray)
        Catch ex As Exception
        End Try

        'メモリの開放
        vArray = Nothing
    End Sub

    ''' <summary>実態処理</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="vArray">リストアップされたファイル</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <param name="bSubFolder">サブディレクトリを含める=True</param>
    Private Sub _Execute_List(ByVal File As String, ByRef vArray As String(), ByVal TimeOut As Long, ByVal bSubFolder As Boolean)
        'ローカル変数
        Dim th As System.Threading.Thread   'スレッド
        Dim ret As Boolean                  'Timeout未発生
        Dim lMaxTiming As Long              'Bypass Error
        Dim oList As List(Of String)

        '初期設定
        th = Nothing
        lMaxTiming = 0

        oList = New List(Of String)
        vArray = Nothing
        vArray = Nothing       'erase some old values
        ' vArray is always left as a non-null array. It is empty unless paths were collected,
        ' including when File is empty, the listing failed or the worker timed out.
        vArray = New String() {}
        'エラーリセット
        ZenvaLio._Error.modError._Exception = Nothing
        If Not String.IsNullOrEmpty(File) Then
            'リストの生成
            If TimeOut > 0 Then
                'スレッドの生成
                Dim oWorkList As List(Of String) = oList
                ' oWorkList refers to the same list object as oList, so the worker's additions
                ' appear in oList unless the timeout path below replaces oList.
                th = New System.Threading.Thread(Sub() Call Sub_List(File, bSubFolder, oWorkList))
                'スレッドの開始
                th.Start()
                'スレッドの待機
                ret = th.Join(CInt(TimeOut))
                'Timeout発生
                If ret = False Then
                    ' A timeout returns an empty array; the worker keeps adding to its own list.
                    oList = New List(Of String)

                    'スレッド破棄
                    th.Abort()
                End If
                ' With TimeOut zero or less the listing runs on this thread; large trees can take
                ' a long time.
                th = Nothing
            Else
                Call Sub_List(File, bSubFolder, oList)
            End If

            If oList.Count > 0 Then
                ' ToArray copies the paths, so clearing oList below does not affect the array
                ' handed back.
                vArray = oList.ToArray
            End If
        End If

        oList.Clear()
        oList = Nothing
    End Sub

    '***************************************************
    '*ファイル日付とサイズ
    '***************************************************
    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="DateTime">DateTime</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String)
        ' String form of the result: it uses LastWriteTimeUTC and TimeoutDefault, and the text is
        ' the 'yyyyMMdd HHmmss' value built in Sub_DateTime.
        _DateTime_Size(File, Size, DateTime, EnumFileDateTime.LastWriteTimeUTC, TimeoutDefault)
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="DateTime">DateTime</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String, ByVal TimeOut As Long)
        _DateTime_Size(File, Size, DateTime, EnumFileDateTime.LastWriteTimeUTC, TimeOut)
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="DateTime">DateTime</param>
    ''' <param name="Type">EnamDateTime</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String, ByVal Type As EnumFileDateTime)
        _DateTime_Size(File, Size, DateTime, Type, TimeoutDefault)
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="DateTime">DateTime</param>
    ''' <param name="Type">EnamDateTime</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef DateTime As String, ByVal Type As EnumFileDateTime, ByVal TimeOut As Long)
        Dim dDateTime As Date

        'サイズと日付時刻
        If _Exist(File, TimeOut) Then
            ' Size and date are read as separate bounded steps after the existence check, each
            ' with its own TimeOut, so the call can wait up to three times TimeOut. dDateTime only
            ' receives the Date, which this overload discards.
            Size = _Execute_Size(File, TimeOut)
            DateTime = _Execute_DateTime(File, Type, dDateTime, TimeOut)
        Else
            ' A missing file, or an existence check that timed out, gives size 0 and empty text.
            Size = 0
            DateTime = ""
        End If

        'メモリの開放
        dDateTime = Nothing
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="dDateTime">dDateTime</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date)
        ' Date form of the result, with LastWriteTimeUTC and TimeoutDefault.
        _DateTime_Size(File, Size, dDateTime, EnumFileDateTime.LastWriteTimeUTC, TimeoutDefault)
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="dDateTime">dDateTime</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date, ByVal TimeOut As Long)
        Call _DateTime_Size(File, Size, dDateTime, EnumFileDateTime.LastWriteTimeUTC, TimeOut)
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="dDateTime">dDateTime</param>
    ''' <param name="Type">EnamDateTime</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date, ByVal Type As EnumFileDateTime)
        Call _DateTime_Size(File, Size, dDateTime, Type, TimeoutDefault)
    End Sub

    ''' <summary>ファイル日付とサイズ</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Size">Size</param>
    ''' <param name="dDateTime">dDateTime</param>
    ''' <param name="Type">EnamDateTime</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    Public Sub _DateTime_Size(ByVal File As String, ByRef Size As Long, ByRef dDateTime As Date, ByVal Type As EnumFileDateTime, ByVal TimeOut As Long)
        Dim sDateTime As String

        'サイズと日付時刻
        If _Exist(File, TimeOut) Then
            ' Here the Date comes back through dDateTime and the text is discarded. The caller's
            ' incoming dDateTime seeds _Execute_DateTime, so a lookup that throws leaves it
            ' unchanged, while a timeout sets it to Nothing.
            Size = _Execute_Size(File, TimeOut)
            sDateTime = _Execute_DateTime(File, Type, dDateTime, TimeOut)
        Else
            Size = 0
            ' Nothing for a Date is the default value, Date.MinValue.
            dDateTime = Nothing
        End If

        'メモリの開放
        sDateTime = Nothing
    End Sub

    '***************************************************
    '*ファイル日付
    '***************************************************
    ''' <summary>ファイル日付</summary>
    ''' <param name="File">ファイル名</param>
    ''' <returns>Success: 日付時刻</returns>
    Public Function _DateTime(ByVal File As String) As String
        ' The text form uses the last write time in UTC and TimeoutDefault.
        Return _DateTime(File, EnumFileDateTime.LastWriteTimeUTC, TimeoutDefault)
    End Function

    ''' <summary>ファイル日付</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <returns>Success: 日付時刻</returns>
    Public Function _DateTime(ByVal File As String, ByVal TimeOut As Long) As String
        Return _DateTime(File, EnumFileDateTime.LastWriteTimeUTC, TimeOut)
    End Function

    ''' <summary>ファイル日付</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Type">EnamDateTime</param>
    ''' <returns>Success: 日付時刻</returns>
    Public Function _DateTime(ByVal File As String, ByVal Type As EnumFileDateTime) As String
        Return _DateTime(File, Type, TimeoutDefault)
    End Function

    ''' <summary>ファイル日付</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Type">EnamDateTime</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <returns>Success: 日付時刻</returns>
    Public Function _DateTime(ByVal File As String, ByVal Type As EnumFileDateTime, ByVal TimeOut As Long) As String
        Dim sDateTime As String
        Dim dDateTime As Date

        ' The result is empty when the file is missing, the lookup failed or it timed out.
        ' Otherwise it is 15 characters from Sub_DateTime: 8 date digits, a space and 6 time
        ' digits.
        sDateTime = ""

        If _Exist(File, TimeOut) Then
            'ファイルの日付時刻の取得
            sDateTime = _Execute_DateTime(File, Type, dDateTime, TimeOut)
        End If

        _DateTime = sDateTime

        'メモリの開放
        dDateTime = Nothing
        Return _DateTime
    End Function

    ''' <summary>ファイル日付時刻の取得実態</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Type">EnamDateTime</param>
    ''' <param name="dDateTime">ExcludeファイルにDateがある時、日付。比較に使用</param>
    ''' <param name="TimeOut">タイムアウト[msec]</param>
    ''' <returns>Success: 日付時刻</returns>
    Private Function _Execute_DateTime(ByVal File As String, ByVal Type As EnumFileDateTime, ByRef dDateTime As Date, ByVal TimeOut As Long) As String
        'ローカル変数
        Dim th As System.Threading.Thread   'スレッド
        Dim ret As Boolean                  'Timeout未発生
        ' oList is a one-slot box for the Date. The ByRef parameter dDateTime cannot be used
        ' inside a lambda, so the worker writes oList(0) and the value is copied back after Join.
        Dim oList As List(Of Date)
        Dim sDateTime As String

        sDateTime = ""
        th = Nothing

        oList = New List(Of Date)

        ' Seeding the slot with the caller's value means that when Sub_DateTime throws before
        ' assigning it, the caller's dDateTime comes back unchanged.
        oList.Add(dDateTime)

        'ファイルの日付時刻の取得
        If TimeOut > 0 Then
            'スレッドの生成
            th = New System.Threading.Thread(Sub() Call Sub_DateTime(File, Type, oList, sDateTime))
            'スレッドの開始
            th.Start()
            'スレッドの待機
            ret = th.Join(CInt(TimeOut))
            'Timeout発生
            If ret = False Then
                ' On timeout both outputs are reset: the text to empty and the Date to Nothing.
                sDateTime = ""
                oList(0) = Nothing
                'スレッド破棄
                th.Abort()
            End If
            th = Nothing
        Else
            Call Sub_DateTime(File, Type, oList, sDateTime)
        End If

        ' Copies the boxed Date back to the ByRef parameter on every path: timeout, inline call or
        ' worker.
        dDateTime = oList(0)

        _Execute_DateTime = sDateTime

        'メモリの開放
        oList.Clear()
        oList = Nothing
        sDateTime = Nothing
        Return _Execute_DateTime
    End Function

    ''' <summary>ファイルの日付時刻を取得</summary>
    ''' <param name="File">ファイル名</param>
    ''' <param name="Type">EnamDateTime</param>
    ''' <param name="oList">ExcludeファイルにDateがある時、日付。比較に使用</param>
    ''' <param name="sDateTime">D日付時刻</param>
    Private Sub Sub_DateTime(ByVal File As String, ByVal Type As EnumFileDateTime, ByRef oList As List(Of Date), ByRef sDateTime As String)
        Dim sbDateTime As New StringBuilder
        Dim dDateTime As Date

        ' Stays Nothing when Type matches none of the six Cases below.
        dDateTime = Nothing

        'Catch errors here
        Try
            'ファイルの日付の取得
            Select Case Type
                Case EnumFileDateTime.CreationTime
                    dDateTime = System.IO.File.GetCreationTime(File)
                Case EnumFileDateTime.LastWriteTime
                    dDateTime = System.IO.File.GetLastWriteTime(File)
                Case EnumFileDateTime.LastAccessTime
                    dDateTime = System.IO.File.GetLastAccessTime(File)
                Case EnumFileDateTime.CreationTimeUTC
                    dDateTime = System.IO.File.GetCreationTimeUtc(File)
                Case EnumFileDateTime.LastWriteTimeUTC
                    dDateTime = System.IO.File.GetLastWriteTimeUtc(File)
                Case EnumFileDateTime.LastAccessTimeUTC
                    dDateTime = System.IO.File.GetLastAccessTimeUtc(File)
            End Select
            ' Reached with Nothing when Type matches no Case. The slot then gets Date.MinValue and
            ' the text becomes '00010101 000000'.
            oList(0) = dDateTime
            ' Builds 8 date digits, a space and 6 time digits in 24-hour form; for example 3:05:09
            ' PM gives '150509' after the space. If a getter throws, the builder stays empty and
            ' the text returned is ''.
            sbDateTime.AppendFormat("{0} {1}", dDateTime.ToString("yyyyMMdd"), dDateTime.ToString("HHmmss"))
        Catch ex As Exception
        End Try

        'Convert to a [YYYYMMDD HHMMSS] type string
        sDateTime = sbDateTime.ToString

        'メモリの開放
        sbDateTime.Clear()
        sbDateTime = Nothing
        dDateTime = Nothing
    End Sub


    '***************************************************
    '*ファイルの削除
    '***************************************************
    ''' <summary>ファイルの削除</summary>
    ''' <param name="File">File</param>
    ''' <returns>Success: True</returns>
    ''' <remarks>Note: Open files cannot be removed.</remarks>
    Public Function _Delete(File As String) As Boolean
        ' Uses TimeoutDefault for the existence check.
        Return _Delete(File, TimeoutDefault)
    End Function

    ''' <summary>ファイルの削除</summary>
    ''' <param name="File">File</param>
    ''' <param name="TimeOut">Timeout</param>
    ''' <returns>Success: True</returns>
    Public Function _Delete(File As String, ByVal TimeOut As Long) As Boolean
        ' True unless DeleteFile throws, in which case False is returned and the exception is
        ' stored in the module slot. A missing file counts as success, and so does an existence
        ' check that timed out, which skips the delete. The value is returned through the function
        ' name.
        _Delete = True

        'Exist?
        If _Exist(File, TimeOut) Then
            'エラーリセット
            ZenvaLio._Error.modError._Exception = Nothing
            'Catch errors here
            Try
                'ファイルの削除
                My.Computer.FileSystem.DeleteFile(File)
            Catch ex As Exception
                _Delete = False
                ZenvaLio._Error.modError._Exception = ex
            End Try
        End If
    End Function

    '***************************************************
    '*Format_Parametrics_Filename To "yyyyMMdd/yyyy-MM-dd keisan"
    '***************************************************
    ''' <summary>パラメトリックパスのファイル名を日付変換</summary>
    ''' <param name="sFile"></param>
    ''' <returns>日付変換後パスファイル</returns>
    Public Function _CustomizeParametrics(ByVal sFile As String) As String
        ' Expands the template against the current local time.
        Return _CustomizeParametrics(sFile, Date.Now)
    End Function

    ''' <summary>パラメトリックパスのファイル名を日付変換</summary>
    ''' <param name="sFile"></param>
    ''' <returns>日付変換後パスファイル</returns>
    Public Function _CustomizeParametrics(ByVal sFile As String, ByVal dDateTime As Date) As String
        Dim sSource As String
        Dim bEnable As Boolean

        sSource = sFile
        bEnable = True
        If bEnable Then
            Dim sPlaceholder As String
            Dim Index As Integer
            Dim lEnd As Integer
            Dim lCount As Integer
            Dim lStart As Integer
            Dim lWhere As Integer
            Dim iOffset As Integer
            Dim lCharNum As Integer
            Dim sKeyword As String
            sPlaceholder = ""

            ' Recognized keywords. Each search text includes the leading '<' and the following
            ' '+', '-' or '>', so '<yy>' never matches inside '<yyyy>', nor '<M>' inside '<MM>'.
            Dim sDTKeyword As String() =
                {
                    "yyyy", "yy",
                     "M", "MM", "MMM", "MMMM",
                     "dddd", "ddd", "dd", "d",
                     "HH", "H",
                     "mm", "m",
                     "ss", "s",
                     "dw", "DW"
                }
            ' Parallel arrays: sSrceDTKeywordList holds each placeholder text as found, and
            ' iDTKeyIndex holds the keyword index used later to choose its formatting. lCount is
            ' the last filled slot, -1 while none is found.
            Dim sSrceDTKeywordList(sDTKeyword.Length - 1) As String
            Dim iDTKeyIndex(sDTKeyword.Length - 1) As Integer
            lCount = -1
            Try
                ' Pass 0 looks for '<kw+n>', pass 1 for '<kw-n>' and pass 2 for plain '<kw>'. All
                ' offsets are applied before any replacement, so they shift the single date used
                ' for every placeholder in the string.
                For lStart = 0 To 2
                    For Index = 0 To sDTKeyword.Length - 1
                        If lStart = 0 Then
                            sPlaceholder = "<" & sDTKeyword(Index) & "+"
                        ElseIf lStart = 1 Then
                            sPlaceholder = "<" & sDTKeyword(Index) & "-"
                        ElseIf lStart = 2 Then
                            sPlaceholder = "<" & sDTKeyword(Index) & ">"
                        End If

                        iOffset = 0
                        ' Only the first occurrence of each form per keyword is found. Later
                        ' identical placeholders are still covered because Replace below changes
                        ' every occurrence of the recorded text.
                        lWhere = sSource.IndexOf(sPlaceholder)
                        If Not lWhere < 0 Then
                            If lStart <= 1 Then
                                ' lCharNum points at the sign itself, so Val reads the sign
                                ' together with the digits. For '<dd-1>' at position 0, lCharNum
                                ' is 0 + 1 + 2 = 3, the closing '>' is at 5, and Val('-1') gives
                                ' -1. If no '>' follows, lEnd is -1, Substring throws, and the Try
                                ' ends the scan with the earlier finds kept.
                                lEnd = sSource.IndexOf(">", lWhere)
                                lCharNum = lWhere + 1 + sDTKeyword(Index).Length
                                iOffset = CInt(Val(sSource.Substring(lCharNum, lEnd - lCharNum)))
                                ' The whole '<dd-1>' is recorded as the placeholder, so the
                                ' replacement also removes the offset text.
                                sPlaceholder = sSource.Substring(lWhere, lEnd - lWhere + 1)
                            End If

                            lCount = lCount + 1
                            sSrceDTKeywordList(lCount) = sPlaceholder
                            iDTKeyIndex(lCount) = Index
                            ' Offsets accumulate on dDateTime in the order found.
                            ' '<yyyy><MM><dd+1>' therefore yields the year and month of the
                            ' following day, and '<HH+3>' at 22:00 moves every date placeholder to
                            ' the next day. An offset of 0 changes nothing, but the placeholder is
                            ' still replaced. 'dw' and 'DW' have no Case, so their offsets are
                            ' ignored.
                            If iOffset <> 0 Then
                                Select Case sDTKeyword(Index)
                                    Case "yyyy", "yy"
                                        dDateTime = dDateTime.AddYears(iOffset)
                                    Case "M", "MM", "MMM", "MMMM"
                                        dDateTime = dDateTime.AddMonths(iOffset)
                                    Case "dddd", "ddd", "dd", "d"
                                        dDateTime = dDateTime.AddDays(iOffset)
                                    Case "HH", "H"
                                        dDateTime = dDateTime.AddHours(iOffset)
                                    Case "mm", "m"
                                        dDateTime = dDateTime.AddMinutes(iOffset)
                                    Case "ss", "s"
                                        dDateTime = dDateTime.AddSeconds(iOffset)
                                End Select
                            End If
                        End If
                    Next Index
                Next lStart

            Catch ex As Exception
            End Try

            Try
                ' Replacements run in the order the placeholders were recorded, using the already
                ' shifted date.
                For Index = 0 To lCount
                    sKeyword = sDTKeyword(iDTKeyIndex(Index))

                    Select Case sKeyword
                        ' A one-character format string is a standard format specifier in .NET
                        ' ('M' gives month-day, 'd' the short date), so the single-letter keywords
                        ' use the numeric field instead. '<M>' gives '3' for March, whereas '<MM>'
                        ' gives '03'.
                        Case "M" : sSource = sSource.Replace(sSrceDTKeywordList(Index), dDateTime.Month.ToString("#0"))
                        Case "d" : sSource = sSource.Replace(sSrceDTKeywordList(Index), dDateTime.Day.ToString("#0"))
                        Case "H" : sSource = sSource.Replace(sSrceDTKeywordList(Index), dDateTime.Hour.ToString("#0"))
                        Case "m" : sSource = sSource.Replace(sSrceDTKeywordList(Index), dDateTime.Minute.ToString("#0"))
                        Case "s" : sSource = sSource.Replace(sSrceDTKeywordList(Index), dDateTime.Second.ToString("#0"))
                        ' Day of week as a number, 0 for Sunday through 6 for Saturday.
                        Case "dw", "DW" : sSource = sSource.Replace(sSrceDTKeywordList(Index), CInt(dDateTime.DayOfWeek).ToString("0"))

                        Case Else
                            ' The remaining keywords are used directly as custom formats. 'MMM',
                            ' 'MMMM', 'ddd' and 'dddd' produce month and weekday names that depend
                            ' on the current culture, and 'yy' gives the two-digit year.
                            sSource = sSource.Replace(sSrceDTKeywordList(Index), dDateTime.ToString(sDTKeyword(iDTKeyIndex(Index))))
                    End Select
                Next Index
            Catch ex As Exception
            End Try


            sDTKeyword = Nothing
            sSrceDTKeywordList = Nothing
            iDTKeyIndex = Nothing
        Else
            Try
                If Not (sSource.IndexOf("<yyyy>") < 0) Then
                    sSource = sSource.Replace("<yyyy>", dDateTime.ToString("yyyy"))
                End If
                'shortyear
                If Not (sSource.IndexOf("<yy>") < 0) Then
                    sSource = sSource.Replace("<yy>", dDateTime.ToString("yy"))
                End If
                'Month
                If Not (sSource.IndexOf("<M>") < 0) Then
                    sSource = sSource.Replace("<M>", dDateTime.Month.ToString("#0"))
                End If
                If Not (sSource.IndexOf("<MM>") < 0) Then
                    sSource = sSource.Replace("<MM>", dDateTime.ToString("MM"))
                End If
                'JA_jpn
                If Not (sSource.IndexOf("<MMM>") < 0) Then
                    sSource = sSource.Replace("<MMM>", dDateTime.ToString("MMM"))
                End If
                'January
                If Not (sSource.IndexOf("<MMMM>") < 0) Then
                    sSource = sSource.Replace("<MMMM>", dDateTime.ToString("MMMM"))
                End If
                'Wednesday
                If Not (sSource.IndexOf("<dddd>") < 0) Then
                    sSource = sSource.Replace("<dddd>", dDateTime.ToString("dddd"))
                End If
                'Wed
                If Not (sSource.IndexOf("<ddd>") < 0) Then
                    sSource = sSource.Replace("<ddd>", dDateTime.ToString("ddd"))
                End If
                '05
                If Not (sSource.IndexOf("<dd>") < 0) Then
                    sSource = sSource.Replace("<dd>", dDateTime.ToString("dd"))
                End If
                '5
                If Not (sSource.IndexOf("<d>") < 0) Then
                    sSource = sSource.Replace("<d>", dDateTime.Day.ToString("#0"))
                End If
                'Hour(24H)
                If Not (sSource.IndexOf("<HH>") < 0) Then
                    sSource = sSource.Replace("<HH>", dDateTime.ToString("HH"))
                End If
                If Not (sSource.IndexOf("<H>") < 0) Then
                    sSource = sSource.Replace("<H>", dDateTime.Hour.ToString("#0"))
                End If

                'Minute
                If Not (sSource.IndexOf("<mm>") < 0) Then
                    sSource = sSource.Replace("<mm>", dDateTime.ToString("mm"))
                End If
                If Not (sSource.IndexOf("<m>") < 0) Then
                    sSource = sSource.Replace("<m>", dDateTime.Minute.ToString("#0"))
                End If

                'Second
                If Not (sSource.IndexOf("<ss>") < 0) Then
                    sSource = sSource.Replace("<ss>", dDateTime.ToString("ss"))
                End If
                If Not (sSource.IndexOf("<s>") < 0) Then
                    sSource = sSource.Replace("<s>", dDateTime.Second.ToString("#0"))
                End If

                'DayOfWeek 0(Sun)-6(Sat)
                If Not (sSource.IndexOf("<dw>") < 0) Then
                    sSource = sSource.Replace("<dw>", CInt(dDateTime.DayOfWeek).ToString("0"))
                End If
                If Not (sSource.IndexOf("<DW>") < 0) Then
                    sSource = sSource.Replace("<DW>", CInt(dDateTime.DayOfWeek).ToString("0"))
                End If
            Catch ex As Exception
            End Try


        End If


        _CustomizeParametrics = sSource

        'メモリの開放
        sSource = Nothing
        Return _CustomizeParametrics
    End Function

    '***************************************************
    '*ファイルをバイト配列に読み込む
    '***************************************************
    ''' <summary>ファイルをバイト配列に読み込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="vBytes">Bytes</param>
    ''' <returns>成功か</returns>
    Public Function _ReadBytes(File As String, ByRef vBytes As Byte()) As Boolean
        ' Uses TimeoutDefault for the existence check.
        Return _ReadBytes(File, vBytes, TimeoutDefault)
    End Function

    ''' <summary>ファイルをバイト配列に読み込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="vBytes">Bytes</param>
    ''' <returns>成功か</returns>
    Public Function _ReadBytes(File As String, ByRef vBytes As Byte(), ByVal TimeOut As Long) As Boolean
        ' The final result is bOpen, True only after the read completes. A missing file leaves
        ' vBytes untouched and returns False.
        _ReadBytes = True

        Dim bOpen As Boolean
        Dim lLength As Long
        Dim fs As FileStream = Nothing
        Dim br As BinaryReader = Nothing

        'エラーリセット
        ZenvaLio._Error.modError._Exception = Nothing

        If _Exist(File, TimeOut) Then
            'Catch errors here
            Try
                ' FileShare.ReadWrite lets the file be opened while another process holds it open
                ' for reading or writing.
                fs = IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                'Catch errors here
                Try
                    br = New BinaryReader(fs)
                Catch ex As Exception
                    ZenvaLio._Error.modError._Exception = ex
                End Try

                'The above code could cause an error
                If br IsNot Nothing Then
                    ' vBytes is cleared first, so a failed read hands back Nothing rather than
                    ' older contents. The length then comes from _Execute_Size with timeout 0, run
                    ' inline, which also resets the module error slot. CInt keeps it within
                    ' Integer range, so a file larger than 2,147,483,647 bytes raises an overflow
                    ' that is stored and gives False. A zero length yields an empty array with
                    ' True.
                    Try
                        'エラーリセット
                        vBytes = Nothing
                    Catch ex As Exception
                    End Try

                    'Catch errors here
                    Try
                        'ファイルサイズ
                        lLength = _Execute_Size(File, 0)
                        'With File and file length bigger than zero
                        If lLength > 0 Then
                            'データの読み込み
                            vBytes = br.ReadBytes(CInt(lLength))
                        Else
                            'No file and file length equal/lower zero
                            vBytes = New Byte() {}
                        End If
                        bOpen = True
                    Catch ex As Exception
                        ZenvaLio._Error.modError._Exception = ex
                    End Try

                    'Tidy up
                    br.Close()
                End If

                ' Close runs only on the normal path. The Dispose calls at the end cover exits
                ' through the outer Catch, and disposing a stream that is already closed has no
                ' further effect.
                fs.Close()

            Catch ex As Exception
                ZenvaLio._Error.modError._Exception = ex
            End Try
        End If

        _ReadBytes = bOpen

        'メモリの開放
        If br IsNot Nothing Then

            'Catch errors here
            Try
                br.Dispose()
            Catch ex As Exception
            End Try

            br = Nothing
        End If

        If fs IsNot Nothing Then
            'Catch errors here
            Try
                fs.Dispose()
            Catch ex As Exception
            End Try

            fs = Nothing
        End If

        Return _ReadBytes
    End Function

    '***************************************************
    '*ファイルをString配列に読み込む
    '***************************************************
    ''' <summary>ファイルをString配列に読み込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="Value">string</param>
    ''' <returns>成功か</returns>
    Public Function _ReadText(File As String, ByRef Value As String) As Boolean
        Dim oCode As Encoding = Nothing     'なし
        ' Passing Nothing as the encoding makes the full overload fall back to Encoding.Default.
        Return _ReadText(File, Value, oCode, TimeoutDefault)
    End Function

    ''' <summary>ファイルをString配列に読み込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="Value">string</param>
    ''' <param name="TimeOut">Timeout</param>
    ''' <returns>成功か</returns>
    Public Function _ReadText(File As String, ByRef Value As String, ByVal TimeOut As Long) As Boolean
        Dim oCode As Encoding = Nothing     'なし
        Return _ReadText(File, Value, oCode, TimeOut)
    End Function

    ''' <summary>ファイルをString配列に読み込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="Value">string</param>
    ''' <param name="oEncoding">Encoding</param>
    ''' <returns>成功か</returns>
    Public Function _ReadText(File As String, ByRef Value As String, ByVal oEncoding As Encoding) As Boolean
        Return _ReadText(File, Value, oEncoding, TimeoutDefault)
    End Function

    ''' <summary>ファイルをString配列に読み込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="Value">string</param>
    ''' <param name="oEncoding">Encoding</param>
    ''' <param name="TimeOut">Timeout</param>
    ''' <returns>成功か</returns>
    Public Function _ReadText(File As String, ByRef Value As String, ByVal oEncoding As Encoding, ByVal TimeOut As Long) As Boolean
        _ReadText = False

        Dim bEncoding As Boolean = False
        Dim bOpen As Boolean
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing

        'エラーリセット
        ZenvaLio._Error.modError._Exception = Nothing

        If _Exist(File, TimeOut) Then
            ' Value is cleared only when the file exists. For a missing file it keeps whatever the
            ' caller passed, and False is returned.
            Value = ""

            'Catch errors here
            Try
                'Default encoding to system default
                If oEncoding Is Nothing Then
                    ' Encoding.Default is the runtime's default encoding. StreamReader(Stream,
                    ' Encoding) also looks for a byte order mark, so a file that starts with a
                    ' UTF-8 or UTF-16 mark is decoded by that mark rather than by oEncoding.
                    oEncoding = System.Text.Encoding.Default
                    bEncoding = True
                End If

                Try
                    ' Opened with FileShare.ReadWrite, like _ReadBytes, so a file another process
                    ' is writing can still be read.
                    fs = IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                    'Catch errors here
                    Try
                        sr = New StreamReader(fs, oEncoding)
                    Catch ex As Exception
                        ZenvaLio._Error.modError._Exception = ex
                    End Try

                    'The above code could cause an error
                    If sr IsNot Nothing Then
                        Try
                            'データの読み込み
                            Value = sr.ReadToEnd

                            ' Set only once ReadToEnd finishes. A read or decode error is stored
                            ' in the module slot and leaves Value empty.
                            bOpen = True
                        Catch ex As Exception
                            ZenvaLio._Error.modError._Exception = ex
                        End Try

                        'Tidy up
                        sr.Close()
                    End If

                    fs.Close()
                Catch ex As Exception
                    ZenvaLio._Error.modError._Exception = ex
                End Try

            Catch ex As Exception
                ZenvaLio._Error.modError._Exception = ex
            End Try

            If bEncoding Then
                oEncoding = Nothing
            End If
        End If

        _ReadText = bOpen

        'メモリの開放
        If sr IsNot Nothing Then
            'Catch errors here
            Try
                sr.Dispose()
            Catch ex As Exception
            End Try
            sr = Nothing
        End If

        If fs IsNot Nothing Then
            'Catch errors here
            Try
                fs.Dispose()
            Catch ex As Exception
            End Try
            fs = Nothing
        End If

        Return _ReadText
    End Function

    '***************************************************
    '*ファイルのコピー
    '***************************************************
    ''' <summary>コピー</summary>
    ''' <param name="Source">コピー元</param>
    ''' <param name="Target">コピー先</param>
    ''' <param name="showUI">プログレスバー表示</param>
    ''' <param name="onUserCancel">キャンセル時の動作</param>
    ''' <returns>成功</returns>
    Public Function _Copy(ByVal Source As String, ByVal Target As String, Optional showUI As Microsoft.VisualBasic.FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs, Optional onUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption = FileIO.UICancelOption.ThrowException) As Boolean
        ' Source and Target that are equal ignoring case count as success with nothing done.
        ' Otherwise the target delete below would remove the source itself before the copy.
        _Copy = True

        '比較: 0 (==), -1 (!Source < Target), 1 (Source > Target) 
        Dim iCompare As Integer
        ' String.Compare with ignoreCase True returns 0 for paths that differ only in letter case,
        ' such as 'C:\A.txt' and 'c:\a.txt'.
        iCompare = String.Compare(Source, Target, True)
        If Not iCompare = 0 Then
            '同一でない時

            'Assume result
            _Copy = False

            'ファイルの存在
            If _Exist(Source, TimeoutDefault) Then
                '先の削除
                Call _Delete(Target, TimeoutDefault)
                'エラーリセット
                ZenvaLio._Error.modError._Exception = Nothing
                'Catch errors here
                Try
                    'Copy
                    Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(Source, Target, showUI, onUserCancel)
                    ' When the source is missing, False is returned and the target is left.
                    _Copy = True
                Catch ex As Exception
                    'エラー発生
                    ZenvaLio._Error.modError._Exception = ex
                End Try
            End If
        End If

        ' True for identical paths or a completed copy. False when the source is missing, when the
        ' copy throws, or when, with the default ThrowException, the user cancels the dialog.
        Return _Copy
    End Function

    '***************************************************
    '*バイト配列をファイルに書き込む
    '***************************************************
    ''' <summary>バイト配列をファイルに書き込む</summary>
    ''' <param name="File">File</param>
    ''' <param name="vBytes">Bytes</param>
    ''' <returns>成功か</returns>
    Public Function _WriteBytes(ByVal File As String, _
                                ByVal vBytes As Byte(), _
                                Optional ByVal bDeleteFile As Boolean = True, _
                                Optional ByVal lengthArray As Integer = -1) As Boolean
        ' bDeleteFile True opens with FileMode.Create, which creates or truncates; False opens
        ' with Append, which creates a missing file and writes after the existing bytes.
        _WriteBytes = False

        'バイナリストリーム
        Dim fs As FileStream = Nothing
        Dim FileOpenMode As FileMode
        Dim writeLong As Integer
        Dim bWritten As Boolean

        'Catch errors here
        Try
            'エラーリセット
            ZenvaLio._Error.modError._Exception = Nothing
            Try
                'ファイルオープンモード
                If bDeleteFile Then
                    FileOpenMode = FileMode.Create
                Else
                    FileOpenMode = FileMode.Append
                End If
                'Try to open with write attempts
                fs = IO.File.Open(File, FileOpenMode, FileAccess.Write, FileShare.ReadWrite)
                Try
                    'ファイルへの書き込み
                    If lengthArray < 0 Then
                        writeLong = vBytes.Length
                    Else
                        ' lengthArray below 0 writes the whole array; otherwise at most
                        ' lengthArray bytes from the start. With 10 bytes, 4 writes 4 and 20
                        ' writes 10.
                        writeLong = System.Math.Min(vBytes.Length, lengthArray)
                    End If
                    ' The file is already open, and truncated under Create, before this write. A
                    ' Nothing array throws here, leaving the opened file without new data and
                    ' returning False.
                    fs.Write(vBytes, 0, writeLong)
                    bWritten = True
                Catch ex As Exception
                    ZenvaLio._Error.modError._Exception = ex
                End Try

                'Tidy up
                fs.Close()
            Catch ex As Exception
                ZenvaLio._Error.modError._Exception = ex
            End Try
        Catch ex As Exception
            ZenvaLio._Error.modError._Exception = ex
        End Try

        ' True only when the write call returned without an exception.
        _WriteBytes = bWritten

        'メモリの開放
        If fs IsNot Nothing Then

            'Catch errors here
            Try
                fs.Dispose()
            Catch ex As Exception
            End Try

            fs = Nothing
        End If

        Return _WriteBytes
    End Function

    '***************************************************
    '*ファイルへの書き込み
    '***************************************************
    ''' <summary>ファイルへの書き込み</summary>
    ''' <param name="File">File</param>
    ''' <param name="Value">Value</param>
    ''' <param name="bDeleteFile">Deletefile</param>
    ''' <param name="oEncoding">Encoder</param>
    ''' <returns>成功か</returns>
    Public Function _WriteText(ByVal File As String, ByVal Value As String, Optional ByVal bDeleteFile As Boolean = True, Optional ByVal oEncoding As Encoding = Nothing) As Boolean
        ' The open mode follows bDeleteFile exactly as in _WriteBytes.
        _WriteText = False

        Dim bEncoding As Boolean = False
        Dim bOpen As Boolean
        Dim fs As FileStream = Nothing
        Dim sr As StreamWriter = Nothing
        Dim FileOpenMode As FileMode

        'Catch errors here
        Try
            'エラーリセット
            ZenvaLio._Error.modError._Exception = Nothing

            'Default encoding to system default
            If oEncoding Is Nothing Then
                ' bEncoding marks that the default was substituted for a Nothing argument.
                bEncoding = True
                oEncoding = System.Text.Encoding.Default
            End If

            Try
                'ファイルオープンモード
                If bDeleteFile Then
                    FileOpenMode = FileMode.Create
                Else
                    FileOpenMode = FileMode.Append
                End If
                'Try to open with write attempts
                fs = IO.File.Open(File, FileOpenMode, FileAccess.Write, FileShare.ReadWrite)

                'Catch errors here
                Try
                    ' StreamWriter writes the encoding's preamble, such as a UTF-8 byte order
                    ' mark, only when the stream starts at position 0. Appending to a non-empty
                    ' file therefore adds no second mark.
                    sr = New StreamWriter(fs, oEncoding)
                Catch ex As Exception
                    ZenvaLio._Error.modError._Exception = ex
                End Try

                'The above code could cause an error
                If sr IsNot Nothing Then
                    'データの書き込み
                    Try
                        ' Flush pushes buffered text to the FileStream before it is closed. An
                        ' exception from Write or Flush is not stored in the module slot and shows
                        ' only as a False result.
                        sr.Write(Value)
                        sr.Flush()
                        bOpen = True
                    Catch ex As Exception
                    End Try

                    'Tidy up
                    sr.Close()
                End If

                fs.Close()

            Catch ex As Exception
                ZenvaLio._Error.modError._Exception = ex
            End Try

        Catch ex As Exception
            ZenvaLio._Error.modError._Exception = ex
        End Try

        ' True only when Write and Flush both completed.
        _WriteText = bOpen

        If bEncoding Then
            oEncoding = Nothing
        End If

        'メモリの開放
        If sr IsNot Nothing Then
            'Catch errors here
            Try
                sr.Dispose()
            Catch ex As Exception
            End Try
            sr = Nothing
        End If
        If fs IsNot Nothing Then
            'Catch errors here
            Try
                fs.Dispose()
            Catch ex As Exception
            End Try
            fs = Nothing
        End If
        Return _WriteText
    End Function

    '***************************************************
    ' Returns an array containing the invalid characters found
    ' within the Windows world
    '***************************************************
    ''' <summary>Returns an array containing the invalid characters found within the Windows world</summary>
    ''' <param name="bAll">If True all Invalid Characters are included, If False only invalids equal to or greater than CHR(32) are included</param>
    ''' <returns>Array containing invalid characters</returns>
    Public Function _GetInvalidChars(ByVal bAll As Boolean) As Char()
        ' The list is copied from Path.GetInvalidFileNameChars, whose contents depend on the
        ' platform.
        Dim chars As List(Of Char) = New List(Of Char)
        Dim iChar As Integer

        'Set the Rest to the Invalid Chars Found in Path
        chars.AddRange(IO.Path.GetInvalidFileNameChars)

        'Check if Only asked for High Chars.
        If Not bAll Then
            'loop through our list and remove values less than 32
            For iChar = chars.Count - 1 To 0 Step -1
                ' The loop runs backward so RemoveAt does not shift entries not yet visited.
                ' Control characters have codes below 32, so with bAll False only the printable
                ' invalid characters remain, for example '<', '>', '|' and ':' on Windows.
                If Not Asc(chars(iChar)) > 31 Then
                    chars.RemoveAt(iChar)
                End If
            Next iChar
        End If

        ' ToArray copies the list, so clearing it below does not affect the returned array.
        _GetInvalidChars = chars.ToArray

        'クリーン
        chars.Clear()
        chars = Nothing

        Return _GetInvalidChars
    End Function

    'Properties
    'For DateTime
    Public Enum EnumFileDateTime As Integer
        ''' <summary>
        ''' Selects which timestamp Sub_DateTime reads: the three UTC members use the Utc getters,
        ''' the others the local-time getters. LastWriteTimeUTC is what every overload without a
        ''' Type argument uses.
        ''' </summary>
        CreationTime = 0
        LastWriteTime = 1
        LastAccessTime = 2
        CreationTimeUTC = 3
        LastWriteTimeUTC = 4
        LastAccessTimeUTC = 5
    End Enum
End Module

End Namespace
