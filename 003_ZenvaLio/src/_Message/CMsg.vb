' Translates message texts using two configuration files: a language file and a user file whose
' entries take precedence. Each file is held by a CConfig whose change event only sets a flag; the
' next _Translate call rereads the headers of a changed file and marks the lookup for rebuilding.
' _LoadSortedList then maps each lowercased "Msg" value of the language file to a translation,
' preferring the user file's "Translate" for the same message. _Execute_Translate looks up the
' text ignoring case, and texts without a non-empty translation come back unchanged.
Namespace _Message
    Public Class CMsg : Implements IDisposable 'https://msdn.microsoft.com/en-us/library/b1yfkh5e.aspx
#Region "IDisposable"
        Private disposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed Then
                If disposing Then
                End If
                Local_Finalize()
                Me.disposed = True
            End If
        End Sub

#End Region
#Region "Construcotr"
        Private stPrivate As S_Private
        ''' <summary>
        ''' Keys are lowercased "Msg" texts; each value is an Int32 position in vValue.
        ''' </summary>
        Private vSortedList As New SortedList
        ''' <summary>
        ''' Translations, stored at the positions held in vSortedList.
        ''' </summary>
        Private vValue As New List(Of String)
        Public Sub New()
            Try
                stPrivate.Filename = ""
                stPrivate.FilenameUser = ""
                With stPrivate.oLang
                    ReDim .vHeaders(-1)
                    ' Both configs are built the same way (timer mode, 1000) and keep an empty
                    ' file name until _Filename or _FilenameUser is set.
                    .oCfg = New ZenvaLio._Config.CConfig(ZenvaLio._File.CFileWatcher.EnumMode.Timer, 1000)
                    ' The handler only sets a flag; the rereading happens later, in _Translate.
                    AddHandler .oCfg._evFileChanged, AddressOf _Execute_FileChanged_Lang
                    .oCfg._FileName = ""
                End With
                With stPrivate.oUser
                    ReDim .vHeaders(-1)
                    .oCfg = New ZenvaLio._Config.CConfig(ZenvaLio._File.CFileWatcher.EnumMode.Timer, 1000)
                    AddHandler .oCfg._evFileChanged, AddressOf _Execute_FileChanged_User
                    .oCfg._FileName = ""
                End With
            Catch ex As Exception
            End Try
        End Sub

#End Region
#Region "Local Finalize"
        ''' <summary>
        ''' The handlers are removed before the configs are disposed, so no change flag is set
        ''' afterwards.
        ''' </summary>
        Private Sub Local_Finalize()
            With stPrivate.oLang
                Try
                    RemoveHandler .oCfg._evFileChanged, AddressOf _Execute_FileChanged_Lang
                    .oCfg._FileName = ""
                    .oCfg.Dispose() : .oCfg = Nothing
                    Erase .vHeaders
                    .vHeaders = Nothing
                Catch ex As Exception
                End Try
            End With
            With stPrivate.oUser
                Try
                    RemoveHandler .oCfg._evFileChanged, AddressOf _Execute_FileChanged_User
                    .oCfg._FileName = ""
                    .oCfg.Dispose() : .oCfg = Nothing
                    Erase .vHeaders
                    .vHeaders = Nothing
                Catch ex As Exception
                End Try
            End With
            vSortedList.Clear() : vSortedList = Nothing
            vValue.Clear() : vSortedList = Nothing
            stPrivate.oLang = Nothing
            stPrivate.oUser = Nothing
        End Sub

