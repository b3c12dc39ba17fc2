' Translates message strings by looking them up in tables built from two config files: an internal
' file and an optional user file whose values override it. Each file has its own CConfig in timer
' mode, whose change event only sets that file's Changed flag. Setting a file name, or a flagged
' change seen by _Translate, rereads that file's headers and sets blnCallInit. _readHeaders then
' rebuilds oHeaders (lowercased header to index) and the parallel aValues list. _FindValue answers
' from these tables, and _Translate returns the original text when no non-empty translation
' exists.
Option Explicit On
Option Strict On

Imports System.Security.Permissions
Imports System.Threading

Namespace _Message

   ''' <summary>
   ''' Class to translate Messages
   ''' </summary>
   Public Class CMsg
      Implements IDisposable

      ''' <summary>
      ''' Set after the first _Dispose, so any later call returns at once.
      ''' </summary>
      Private blnDisposed As Boolean

#Region " Private Members "

      ''' <summary>
      ''' One per file: aHeaders is the header list from _ReadHeaders, and Changed is set by the
      ''' watcher event and cleared by _Translate.
      ''' </summary>
      Private Structure STCFileStuff
         ''' <summary>The config object to hold and read the file</summary>
         Dim ocfg As _Config.CConfig
         ''' <summary>Used to hold Headers read from file</summary>
         Dim aHeaders() As String
         ''' <summary>Flag to mark that headers have to be reread</summary>
         Dim Changed As Boolean
      End Structure

      ''' <summary>
      ''' All per-instance state; blnCallInit is raised whenever either file's headers are reloaded
      ''' and cleared only in _readHeaders.
      ''' </summary>
      Private Structure STCCollect
         ''' <summary>flag to mark change detected</summary>
         Dim chkFilechanged As Boolean
         ''' <summary>Filename used internal</summary>
         Dim sFilename As String
         ''' <summary>user defined filename read</summary>
         Dim sFilenameUser As String
         ''' <summary>Filedata internal</summary>
         Dim oInternal As STCFileStuff
         ''' <summary>filedata user</summary>
         Dim oUser As STCFileStuff
         ''' <summary>flag to mark that the lookup tables have to be rebuilt</summary>
         Dim blnCallInit As Boolean
      End Structure

      Private oMsg As STCCollect
      ''' <summary>
      ''' Maps lowercased header text to an index into aValues; as a SortedList, IndexOfKey does a
      ''' binary search.
      ''' </summary>
      Private oHeaders As New SortedList
      ''' <summary>
      ''' Parallel to oHeaders: the entry at index n is the translation for the header mapped to n.
      ''' </summary>
      Private aValues As New List(Of String)