#End Region
#Region "Parameter"
        Private Structure S_Msg
            Dim oCfg As ZenvaLio._Config.CConfig
            Dim vHeaders() As String
            Dim bFileChanged As Boolean
        End Structure

        Public Property _CheckFileChanged() As Boolean
            Get
                _CheckFileChanged = stPrivate.bCheckFileChanged
            End Get
            Set(ByVal Value As Boolean)
                ' The value is passed to both configs only when it actually changes.
                If stPrivate.bCheckFileChanged = Value Then
                Else
                    stPrivate.bCheckFileChanged = Value
                    Try
                        stPrivate.oLang.oCfg._CheckFileChanged = stPrivate.bCheckFileChanged
                        stPrivate.oUser.oCfg._CheckFileChanged = stPrivate.bCheckFileChanged
                    Catch ex As Exception
                    End Try
                End If
            End Set
        End Property

        Public Property _Filename() As String
            Set(ByVal value As String)
                ' Setting the same name again, ignoring case, does nothing, so headers are not
                ' reread.
                If String.Compare(stPrivate.Filename, value, True) = 0 Then
                Else
                    stPrivate.Filename = value
                    With stPrivate.oLang
                        Try
                            .oCfg._FileName = "" : .oCfg._FileName = stPrivate.Filename
                            Erase .vHeaders : ReDim .vHeaders(-1)
                            ' Headers are reread at once, and bReload makes the next _Translate
                            ' rebuild the lookup.
                            .vHeaders = .oCfg._ReadHeaders()
                        Catch ex As Exception
                        End Try
                    End With
                    stPrivate.bReload = True
                End If
            End Set
            Get
                _Filename = stPrivate.Filename
            End Get
        End Property

        Public Property _FilenameUser() As String
            Set(ByVal value As String)
                If String.Compare(stPrivate.FilenameUser, value, True) = 0 Then
                Else
                    stPrivate.FilenameUser = value
                    With stPrivate.oUser
                        Try
                            .oCfg._FileName = "" : .oCfg._FileName = stPrivate.FilenameUser
                            Erase .vHeaders : ReDim .vHeaders(-1)
                            ' Same steps as for the language file: reread the headers now, then
                            ' rebuild the lookup on the next _Translate.
                            .vHeaders = .oCfg._ReadHeaders()
                        Catch ex As Exception
                        End Try
                    End With
                    stPrivate.bReload = True
                End If
            End Set
            Get
                _FilenameUser = stPrivate.FilenameUser
            End Get
        End Property

        Private Structure S_Private
            Dim bCheckFileChanged As Boolean
            Dim Filename As String
            Dim FilenameUser As String
            Dim oLang As S_Msg
            Dim oUser As S_Msg
            Dim bReload As Boolean
        End Structure

        ''' <summary>
        ''' Only records the change; _Translate acts on it at its next call.
        ''' </summary>
        Private Sub _Execute_FileChanged_Lang(ByVal Type As IO.WatcherChangeTypes)
            stPrivate.oLang.bFileChanged = True
        End Sub
        Private Sub _Execute_FileChanged_User(ByVal Type As IO.WatcherChangeTypes)
            stPrivate.oUser.bFileChanged = True
        End Sub

        ''' <summary>
        ''' Rebuilds only when bReload is set, walking as many language entries as there are
        ''' language headers.
        ''' </summary>
        Private Sub _LoadSortedList()
            Dim iLang As Int32, iUser As Int32
            Dim sUser As String, sCompare As String
            Dim iIndex As Int32 = -1

            If stPrivate.bReload Then
                stPrivate.bReload = False
                vValue.Clear()
                vSortedList.Clear()
                Dim sLang As String
                With stPrivate.oLang
                    For iLang = 0 To .vHeaders.Length - 1
                        ' Keys are lowercased, which makes the lookup ignore case.
                        sUser = "" : sLang = .oCfg._Read(iLang, "Msg").ToLower
                        With stPrivate.oUser
                            For iUser = 0 To .vHeaders.Length - 1
                                sCompare = .oCfg._Read(iUser, "Msg").ToLower
                                ' Lowercased texts are compared exactly, and the first matching
                                ' user entry wins.
                                If String.Compare(sLang, sCompare) = 0 Then
                                    sUser = .oCfg._Read(iUser, "Translate")
                                    Exit For
                                End If
                            Next
                        End With
                        Try
                            ' Falls back to the language file's own translation when the user file
                            ' has none or an empty one.
                            If String.IsNullOrEmpty(sUser) Then sUser = .oCfg._Read(iLang, "Translate")
                            ' The first occurrence of a message wins; later duplicates are skipped
                            ' and do not advance iIndex.
                            If Not vSortedList.ContainsKey(sLang) Then
                                iIndex += 1
                                vSortedList.Add(sLang, iIndex)
                                vValue.Add(sUser)
                            End If
                        Catch ex2 As Exception
                            ' Puts the index back on the last stored value, so vSortedList and
                            ' vValue stay in step after a failed read or add.
                            iIndex = vValue.Count - 1
                        End Try
                    Next iLang
                End With
            End If
            sCompare = Nothing
        End Sub

        ''' <summary>
        ''' Example: language entry "Hello"/"Hallo" and user entry "hello"/"Servus" make
        ''' _Translate("HELLO") return "Servus"; without the user entry it returns "Hallo".
        ''' </summary>
        Public Function _Translate(ByVal Message As String) As String
            Dim sTranslated As String = "" : With stPrivate
                ' A file flagged by its change event is reread here, on the caller's thread.
                If .oLang.bFileChanged Then
                    With .oLang
                        .bFileChanged = False
                        Erase .vHeaders : ReDim .vHeaders(-1)
                        .vHeaders = .oCfg._ReadHeaders()
                        stPrivate.bReload = True
                    End With
                End If
            End With
            With stPrivate
                If .oUser.bFileChanged Then
                    With .oUser
                        .bFileChanged = False
                        Erase .vHeaders : ReDim .vHeaders(-1)
                        .vHeaders = .oCfg._ReadHeaders()
                        stPrivate.bReload = True
                    End With
                End If
            End With
            _LoadSortedList()
            ' Empty or null input returns "" without a lookup; an unknown message or an empty
            ' translation returns the input unchanged.
            If Not String.IsNullOrEmpty(Message) Then If Not _Execute_Translate(Message, sTranslated) Then sTranslated = Message
            _Translate = sTranslated
            sTranslated = Nothing
        End Function

        Private Function _Execute_Translate(ByVal Message As String, ByRef MessageTranslated As String) As Boolean
            _Execute_Translate = False : Dim sGet As String = ""

            ' IndexOfKey gives -1 when the lowercased text is not a key.
            Dim iIndex As Int32 = vSortedList.IndexOfKey(Message.ToLower)
            ' Turns the key's position in the SortedList into the stored vValue index.
            If iIndex >= 0 Then iIndex = CInt(vSortedList.GetByIndex(iIndex))
            If iIndex >= 0 Then
                sGet = vValue(iIndex)
                ' An empty translation counts as missing, so the caller falls back to the original
                ' text.
                If Not String.IsNullOrEmpty(sGet) Then
                    _Execute_Translate = True
                End If
            End If
            MessageTranslated = sGet
            sGet = Nothing
        End Function

#End Region
#Region "Sub"
#End Region
#Region "Function"
#End Region
    End Class
End Namespace