#End Region

      ''' <summary>
      ''' all init done on new
      ''' </summary>
      Public Sub New()
         ' Exceptions during construction are swallowed, so the constructor never throws.
         Try
            '' startup
            oMsg.sFilename = String.Empty
            ' Both names start empty, so assigning an empty name is skipped by the property
            ' setters' equality check.
            oMsg.sFilenameUser = String.Empty

            '' intern
            ReDim oMsg.oInternal.aHeaders(-1)
            oMsg.oInternal.ocfg = New _Config.CConfig(_File.CFileWatcher.EnumMode.Timer, 1000L)
            ' The handler only flags the file; the reread is deferred to the next _Translate call.
            AddHandler oMsg.oInternal.ocfg._evFileChanged, AddressOf _WatcherChanged
            oMsg.oInternal.ocfg._FileName = String.Empty

            '' extern
            ReDim oMsg.oUser.aHeaders(-1)
            oMsg.oUser.ocfg = New _Config.CConfig(_File.CFileWatcher.EnumMode.Timer, 1000L)
            AddHandler oMsg.oUser.ocfg._evFileChanged, AddressOf _WatcherChangedUser
            oMsg.oUser.ocfg._FileName = String.Empty
         Catch
         End Try
      End Sub

      ''' <summary>
      ''' dispose of
      ''' </summary>
      Public Sub Dispose() Implements System.IDisposable.Dispose
         _Dispose(True)
         GC.SuppressFinalize(Me)
      End Sub

      ''' <summary>
      ''' the dispose to delete internals
      ''' </summary>
      Private Sub _Dispose(ByVal disposing As Boolean)
         If blnDisposed Then Exit Sub
         _KillObjects()
         blnDisposed = True
      End Sub

      ''' <summary>
      ''' delete the config objects
      ''' </summary>
      Private Sub _KillObjects()
         ' Handlers are removed before Dispose so the config objects no longer hold a reference
         ' back to this instance.
         With oMsg.oInternal
            ' Each file is cleaned up in its own Try, so a failure on the internal file does not
            ' stop the user file's cleanup.
            Try
               RemoveHandler .ocfg._evFileChanged, AddressOf _WatcherChanged
               .ocfg._FileName = String.Empty
               .ocfg.Dispose()
               .ocfg = Nothing
               .aHeaders = Nothing
               .aHeaders = Nothing
            Catch ex As Exception
            End Try
         End With

         With oMsg.oUser
            Try
               RemoveHandler .ocfg._evFileChanged, AddressOf _WatcherChangedUser
               .ocfg._FileName = String.Empty
               .ocfg.Dispose()
               .ocfg = Nothing
               .aHeaders = Nothing
               .aHeaders = Nothing
            Catch ex As Exception
            End Try
         End With
         ' After this the lookup tables are gone, so the instance must not be used for translation
         ' afterward.
         oHeaders.Clear()
         oHeaders = Nothing
         aValues.Clear()
         oHeaders = Nothing
         oMsg.oInternal = Nothing
         oMsg.oUser = Nothing
      End Sub

      ''' <summary>
      ''' user triggers re read
      ''' </summary>
      Public Property _CheckFileChanged() As Boolean
         Get
            Return oMsg.chkFilechanged
         End Get
         Set(ByVal Value As Boolean)
            ' Only a real change is passed on to both configs; any exception while doing so is
            ' swallowed.
            If oMsg.chkFilechanged <> Value Then
               oMsg.chkFilechanged = Value
               Try
                  oMsg.oInternal.ocfg._CheckFileChanged = oMsg.chkFilechanged
                  oMsg.oUser.ocfg._CheckFileChanged = oMsg.chkFilechanged
               Catch
               End Try
            End If
         End Set
      End Property

      ''' <summary>
      ''' internal file to use
      ''' </summary>
      Public Property _Filename() As String
         Get
            Return oMsg.sFilename
         End Get
         Set(ByVal Value As String)
            ' The comparison ignores case: going from "Msg.ini" to "MSG.INI" counts as no change
            ' and nothing is reloaded.
            If String.Compare(oMsg.sFilename, Value, True) = 0 Then Exit Property
            oMsg.sFilename = Value
            With oMsg.oInternal
               Try
                  .ocfg._FileName = String.Empty
                  .ocfg._FileName = oMsg.sFilename
                  .aHeaders = Nothing
                  .aHeaders = New String() {}
                  ' If _ReadHeaders throws, aHeaders keeps the empty array from the line above, so
                  ' the file contributes no headers.
                  .aHeaders = .ocfg._ReadHeaders()
               Catch ex As Exception
               End Try
               ' Set even after a failed read, so the next _Translate rebuilds the tables from
               ' whatever headers are now held.
               oMsg.blnCallInit = True
            End With
         End Set
      End Property

      ''' <summary>
      ''' user defined file with user translations
      ''' </summary>
      Public Property _FilenameUser() As String
         Get
            Return oMsg.sFilenameUser
         End Get
         Set(ByVal Value As String)
            ' Same case-insensitive no-change check as _Filename, applied to the user file.
            If String.Compare(oMsg.sFilenameUser, Value, True) = 0 Then Exit Property
            oMsg.sFilenameUser = Value
            With oMsg.oUser
               Try
                  .ocfg._FileName = String.Empty
                  .ocfg._FileName = oMsg.sFilenameUser
                  .aHeaders = Nothing
                  .aHeaders = New String() {}
                  .aHeaders = .ocfg._ReadHeaders()
               Catch ex As Exception
               End Try
               oMsg.blnCallInit = True
            End With
         End Set
      End Property

      ''' <summary>
      ''' triggered on internal file change
      ''' </summary>
      Private Sub _WatcherChanged(ByVal FileChange As IO.WatcherChangeTypes)
         ' Runs on each change event; several events before the next _Translate lead to a single
         ' reread.
         oMsg.oInternal.Changed = True
      End Sub

      ''' <summary>
      ''' triggered on user file change
      ''' </summary>
      Private Sub _WatcherChangedUser(ByVal FileChange As IO.WatcherChangeTypes)
         oMsg.oUser.Changed = True
      End Sub

      ''' <summary>
      ''' read the headers
      ''' </summary>
      Private Sub _readHeaders()
         ' Index last handed out in aValues; starting at -1 gives the first header index 0.
         Dim lCnt As Integer = -1
         Dim sHeader As String
         Dim sHeaderUser As String
         Dim l As Integer
         Dim j As Integer
         Dim sValueUser As String

         ' Without the flag, the tables from the previous rebuild are reused unchanged.
         If oMsg.blnCallInit = True Then
            oMsg.blnCallInit = False
            aValues.Clear()
            oHeaders.Clear()
            With oMsg.oInternal
               ' Only headers of the internal file become keys; a user entry counts only when its
               ' header also exists in the internal file.
               For l = 0 To .aHeaders.Length - 1
                  sValueUser = String.Empty
                  sHeader = .ocfg._Read(l, "UNREADABLE_1").ToLower
                  With oMsg.oUser
                     ' Linear scan for every internal header, so a rebuild costs internal count
                     ' times user count reads; the first match wins.
                     For j = 0 To .aHeaders.Length - 1
                        sHeaderUser = .ocfg._Read(j, "UNREADABLE_1").ToLower
                        ' Both sides are lowercased, so user "Hello" matches internal "hello".
                        If String.Compare(sHeader, sHeaderUser) = 0 Then
                           sValueUser = .ocfg._Read(j, "UNREADABLE_2")
                           Exit For
                        End If
                     Next
                  End With
                  Try
                     ' A non-empty user value wins. Example: internal "save" gives "Save", user
                     ' "SAVE" gives "Sichern", so aValues receives "Sichern".
                     If String.IsNullOrEmpty(sValueUser) Then sValueUser = .ocfg._Read(l, "UNREADABLE_2")
                     ' A header repeated in the internal file keeps its first occurrence; later
                     ' ones are skipped.
                     If Not (oHeaders.ContainsKey(sHeader)) Then
                        lCnt += 1
                        oHeaders.Add(sHeader, lCnt)
                        aValues.Add(sValueUser)
                     End If
                  Catch ex As Exception
                     ' Realigns the counter with the list after a failure, so the next stored
                     ' index matches its position in aValues.
                     lCnt = aValues.Count - 1
                  End Try
               Next
            End With
         End If
         sHeaderUser = Nothing
      End Sub

      ''' <summary>
      ''' CUSTOM function to check and translate a string
      ''' </summary>
      Public Function _Translate(ByVal Message As String) As String
         Dim sRtn As String = String.Empty
         With oMsg
            ' Changes flagged by the watchers are turned into fresh headers here, before the
            ' tables are rebuilt.
            If .oInternal.Changed = True Then
               With .oInternal
                  .Changed = False
                  .aHeaders = Nothing
                  .aHeaders = New String() {}
                  .aHeaders = .ocfg._ReadHeaders()
                  oMsg.blnCallInit = True
               End With
            End If
            If .oUser.Changed = True Then
               With .oUser
                  .Changed = False
                  .aHeaders = Nothing
                  .aHeaders = New String() {}
                  .aHeaders = .ocfg._ReadHeaders()
                  oMsg.blnCallInit = True
               End With
            End If
            _readHeaders()
            ' Null or empty input returns String.Empty; a missing or empty translation returns
            ' Message unchanged.
            If Not String.IsNullOrEmpty(Message) AndAlso _
               Not _FindValue(Message, sRtn) _
            Then
               sRtn = Message
            End If
         End With
         _Translate = sRtn
         sRtn = Nothing
      End Function

      ''' <summary>
      ''' find the translation of a header
      ''' </summary>
      Private Function _FindValue(ByVal FindHeader As String, ByRef RefValue As String) As Boolean
         Dim sResult As String = String.Empty
         Dim bResult As Boolean
         Dim lFind As Integer
         ' Lowercased to match the stored keys; IndexOfKey returns -1 when the header is absent.
         lFind = oHeaders.IndexOfKey(FindHeader.ToLower)
         ' Turns the position in the sorted list into the stored index into aValues.
         If lFind >= 0 Then lFind = CInt(oHeaders.GetByIndex(lFind))
         If lFind >= 0 Then
            sResult = aValues(lFind)
            ' An empty translation counts as not found, so the caller falls back to the original
            ' text.
            If Not String.IsNullOrEmpty(sResult) Then bResult = True
         End If
         RefValue = sResult
         _FindValue = bResult
         sResult = Nothing
      End Function

   End Class

End Namespace
