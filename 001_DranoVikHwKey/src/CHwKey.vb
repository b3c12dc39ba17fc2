Imports System.IO
Imports System.Threading
Imports ZenvaLio._File
Imports ZenvaLio._Date
Imports ZenvaLio._Misc
Imports ZenvaLio._String
Imports ZenvaLio._Folder
Imports ZenvaLio._Crypt

''' <summary>
''' Keeps a live list of hardware and licence keys and applies licence upgrade files to them. A
''' background thread runs _StartThread_Open through the phases Inz, Open and Run. Inz builds one
''' driver slot per EnumType value and Open opens each driver. Run reads each open driver into
''' KeyRecord entries and recounts them in _State._keyBudget. When a watched License.dat changes it
''' runs _Execute_FileUpgrade. Callers reach every record through one flat index from 0 to _MaxKey -
''' 1, which _DecodeKey maps to a slot and a record. Records are parsed by _ToStructure and written
''' back by _ToStr. _KeySlots and the count are shared with the worker and guarded by _Sync. The
''' constructor does not start the worker, so _Start must be called before any keys appear.
''' </summary>
Public Class CHwKey
          ''' <summary>
          ''' _running is set before the thread starts and cleared before it is aborted, so _Start
          ''' never creates a second worker while one is marked running.
          ''' </summary>
          Private Structure WorkerThreadState
               Public _running As Boolean
               Public _thread As Thread
          End Structure
          ''' <summary>
          ''' One watched folder: _fileName is that folder's License.dat, and _watcher raises
          ''' _CheckFileWatcher_Changed for that path.
          ''' </summary>
          Private Structure UpgradeFolder
               Public _folder As String
               Public _fileName As String
               Public _watcher As CFileWatcher
          End Structure

     ''' <summary>
     ''' _Read makes one slot per value, in numeric order, so the order of these values fixes the
     ''' order of records in the flat index.
     ''' </summary>
     Public Enum EnumType
          Lic
          Rockey4ND
     End Enum
     ''' <summary>
     ''' The worker's state machine; _StartThread_Close sets None, and both _Start and a reset set
     ''' Inz.
     ''' </summary>
     Private Enum WorkerPhase
          None = 0
          Inz = 1
          Open = 2
          Run = 3
     End Enum
     Private Structure MonitorState
          Public _phase As WorkerPhase
          ''' <summary>
          ''' Threshold for both the empty-slot count and the failed-read count in the worker; the
          ''' constructor sets 1, so one failure is enough to reset.
          ''' </summary>
          Public _reopenAttempts As Short
          ''' <summary>
          ''' Number of records exposed as _MaxKey. It is -1 from thread start until Open succeeds,
          ''' 0 after a close, and recounted on each Run pass.
          ''' </summary>
          Public _keyBudget As Short
          ''' <summary>
          ''' Filled in the constructor with every CInfo.GetInfo entry. _Execute_FileUpgrade
          ''' requires both the licence key's ID and the upgrade's target ID to appear here.
          ''' </summary>
          Public _pendingFiles As List(Of String)
          ''' <summary>
          ''' Set by the file watcher and at thread start. The Run phase clears it just before
          ''' calling _Execute_FileUpgrade.
          ''' </summary>
          Public _fileUpgradePending As Boolean
          ''' <summary>
          ''' The worker acts once the time since this moment reaches its current wait. Setting it
          ''' one day back makes the next 100 ms tick act at once.
          ''' </summary>
          Public _nextCheck As DateTime
          Public _watchers As List(Of UpgradeFolder)
     End Structure
     ''' <summary>
     ''' One driver per EnumType value with the records last read from it; _isOpen is the result of
     ''' the driver's _Open.
     ''' </summary>
     Private Structure KeySlot
          Public _keyType As EnumType
          Public _driver As IObj
          Public _records() As KeyRecord
          Public _isOpen As Boolean
     End Structure
     ''' <summary>
     ''' The driver's text for one record together with the structure _ToStructure parsed from it.
     ''' </summary>
     Private Structure KeyRecord
          Public _encryptedText As String
          Public _data As S_KeyData
     End Structure
     ''' <summary>
     ''' For Rockey4ND keys _hid holds the HID and _keyId is empty. For Lic keys _hid is -1 and
     ''' _keyId holds the KeyID, so -1 marks a Lic identity.
     ''' </summary>
     Private Structure KeyIdentity
          Public _hid As Long
          Public _keyId As String
     End Structure
     ''' <summary>
     ''' Parsed form of one record. Filler is overwritten with a fixed 8-character literal by both
     ''' _ToStructure and _ToStr.
     ''' </summary>
     Public Structure S_KeyData
          Public KeyID As String
          Public Filler As String
          Public dWrite As DateTime
          Public HID As Long
          Public Client As String
          Public Products() As S_KeyProduct
     End Structure
     ''' <summary>
     ''' Each value is stored as a single character holding its number, so inserting a member shifts
     ''' the codes of all members after it. Code 0 cannot be a product, because _ToStructure reads a
     ''' line starting with character 0 as the header.
     ''' </summary>
     Public Enum EnumKeyProducts
          None = 0
          TVM_Playout_Corporate
          TVM_MediaManager_Corporate
          TVM_VideoLogger_Corporate
          TVM_MediaEdit
          Radio_Playout_Corporate
          SportCGPlayout_Corporate
          TemplateCG_Corporate
          TVM_Playout_Basic
          TVM_Playout_Standard
          TVM_Playout_Advanced
          TVM_MediaManager_Basic
          TVM_MediaManager_Standard
          TVM_MediaManager_Advanced
          TVM_VideoLogger_Basic
          TVM_VideoLogger_Standard
          TVM_VideoLogger_Advanced
          Radio_Playout_Basic
          Radio_Playout_Standard
          Radio_Playout_Advanced
          SportCGPlayout_Basic
          SportCGPlayout_Standard
          SportCGPlayout_Advanced
          TemplateCG_Basic
          TemplateCG_Standard
          TemplateCG_Advanced
          TVM_AudioLogger_Corporate
          TVM_AudioLogger_Basic
          TVM_AudioLogger_Standard
          TVM_AudioLogger_Advanced
          AdvPlayout_Corporate
          AdvPlayout_Basic
          AdvPlayout_Standard
          AdvPlayout_Advanced
          Monitor_Corporate
          Monitor_Basic
          Monitor_Standard
          Monitor_Advanced
          SMSManager_Corporate
          SMSManager_Basic
          SMSManager_Standard
          SMSManager_Advanced
          Next_Playout
          Next_Libraries
          Next_AudioManager
          Next_Advertising
          Next_Billing
          Next_Scheduler
          Next_Multiradio
          Next_Eva
          Next_Light
          TVM_Playout_MediaPlayer
          Radio_Playout_MediaPlayer
          Next_Split
          IdraAdvFiller
          ZelosManualControl
          MicrophoneDetect
          KeyPad
          DeviceManager_Standard
          DTV_Check
          NetworkPlayback
          ServerAudioEncoder
          ClientAudioDecoder
          Cart
          HotKey
          Recorder
          GPS_TimeSync
          AudioCast
          DeviceManager_Basic
          DeviceManager_Advanced
          KhronosDelayPlayer
          PlayerLive
     End Enum
     ''' <summary>
     ''' MaxChannels, MaxUserM and MaxUserI are stored as two base-128 digits, giving a range of 0
     ''' to 16383. MaxValue is a single character.
     ''' </summary>
     Public Structure S_KeyProduct

          Public Key As EnumKeyProducts
          Public ExpireProduct As DateTime
          Public ExpireUpgrade As DateTime
          Public dWrite As DateTime
          Public MaxValue As Integer
          Public MaxChannels As Integer
          Public MaxUserM As Integer
          Public MaxUserI As Integer

     End Structure

     ''' <summary>
     ''' _evChanged, _evError and _evKeyAddedRemoved are raised on the worker thread while it holds
     ''' _Sync. A handler may call this class on the same thread, but must not wait on another
     ''' thread that needs _Sync.
     ''' </summary>
     Public Event _evChanged(ByVal iKey As Short)
     Public Event _evKeyAddedRemoved()
     Public Event _evError(ByVal Description As String)

     ''' <summary>
     ''' Starts empty, is filled by _Read in the Inz phase, and is replaced by a fresh empty array
     ''' in _StartThread_Close.
     ''' </summary>
     Private _KeySlots() As KeySlot = New KeySlot() {}
     ''' <summary>
     ''' Guards _KeySlots and _keyBudget. The lock is reentrant on one thread, so nested SyncLocks
     ''' in _KeyExist, _Execute_FileUpgrade and the worker do not block.
     ''' </summary>
     Private _Sync As New Object
     Private _ThreadHwKey As WorkerThreadState
     Private _State As MonitorState
     ''' <summary>
     ''' Left Nothing if construction or any GetInfo call throws; the calls on it in
     ''' _Execute_FileUpgrade sit inside Try blocks.
     ''' </summary>
     Private _ObjHwKey As MSBTLC60.CInfo = Nothing
     ''' <summary>
     ''' Milliseconds; 0 turns off the Run-phase check that forces a full close and reopen.
     ''' </summary>
     Private mTimerCheck As Long = 0L
     ''' <summary>
     ''' Milliseconds the worker waits between Run passes.
     ''' </summary>
     Private mTimerRead As Long = 60 * 1000L
     ''' <summary>
     ''' Milliseconds the worker waits after a failed read, a pass with no open slot, or a reset.
     ''' </summary>
     Private mTimerReopenRead As Long = 5 * 1000L

     ''' <summary>
     ''' Registers the two upgrade folders and loads the ID list from CInfo. It leaves the worker
     ''' stopped; _Start must be called.
     ''' </summary>
     Public Sub New()
          Dim I, MaxI As Integer
          Dim KeyName As String

          _State._pendingFiles = New List(Of String)
          _State._watchers = New List(Of UpgradeFolder)

          _UpgradeFromFolder_Add(modFolder._Name(modFolder.EnumFolder.TVM_Shared))
          _UpgradeFromFolder_Add(modFolder._Name(modFolder.EnumFolder.TVM))

          _State._reopenAttempts = 1
          _State._keyBudget = 0
          Try
               _ObjHwKey = New MSBTLC60.CInfo
               ' The first entry is read here and then discarded; the loop below reads entries 1
               ' to GetInfoMax into _pendingFiles. A throw stops the loop and keeps the entries
               ' added so far.
               KeyName = _ObjHwKey.GetInfo(1)
               MaxI = _ObjHwKey.GetInfoMax()
               For I = 1 To MaxI
                    _State._pendingFiles.Add(_ObjHwKey.GetInfo(I))
               Next
          Catch ex As Exception
               _ObjHwKey = Nothing
          End Try
          KeyName = String.Empty
          KeyName = Nothing
     End Sub
     ''' <summary>
     ''' The three timer properties are read again by the worker on each pass, so a new value takes
     ''' effect from the next pass.
     ''' </summary>
     Public Property _TimerCheck() As Long
          Get
               Return mTimerCheck
          End Get
          Set(ByVal Value As Long)
               mTimerCheck = Value
          End Set
     End Property
     Public Property _TimerRead() As Long
          Get
               Return mTimerRead
          End Get
          Set(ByVal Value As Long)
               mTimerRead = Value
          End Set
     End Property
     Public Property _TimerReopenRead() As Long
          Get
               Return mTimerReopenRead
          End Get
          Set(ByVal Value As Long)
               mTimerReopenRead = Value
          End Set
     End Property

     ''' <summary>
     ''' True when at least one indexed record passes the test below. A Lic record passes if it has
     ''' products, and any other model passes if the slot at _KeySlots(J) is open. Example: _MaxKey
     ''' = 2, index 0 is Lic with no products and index 1 is Lic with 3 products: the loop exits at
     ''' J = 1, 1 &lt; 2 leaves Ret False, and the result is True.
     ''' </summary>
     Public ReadOnly Property _KeyExist() As Boolean
          Get
               Dim Ret As Boolean = False
               Dim J As Integer
               Dim Test As Boolean
               ' Under the lock that the worker's teardown takes, so no key is read half gone.
               SyncLock _Sync
                    ' A count of 0 (after a close) returns False. A count of -1 (before Open) also
                    ' returns False, because the empty loop leaves J = 0 and 0 >= -1.
                    If _MaxKey = 0 Then
                         Ret = True
                    Else
                         For J = 0 To _MaxKey - 1
                              Test = False
                              Select Case _Model(J)
                                   Case EnumType.Lic
                                        With _Data(J)
                                             If .Products.Length > 0 Then
                                                  Test = True
                                             End If
                                        End With
                                   Case Else
                                        SyncLock _Sync
                                             If _KeySlots(J)._isOpen Then
                                                  Test = True
                                             End If
                                        End SyncLock
                              End Select
                              If Test Then
                                   Exit For
                              End If
                         Next
                         ' J reaches _MaxKey only when the loop ran to the end with no passing
                         ' record.
                         If J >= _MaxKey Then
                              Ret = True
                         End If
                    End If
               End SyncLock

               Return Not Ret
          End Get
     End Property
     ''' <summary>
     ''' Stays True from a watcher event until the worker's next Run pass. It comes back on if
     ''' _Execute_FileUpgrade finds no keys.
     ''' </summary>
     Public ReadOnly Property _FileUpgrade() As Boolean
          Get
               Return _State._fileUpgradePending
          End Get
     End Property
     ''' <summary>
     ''' Callers loop from 0 to _MaxKey - 1. The value can be -1 while the worker is starting.
     ''' </summary>
     Public ReadOnly Property _MaxKey() As Short
          Get
               Return _State._keyBudget
          End Get
     End Property
     ''' <summary>
     ''' Maps the flat index through _DecodeKey. An index out of range returns an empty S_KeyData
     ''' whose Products is Nothing.
     ''' </summary>
     Default Public Property _Data(ByVal iKey As Short) As S_KeyData
          Get
               Dim ThreadHwKey As Integer = -1
               Dim Struc As Integer = -1
               Call _DecodeKey(iKey, ThreadHwKey, Struc)
               If ThreadHwKey >= 0 AndAlso Struc >= 0 Then
                    Return _KeySlots(ThreadHwKey)._records(Struc)._data
               Else
                    Return Nothing
               End If
          End Get
          Set(ByVal Value As S_KeyData)
               Dim ThreadHwKey As Integer = -1
               Dim Struc As Integer = -1
               Call _DecodeKey(iKey, ThreadHwKey, Struc)
               ' The setter changes only the in-memory record and its text; _Write must be called
               ' to send it to the driver.
               If ThreadHwKey >= 0 AndAlso Struc >= 0 AndAlso _KeySlots IsNot Nothing Then
                    SyncLock _Sync
                         Try
                              _KeySlots(ThreadHwKey)._records(Struc)._data = Value
                              ' Keeps _encryptedText in step with the new data, so both fields
                              ' describe the same record.
                              _KeySlots(ThreadHwKey)._records(Struc)._encryptedText = _ToStr(_KeySlots(ThreadHwKey)._records(Struc)._data)
                         Catch ex As Exception
                         End Try
                    End SyncLock
               End If
          End Set
     End Property
     Public ReadOnly Property _Model(ByVal iKey As Short) As EnumType
          Get
               Dim Ret As EnumType

               Dim ThreadHwKey As Integer = -1
               Dim Struc As Integer = -1
               Call _DecodeKey(iKey, ThreadHwKey, Struc)
               If ThreadHwKey >= 0 AndAlso Struc >= 0 Then
                    Ret = _KeySlots(ThreadHwKey)._keyType
               Else
                    ' Out-of-range indexes report Lic, so callers such as _KeyExist cannot tell a
                    ' missing record from a Lic one by model alone.
                    Ret = EnumType.Lic
               End If

               Return Ret
          End Get
     End Property
     ''' <summary>
     ''' Linear search of one record's products for the first entry with a matching Key. With no
     ''' match, a bad index or a Nothing list, it returns a default S_KeyProduct: Key None, dates at
     ''' DateTime.MinValue and all maxima 0.
     ''' </summary>
     Public ReadOnly Property _Product(ByVal iKey As Integer, ByVal iProduct As EnumKeyProducts) As S_KeyProduct
          Get
               Dim Ret As New S_KeyProduct()

               Dim ThreadHwKey As Integer = -1
               Dim Struc As Integer = -1
               Dim I As Integer
               Call _DecodeKey(iKey, ThreadHwKey, Struc)
               If ThreadHwKey >= 0 AndAlso Struc >= 0 AndAlso _KeySlots IsNot Nothing Then
                    SyncLock _Sync
                         With _KeySlots(ThreadHwKey)._records(Struc)
                              Try
                                   If ._data.Products IsNot Nothing Then
                                        For I = 0 To (._data.Products.Count - 1)
                                             If ._data.Products(I).Key = iProduct Then
                                                  Ret = ._data.Products(I)
                                                  Exit For
                                             End If
                                        Next
                                   End If
                              Catch ex As Exception
                              End Try
                         End With
                    End SyncLock
               End If

               Return Ret
          End Get
     End Property

     ''' <summary>
     ''' Does nothing while a worker is marked running. The phase is set to Inz before Start so the
     ''' first pass builds the slots.
     ''' </summary>
     Public Sub _Start()
          If Not _ThreadHwKey._running Then
               If _StartThread_Create() Then
                    If Not _ThreadHwKey._thread.IsAlive Then
                         _State._phase = WorkerPhase.Inz
                         _ThreadHwKey._thread.Start()
                    End If
               End If
          End If
     End Sub
     ''' <summary>
     ''' The thread is stopped before the slots are closed, so the worker cannot reopen them
     ''' afterwards. Afterwards _running is False and _Start can create a new thread.
     ''' </summary>
     Public Sub _Stop()
          _StartThread_Stop()
          _StartThread_Close()
     End Sub
     ''' <summary>
     ''' Watches License.dat in Folder. The watcher's _Key is the list index it will take, and
     ''' _Execute_FileUpgrade lists candidate files from each watcher's _fileName.
     ''' </summary>
     Public Sub _UpgradeFromFolder_Add(ByVal Folder As String)
          Dim Ele As UpgradeFolder

          With Ele
               ._folder = modFolder._BackslashAdd(Folder)
               ._fileName = ._folder & "License.dat"

               ._watcher = New CFileWatcher(CFileWatcher.EnumMode.Normal, 1000)
               ._watcher._Key = CStr(_State._watchers.Count)
               ._watcher._CheckFile = 10000L
               AddHandler ._watcher._evFileChanged, AddressOf _CheckFileWatcher_Changed
               ._watcher._FileName = ._fileName
          End With
          _State._watchers.Add(Ele)
          Ele = Nothing
     End Sub
     ''' <summary>
     ''' Runs on the watcher's thread without _Sync and only marks work for the worker. A Deleted
     ''' change is ignored, an All change counts only if the file still exists, and any other change
     ''' counts.
     ''' </summary>
     Private Sub _CheckFileWatcher_Changed(ByVal Key As String, ByVal ChangeType As System.IO.WatcherChangeTypes, ByVal FileName As String)
          Dim ok As Boolean

          ok = False
          Select Case ChangeType
               Case WatcherChangeTypes.Deleted
               Case WatcherChangeTypes.All
                    ok = modFile._Exist(FileName)
               Case Else
                    ok = True
          End Select
          If ok Then
               ' Back-dating _nextCheck makes the worker's next 100 ms tick start a pass instead
               ' of waiting out _TimerRead.
               If Not _State._fileUpgradePending Then
                    _State._fileUpgradePending = True
                    _State._nextCheck = DateTime.UtcNow.AddDays(-1)
               End If
          End If
     End Sub
     ''' <summary>
     ''' Applies upgrade files to the current keys and returns True if at least one record was
     ''' rewritten and written to its driver. It first takes one identity per indexed record, then a
     ''' list of candidate files from the watched folders. For each identity it tries the files in
     ''' order until one is accepted. That file's content replaces the data of every record with the
     ''' same identity, and the file is deleted once a write succeeds. The worker calls it while
     ''' holding _Sync, and the nested locks in _Data and _Write do not block on the same thread.
     ''' </summary>
     Public Function _Execute_FileUpgrade() As Boolean
          Dim IRet As Boolean
          Dim Number As Long
          Dim Keys As List(Of KeyIdentity)
          Dim _nextIndex As Integer
          Dim _targetId As String
          Dim KeyName As String = String.Empty
          Dim LogText As String = String.Empty
          Dim Funz As String
          Dim IList As New List(Of String)
          Dim Data() As String = New String() {}
          Dim OK, Upgrade As Boolean
          Dim J, FileIndex, Index As Integer
          Dim KeyData As S_KeyData
          Dim Ele As KeyIdentity

          _targetId = String.Empty
          OK = False
          Ele = Nothing

          Keys = New List(Of KeyIdentity)()

          IRet = False
          OK = False
          If _KeySlots IsNot Nothing Then
               ' Ele is reused for every index, so each identity is a copy of its current fields;
               ' only Rockey4ND and Lic set them.
               For J = 0 To _MaxKey - 1
                    OK = True
                    KeyData = _Data(J)
                    Select Case _Model(J)
                         Case EnumType.Rockey4ND
                              Ele._hid = KeyData.HID
                              Ele._keyId = String.Empty

                         Case EnumType.Lic
                              Ele._hid = -1L
                              Ele._keyId = KeyData.KeyID

                    End Select
                    Keys.Add(Ele)
               Next

               ' Files are gathered only when at least one key exists; with no keys, Keys stays
               ' empty and the loops below do nothing.
               If OK Then
                    For _nextIndex = 0 To _State._watchers.Count - 1
                         Data = Nothing
                         Data = New String() {}
                         ' modFile._List is given the watched file path; it runs only when that
                         ' path's folder exists.
                         If modFolder._Exist(modFile._GetFolder(_State._watchers(_nextIndex)._fileName)) Then
                              modFile._List(_State._watchers(_nextIndex)._fileName, Data)
                         End If
                         If Data.Count > 0 Then
                              IList.AddRange(Data)
                         End If
                    Next
               End If
          End If

          ' With no keys to match, the pending flag is restored so a later Run pass tries again.
          If Not OK Then
               _State._fileUpgradePending = True
          End If

          For _nextIndex = 0 To Keys.Count - 1
               Upgrade = False
               For J = 0 To IList.Count - 1
                    KeyName = String.Empty
                    ' A listed file that is gone or cannot be read is skipped, and the next file
                    ' is tried.
                    If modFile._Exist(IList(J)) AndAlso modFile._ReadText(IList(J), KeyName) Then
                         OK = False
                         Try
                              ' _targetId is read after this call as the ID the file is meant for.
                              ' If _ObjHwKey is Nothing the call throws, the Catch swallows it,
                              ' and OK stays False.
                              Call _ObjHwKey.SetInfo5(KeyName, _targetId)
                              ' A file whose name starts with "License" can match only a Lic key,
                              ' and only when both that key's KeyID and _targetId appear in
                              ' _pendingFiles. Any other file matches a key by comparing
                              ' _targetId, parsed as a Long, with the key's HID.
                              If modFile._GetFileName(IList(J), True).StartsWith("License") Then
                                   If Keys(_nextIndex)._hid = -1L Then
                                        If _State._pendingFiles.FindIndex(Function(Name As String) String.Compare(Name, Keys(_nextIndex)._keyId) = 0) >= 0 Then
                                             Index = _State._pendingFiles.FindIndex(Function(Name As String) String.Compare(Name, _targetId) = 0)
                                             If Index >= 0 Then
                                                  OK = True
                                             End If
                                        End If
                                   End If
                              Else
                                   ' A _targetId that does not parse as a Long is taken as 0.
                                   If Not Long.TryParse(_targetId, Number) Then
                                        Number = 0L
                                   End If
                                   If Number = Keys(_nextIndex)._hid Then
                                        OK = True
                                   End If
                              End If
                         Catch ex As Exception
                         End Try

                         If OK Then
                              Try
                                   ' LogText is filled from the file by SetInfo6 and then
                                   ' decrypted. The second argument is _targetId for a Lic key, or
                                   ' _NumberCrypt of the matched HID for a hardware key.
                                   Call _ObjHwKey.SetInfo6(KeyName, LogText)

                                   If Keys(_nextIndex)._hid = -1L Then
                                        Funz = _targetId
                                   Else
                                        Funz = _NumberCrypt(Number)
                                   End If

                                   Funz = _StrDeCryptTripleDES(LogText, Funz)
                                   LogText = Funz.TrimEnd()
                                   ' Only a decrypted text starting with "#" counts as a valid
                                   ' upgrade. Any other result, or an exception in this block,
                                   ' leaves Upgrade False and moves on to the next file.
                                   If LogText.StartsWith("#") Then

                                        Call _ObjHwKey.SetInfo7(KeyName)

                                        If Keys(_nextIndex)._hid = -1L Then
                                             Funz = _targetId
                                        Else
                                             Funz = _NumberCrypt(Number)
                                        End If

                                        ' The file text is decrypted with the same second argument
                                        ' as LogText, then its first two characters are dropped
                                        ' before _ToStructure parses it.
                                        Funz = _StrDeCryptTripleDES(KeyName, Funz)
                                        KeyName = Funz.TrimEnd()

                                        LogText = LogText.Remove(0, 2)
                                        KeyName = KeyName.Remove(0, 2)

                                        Upgrade = True
                                   End If

                              Catch ex As Exception
                              End Try

                              'Aggiornamento effettuato
                              If Upgrade Then
                                   ' Leaving the loop here keeps J at the accepted file's index;
                                   ' FileIndex uses it to delete that file.
                                   Exit For
                              End If
                         End If

                    End If
               Next
               If Upgrade Then
                    ' J is reused for the record loop, so the accepted file's position is saved
                    ' first.
                    FileIndex = J
                    For J = 0 To _MaxKey - 1
                         KeyData = _Data(J)
                         OK = False
                         ' A Lic record matches on KeyID and takes _targetId as its new KeyID. A
                         ' hardware record matches on HID. Every matching index is rewritten, not
                         ' only the first.
                         If Keys(_nextIndex)._hid = -1L Then
                              If KeyData.KeyID = Keys(_nextIndex)._keyId Then
                                   OK = True
                                   KeyData.KeyID = _targetId
                              End If
                         Else
                              If KeyData.HID = Keys(_nextIndex)._hid Then
                                   OK = True
                              End If
                         End If
                         If OK Then
                              ' The upgrade text replaces the record's products and header. KeyID
                              ' and HID come from KeyData, because _ToStructure does not set them.
                              _ToStructure(KeyName, KeyData)
                              _Data(J) = KeyData
                              ' The file is deleted only after the driver write succeeds, so a
                              ' failed write leaves it in place to be retried.
                              If _Write(J) Then
                                   modFile._Delete(IList(FileIndex))
                                   IRet = True
                              End If
                         End If
                    Next
               End If
          Next
          Keys.Clear()
          IList.Clear()
          Data = Nothing
          Keys = Nothing
          IList = Nothing
          Data = Nothing
          Ele = Nothing
          LogText = Nothing
          KeyName = Nothing
          Funz = Nothing
          _targetId = Nothing
          KeyData = Nothing

          Return IRet
     End Function
     ''' <summary>
     ''' Re-serialises a record with _ToStr, stores the text back into the slot, and passes it to
     ''' the driver. The driver receives the slot-relative index from _DecodeKey; for example, with
     ''' slots holding 1 and 4 records, flat index 3 becomes slot 1, record 2. It returns False for
     ''' a bad index, a thrown exception or a driver refusal; a refusal also raises _evError when
     ''' the driver gives a message.
     ''' </summary>
     Public Function _Write(ByVal iKey As Integer) As Boolean
          Dim ThreadHwKey As Integer = -1
          Dim Struc As Integer = -1
          Dim Ret As Boolean = False
          Dim Buffer, Str As String
          Dim Record As KeyRecord

          Buffer = String.Empty

          Str = String.Empty


          Call _DecodeKey(iKey, ThreadHwKey, Struc)
          If ThreadHwKey >= 0 Then
               If Struc >= 0 AndAlso _KeySlots IsNot Nothing Then
                    SyncLock _Sync
                         Try
                              ' Record is a structure copy, so it must be assigned back into the
                              ' array for the new text to stay.
                              Record = _KeySlots(ThreadHwKey)._records(Struc)
                              Buffer = _ToStr(Record._data)
                              Record._encryptedText = Buffer

                              _KeySlots(ThreadHwKey)._records(Struc) = Record

                              Ret = _KeySlots(ThreadHwKey)._driver._Write(Struc, Record._data.KeyID, Buffer)

                              If Not Ret Then
                                   Call _KeySlots(ThreadHwKey)._driver._GetError(Str)
                                   If Not String.IsNullOrEmpty(Str) Then
                                        RaiseEvent _evError(Str)
                                   End If
                              End If

                         Catch ex As Exception
                         End Try
                    End SyncLock
               End If
          End If

          _Write = Ret

          Buffer = Nothing
          Str = Nothing
          Record = Nothing
     End Function
     ''' <summary>
     ''' Returns True even when a worker is already marked running, without making a new thread;
     ''' _Start then sees IsAlive and does not start it again. The background flag lets the process
     ''' exit while the worker loops.
     ''' </summary>
     Private Function _StartThread_Create() As Boolean
          Dim Ret As Boolean = False
          Try
               If Not _ThreadHwKey._running Then
                    Dim tThread = New Thread(AddressOf _StartThread_Open)
                    With _ThreadHwKey
                         ._thread = tThread
                         ._thread.IsBackground = True
                         ._running = True
                    End With
               End If

               Ret = True

          Catch ex As Exception

          End Try
          Return Ret
     End Function
     ''' <summary>
     ''' _running is cleared first so _Start can create a new worker afterwards. _thread is dropped
     ''' even when Abort throws.
     ''' </summary>
     Private Sub _StartThread_Stop()
          Try
               If _ThreadHwKey._running Then
                    _ThreadHwKey._running = False
                    _ThreadHwKey._thread.Abort()

               End If
          Catch ex As Exception
          End Try
          _ThreadHwKey._thread = Nothing
     End Sub
     ''' <summary>
     ''' The worker loop. It wakes every 100 ms and runs a pass only once the time since _nextCheck
     ''' reaches VList, the wait chosen by the previous pass. Each pass runs one phase. A pass that
     ''' requests a reset closes every slot and returns to Inz after the _TimerReopenRead wait.
     ''' UpgradeFile = -1 back-dates _nextCheck so the next pass runs at once.
     ''' </summary>
     Private Sub _StartThread_Open()
          Const TimeOutUpgradeFileDelay As Long = 100L
          Dim bLoop As Boolean = False
          Dim DateReopen, Data As DateTime
          Dim ElapsedMilliSeconds As Boolean
          Dim UpgradeFile As Integer
          Dim ElapsedCheck As Boolean
          Dim MaxKey As Integer
          Dim Copert As Short
          Dim VList As Long
          Dim I, J As Integer
          Dim K As Short
          Dim ElapsedError As Boolean = False
          Dim MaxKeyElapsed As Integer
          Dim StrError As String
          Dim StDataArea3 As KeyRecord
          Dim ElapsedActual As Boolean

          StDataArea3 = Nothing

          Copert = 0
          K = 0
          VList = TimeOutUpgradeFileDelay

          ElapsedActual = False
          MaxKeyElapsed = -1
          StrError = String.Empty

          ' The count is -1 until the first successful Open, and the upgrade flag is set so the
          ' first Run pass also checks the folders.
          _State._keyBudget = -1
          _State._fileUpgradePending = True

          _State._nextCheck = DateTime.UtcNow.AddDays(-1)

          While True

               If _ElapsedMilliseconds(_State._nextCheck) >= VList Then
                    ElapsedMilliSeconds = False
                    ElapsedError = False
                    UpgradeFile = 0

                    Select Case _State._phase
                         Case WorkerPhase.Inz
                              If _KeySlots Is Nothing Then
                                   _KeySlots = New KeySlot() {}
                              End If
                              SyncLock _Sync
                                   ' _Read appends to _KeySlots, so it relies on the array being
                                   ' empty here, which holds after thread start and after
                                   ' _StartThread_Close.
                                   Call _Read()

                                   For I = 0 To _KeySlots.Count - 1
                                        Try
                                             _KeySlots(I)._driver._Init()
                                        Catch ex As Exception
                                        End Try
                                   Next
                              End SyncLock

                              ' The Open phase follows 100 ms later.
                              _State._phase = WorkerPhase.Open
                              VList = TimeOutUpgradeFileDelay

                         Case WorkerPhase.Open
                              SyncLock _Sync
                                   For I = 0 To _KeySlots.Count - 1
                                        Try
                                             ' An exception from one driver leaves that slot's
                                             ' _isOpen unchanged, and the other slots are still
                                             ' opened.
                                             _KeySlots(I)._isOpen = _KeySlots(I)._driver._Open
                                        Catch ex As Exception
                                        End Try
                                   Next
                              End SyncLock
                              ' Having no slots at all counts as a failure. With _reopenAttempts
                              ' at 1 the first such pass requests a reset.
                              If _KeySlots.Count < 1 Then
                                   K += 1
                                   VList = _TimerReopenRead
                                   If K >= _State._reopenAttempts Then
                                        ElapsedMilliSeconds = True
                                   End If
                              Else
                                   ' The count starts from 0, and ElapsedActual makes the first
                                   ' Run pass rebuild every record whether or not a driver reports
                                   ' a change.
                                   _State._phase = WorkerPhase.Run
                                   _State._nextCheck = DateTime.UtcNow.AddDays(-1)

                                   DateReopen = DateTime.UtcNow
                                   _State._keyBudget = 0
                                   Data = DateTime.UtcNow

                                   VList = TimeOutUpgradeFileDelay
                                   ElapsedActual = True
                              End If

                         Case WorkerPhase.Run
                              VList = _TimerRead

                              ' _nextCheck is set at the end of every pass, so this measures the
                              ' time since the previous pass. Because the outer test already
                              ' waited VList, any _TimerCheck not larger than _TimerRead forces a
                              ' reset on every Run pass.
                              If _TimerCheck > 0 Then
                                   If _ElapsedMilliseconds(_State._nextCheck) >= _TimerCheck Then
                                        ElapsedMilliSeconds = True
                                        DateReopen = DateTime.UtcNow
                                   End If
                              End If
                              bLoop = False
                              SyncLock _Sync
                                   For I = 0 To _KeySlots.Count - 1
                                        If _KeySlots(I)._isOpen Then
                                             bLoop = True
                                             MaxKey = _KeySlots(I)._driver._MaxKey
                                             ' Each slot's previous share is taken off before its
                                             ' read and added back afterwards, so the count stays
                                             ' the sum of the current records. Example: with a
                                             ' closed Lic slot holding 1 record and an open
                                             ' Rockey4ND slot holding 2, the first pass counts 1,
                                             ' then 3. Later passes go 3 to 2 to 3, then 3 to 1 to
                                             ' 3.
                                             If Not ElapsedActual Then
                                                  _State._keyBudget -= MaxKey

                                                  If _State._keyBudget < 0 Then
                                                       _State._keyBudget = 0

                                                  End If
                                             End If
                                             If _KeySlots(I)._driver._Read(ElapsedCheck) Then
                                                  MaxKey = _KeySlots(I)._driver._MaxKey
                                                  ' Records are rebuilt only when the driver flags
                                                  ' ElapsedCheck or on the first pass; otherwise the
                                                  ' old records stay and only the count is restored.
                                                  If ElapsedCheck OrElse ElapsedActual Then
                                                       Try
                                                            _KeySlots(I)._records = Nothing
                                                            With _KeySlots(I)
                                                                 ._records = Nothing
                                                                 ._records = New KeyRecord() {}
                                                            End With
                                                       Catch ex As Exception
                                                       End Try

                                                       ' Each record takes its text, ClientID and HID from
                                                       ' the driver and is parsed by _ToStructure. Reusing
                                                       ' StDataArea3 keeps each stored record's product
                                                       ' array separate, because _ToStructure assigns a new
                                                       ' array rather than editing the old one.
                                                       For J = 0 To MaxKey - 1

                                                            StDataArea3._encryptedText = _KeySlots(I)._driver(J)
                                                            StDataArea3._data.KeyID = _KeySlots(I)._driver._ClientID(J)
                                                            StDataArea3._data.HID = _KeySlots(I)._driver._HID(J)

                                                            _ToStructure(StDataArea3._encryptedText, StDataArea3._data)

                                                            ReDim Preserve _KeySlots(I)._records(_KeySlots(I)._records.Length)
                                                            _KeySlots(I)._records(_KeySlots(I)._records.Length - 1) = StDataArea3

                                                            ' The count rises one record at a time, and
                                                            ' _evChanged reports each new total, so handlers see
                                                            ' 1, 2, 3 rather than the final count.
                                                            _State._keyBudget += 1

                                                            Try
                                                                 RaiseEvent _evChanged(_State._keyBudget)

                                                            Catch ex As Exception
                                                            End Try

                                                       Next

                                                       StDataArea3._encryptedText = String.Empty
                                                       StDataArea3._data.KeyID = String.Empty
                                                       If StDataArea3._data.Products IsNot Nothing Then
                                                            StDataArea3._data.Products = Nothing
                                                       End If

                                                       StDataArea3._data.Products = Nothing
                                                  Else
                                                       _State._keyBudget += MaxKey
                                                  End If
                                             Else
                                                  ' A failed read ends this pass's slot loop, so later
                                                  ' slots are not read. It also counts toward a reset.
                                                  _KeySlots(I)._driver._GetError(StrError)
                                                  If Not String.IsNullOrEmpty(StrError) Then
                                                       RaiseEvent _evError(StrError)
                                                  End If

                                                  Copert += 1
                                                  VList = _TimerReopenRead

                                                  Exit For

                                             End If
                                        Else
                                             ' A Lic slot that is not open still counts one
                                             ' record. That record is read from the driver only
                                             ' while the slot has none, so it persists across
                                             ' passes.
                                             If _KeySlots(I)._keyType = EnumType.Lic Then
                                                  MaxKey = 1

                                                  If Not ElapsedActual Then
                                                       _State._keyBudget -= MaxKey
                                                       If _State._keyBudget < 0 Then
                                                            _State._keyBudget = 0
                                                       End If
                                                  End If

                                                  If _KeySlots(I)._records.Length = 0 Then

                                                       For J = 0 To MaxKey - 1

                                                            StDataArea3._encryptedText = _KeySlots(I)._driver(J)
                                                            StDataArea3._data.KeyID = _KeySlots(I)._driver._ClientID(J)
                                                            StDataArea3._data.HID = _KeySlots(I)._driver._HID(J)

                                                            _ToStructure(StDataArea3._encryptedText, StDataArea3._data)

                                                            ReDim Preserve _KeySlots(I)._records(_KeySlots(I)._records.Length)
                                                            _KeySlots(I)._records(_KeySlots(I)._records.Length - 1) = StDataArea3
                                                       Next
                                                       StDataArea3._encryptedText = String.Empty
                                                       StDataArea3._data.KeyID = String.Empty
                                                  End If

                                                  _State._keyBudget += MaxKey

                                             End If
                                        End If
                                   Next

                                   ' A pass with no open slot counts as a failure, just like a
                                   ' failed read.
                                   If Not bLoop Then
                                        Copert += 1
                                        VList = _TimerReopenRead
                                   End If

                                   ' The flag is cleared before the upgrade so that a watcher
                                   ' event arriving during it marks a new pass. A successful
                                   ' upgrade forces a reset and an immediate Inz, so every driver
                                   ' is read again from scratch.
                                   If _State._fileUpgradePending Then
                                        _State._fileUpgradePending = False

                                        ElapsedError = True

                                        If _Execute_FileUpgrade() Then
                                             ElapsedMilliSeconds = True

                                             UpgradeFile = -1

                                        End If
                                   End If

                                   ElapsedActual = False

                                   If bLoop Then
                                        If I > _KeySlots.Count - 1 Then
                                             Copert = 0
                                             If MaxKeyElapsed <> _State._keyBudget Then
                                                  MaxKeyElapsed = _State._keyBudget
                                                  ' While an upgrade is still pending the change is
                                                  ' not reported; it is reported on the pass that
                                                  ' finds the count still different.
                                                  If Not _State._fileUpgradePending Then
                                                       RaiseEvent _evKeyAddedRemoved()
                                                  End If
                                             End If
                                        End If
                                   End If

                                   ' Reaching the threshold reports any count change, then closes
                                   ' and reopens every slot.
                                   If Copert >= _State._reopenAttempts Then

                                        If MaxKeyElapsed <> _State._keyBudget Then
                                             MaxKeyElapsed = _State._keyBudget
                                             If Not _State._fileUpgradePending Then
                                                  RaiseEvent _evKeyAddedRemoved()
                                             End If
                                        End If

                                        ElapsedMilliSeconds = True

                                   End If
                              End SyncLock

                              ' A watcher event that arrived during this pass, with no upgrade
                              ' run, makes the next pass run at once.
                              If _State._fileUpgradePending AndAlso Not ElapsedError Then
                                   UpgradeFile = -1
                              End If

                    End Select

                    ' A reset closes every slot, zeroes the count and returns to Inz after the
                    ' _TimerReopenRead wait. UpgradeFile = -1 overrides that wait below.
                    If ElapsedMilliSeconds Then
                         _StartThread_Close()
                         _State._phase = WorkerPhase.Inz

                         ElapsedMilliSeconds = False
                         Copert = 0
                         K = 0
                         VList = _TimerReopenRead
                    End If

                    ' UpgradeFile is only 0 or -1, so _nextCheck is either now (wait VList) or a
                    ' day back (act on the next tick).
                    If UpgradeFile <> 0 Then
                         _State._nextCheck = DateTime.UtcNow.AddDays(UpgradeFile)
                    Else
                         _State._nextCheck = DateTime.UtcNow
                    End If
               End If
               Thread.Sleep(100)
          End While
     End Sub
     ''' <summary>
     ''' Appends one slot per EnumType value from 0 up to the bound _Enum_GetMax returns, each with
     ''' its driver and an empty record array. If that call throws, the bound is -1, no slots are
     ''' made, and the Open phase treats this as a failure.
     ''' </summary>
     Private Sub _Read()
          Dim Elemento As Integer
          Dim I As Integer
          Const FunzNoneTemp As Integer = -1

          Try
               Elemento = _Enum_GetMax(GetType(EnumType))
          Catch ex As Exception
               Elemento = FunzNoneTemp
          End Try

          For I = 0 To Elemento
               ReDim Preserve _KeySlots(_KeySlots.Length)
               With _KeySlots(_KeySlots.Length - 1)
                    ._keyType = CType(I, EnumType)

                    Select Case ._keyType
                         Case EnumType.Rockey4ND
                              ._driver = New CRockey4ND()
                         Case EnumType.Lic
                              ._driver = New HardwareLicense()
                    End Select
                    ._records = New KeyRecord() {}
               End With
          Next

     End Sub

     ''' <summary>
     ''' Stops the worker and closes the slots, then unhooks and disposes each watcher so no file
     ''' event reaches this instance afterwards.
     ''' </summary>
     Public Sub _Dispose()
          Dim I As Integer
          Dim Watcher As UpgradeFolder

          Try
               _Stop()
               _StartThread_Close()
          Catch ex As Exception
          End Try

          Try
               For I = 0 To _State._watchers.Count - 1
                    Watcher = _State._watchers(I)
                    If Watcher._watcher IsNot Nothing Then
                         RemoveHandler Watcher._watcher._evFileChanged, AddressOf _CheckFileWatcher_Changed
                         Watcher._watcher.Dispose()
                    End If
                    ' List items are structure copies, so the changed copy is written back.
                    _State._watchers(I) = Watcher
                    Watcher = Nothing
               Next
          Catch ex As Exception
          End Try

          Try

               _State._watchers.Clear()

          Catch ex As Exception
          End Try

     End Sub
     ''' <summary>
     ''' Sets phase None and closes every driver. It then leaves _KeySlots as a new empty array,
     ''' which _Read requires before it appends the next set.
     ''' </summary>
     Private Sub _StartThread_Close()
          Dim I As Integer

          Try
               _State._phase = WorkerPhase.None
          Catch ex As Exception
          End Try

          Try
               ' The count goes first and the slots go under the lock, so _KeyExist never reads
               ' a count of keys that are gone.
               SyncLock _Sync
                    _State._keyBudget = 0
                    For I = 0 To _KeySlots.Count - 1
                         _KeySlots(I)._driver._Close()
                         _KeySlots(I)._driver = Nothing
                         _KeySlots(I)._records = Nothing
                         _KeySlots(I)._records = Nothing
                         _KeySlots(I)._isOpen = False
                    Next

                    _KeySlots = Nothing
                    _KeySlots = Nothing
                    _KeySlots = New KeySlot() {}
               End SyncLock
          Catch ex As Exception
          End Try
     End Sub
     ''' <summary>
     ''' Maps a flat index to a slot and a record within it. MinMem holds the running total
     ''' including slot I, and MaxMem the total before it, so Struc = iKey - MaxMem. Example: with
     ''' slot counts 1 and 4, index 3 gives slot 1, record 2, while index 5 fits nowhere and both
     ''' outputs stay -1. Negative indexes also return -1, and slots with no records are passed
     ''' over.
     ''' </summary>
     Private Sub _DecodeKey(ByVal iKey As Short, ByRef ThreadHwKey As Integer, ByRef Struc As Integer)
          Dim I As Integer

          Dim MinMem As Integer = 0
          Dim MaxMem As Integer = 0

          ThreadHwKey = -1
          Struc = -1

          If iKey > -1 Then
               If _KeySlots IsNot Nothing Then
                    SyncLock _Sync
                         For I = 0 To _KeySlots.Count - 1
                              MinMem += _KeySlots(I)._records.Count
                              If MinMem >= (iKey + 1) Then
                                   ThreadHwKey = I
                                   Exit For
                              End If
                              MaxMem += _KeySlots(I)._records.Count
                         Next
                         If ThreadHwKey > -1 Then
                              Struc = ((iKey + 1) - MaxMem) - 1
                              If (Struc < 0) OrElse (Struc >= _KeySlots(I)._records.Count) Then
                                   Struc = -1
                              End If
                         End If
                    End SyncLock
               End If
          End If
     End Sub
     ''' <summary>
     ''' Parses a record's text into stKeyData. Segments are split on tab plus CRLF. A segment
     ''' starting with character 0 is the header: the 8-character filler, three date characters,
     ''' then a tab and the client text. Every other segment is one product. Products always ends up
     ''' as a new array, empty when there are no product lines. Any exception ends the parse and
     ''' keeps what was read so far. KeyID and HID are left unchanged.
     ''' </summary>
     Public Sub _ToStructure(ByVal sData As String, ByRef stKeyData As S_KeyData)
          Dim I, J, K As Integer
          Dim Data As String
          Dim stKeyProduct As New S_KeyProduct()
          Dim MyDateTime As DateTime

          stKeyData.Filler = "WelsaLio"

          If stKeyData.Products Is Nothing Then
               ReDim stKeyData.Products(-1)
          Else
               Erase stKeyData.Products
               stKeyData.Products = Nothing
               ReDim stKeyData.Products(-1)
          End If

          Try
               If sData.StartsWith(vbCrLf) Then sData = sData.Remove(0, 2)
               Do
                    ' The last segment has no separator after it, so the remainder itself is the
                    ' segment, and Math.Min keeps the Remove within range.
                    Data = sData.Split({vbTab & vbCrLf}, 2, StringSplitOptions.None)(0)
                    sData = sData.Remove(0, Math.Min(sData.Length, Data.Length + 3))

                    If Not String.IsNullOrEmpty(Data) Then
                         If Not String.IsNullOrEmpty(Data.TrimEnd) Then
                              If Asc(Data.Substring(0, 1)) = 0 Then
                                   With stKeyData
                                        .Filler = Data.Substring(1, 8)
                                        ' The date is stored as the year minus 2000, then month
                                        ' and day; for example, codes 21, 3, 15 give 2021-03-15. A
                                        ' zero year, month or day gives now plus 30 years, and
                                        ' 2020-01-01 gives yesterday. An impossible date throws
                                        ' and ends the parse.
                                        K = 2000 + Asc(Data.Substring(9, 1))
                                        J = Asc(Data.Substring(10, 1))
                                        I = Asc(Data.Substring(11, 1))
                                        If K > 2000 AndAlso (J <> 0 AndAlso I <> 0) Then
                                             If K = 2020 AndAlso J = 1 AndAlso I = 1 Then
                                                  MyDateTime = DateTime.UtcNow.AddDays(-1)
                                             Else
                                                  MyDateTime = New DateTime(K, J, I)
                                             End If
                                        Else
                                             MyDateTime = DateTime.UtcNow.AddYears(30)
                                        End If

                                        .dWrite = MyDateTime
                                        MyDateTime = Nothing
                                        ' Thirteen characters cover the marker, the filler, the
                                        ' date and the tab; what follows is the client text.
                                        If Data.Length <= 13 Then
                                             Data = String.Empty
                                        Else
                                             Data = Data.Remove(0, 13)
                                        End If

                                        .Client = Data

                                   End With
                              Else
                                   With stKeyProduct
                                        ' Product characters: code, MaxValue, product expiry date,
                                        ' upgrade expiry date, then three base-128 pairs. A zero
                                        ' date part leaves the expiry at DateTime.MinValue.
                                        .Key = CType(Asc(Data.Substring(0, 1)), EnumKeyProducts)
                                        .dWrite = stKeyData.dWrite
                                        .ExpireProduct = Nothing
                                        .ExpireUpgrade = Nothing

                                        .MaxValue = Asc(Data.Substring(1, 1))

                                        K = 2000 + Asc(Data.Substring(2, 1))
                                        J = Asc(Data.Substring(3, 1))
                                        I = Asc(Data.Substring(4, 1))
                                        If K >= 2000 AndAlso J > 0 AndAlso I > 0 Then
                                             MyDateTime = New DateTime(K, J, I)
                                        Else
                                             MyDateTime = Nothing
                                        End If
                                        .ExpireProduct = MyDateTime
                                        MyDateTime = Nothing

                                        K = 2000 + Asc(Data.Substring(5, 1))
                                        J = Asc(Data.Substring(6, 1))
                                        I = Asc(Data.Substring(7, 1))

                                        If K >= 2000 AndAlso J > 0 AndAlso I > 0 Then
                                             MyDateTime = New DateTime(K, J, I)
                                        Else
                                             MyDateTime = Nothing
                                        End If
                                        .ExpireUpgrade = MyDateTime
                                        MyDateTime = Nothing

                                        Try
                                             ' Older lines without the pair characters get
                                             ' MaxUserM 1, MaxUserI 0, and a channel count chosen
                                             ' by the product name suffix: 1, 4, 8 or 255. A name
                                             ' with none of these suffixes is given no channel
                                             ' count here.
                                             If Data.Length >= 13 Then
                                                  .MaxChannels = Asc(Data.Substring(8, 1))
                                                  .MaxChannels = (.MaxChannels * 128) + Asc(Data.Substring(9, 1))
                                                  .MaxUserM = Asc(Data.Substring(10, 1))
                                                  .MaxUserM = (.MaxUserM * 128) + Asc(Data.Substring(11, 1))
                                                  .MaxUserI = Asc(Data.Substring(12, 1))
                                                  .MaxUserI = (.MaxUserI * 128) + Asc(Data.Substring(13, 1))
                                             Else
                                                  .MaxUserM = 1
                                                  .MaxUserI = 0
                                                  Try
                                                       If .Key.ToString.ToUpper().EndsWith("_BASIC") Then
                                                            .MaxChannels = 1
                                                       ElseIf .Key.ToString.ToUpper().EndsWith("_STANDARD") Then
                                                            .MaxChannels = 4
                                                       ElseIf .Key.ToString.ToUpper().EndsWith("_ADVANCED") Then
                                                            .MaxChannels = 8
                                                       ElseIf .Key.ToString.ToUpper().EndsWith("_CORPORATE") Then
                                                            .MaxChannels = 255
                                                       End If
                                                  Catch es2 As Exception
                                                  End Try
                                             End If
                                        Catch es3 As Exception
                                        End Try
                                   End With

                                   ' The array grows by one per product line, keeping the order in
                                   ' which lines appear in the text.
                                   ReDim Preserve stKeyData.Products(stKeyData.Products.Length)
                                   stKeyData.Products(stKeyData.Products.Length - 1) = stKeyProduct

                              End If
                         End If
                    Else
                         Exit Do
                    End If
               Loop
          Catch es1 As Exception
          End Try

          MyDateTime = Nothing
          Data = Nothing
     End Sub
     ''' <summary>
     ''' Builds the text that _ToStructure reads. The header comes first, then a tab. Each product
     ''' follows as CRLF, its characters, then a tab. Round trip: a dWrite in or before the year
     ''' 2000 is written as zeros and reads back as now plus 30 years, and 2020-01-01 reads back as
     ''' yesterday.
     ''' </summary>
     Public Function _ToStr(ByVal stKeyData As S_KeyData) As String
          Dim x As Long
          Dim I As Integer
          Dim sb As New System.Text.StringBuilder()
          Dim Left, Right As Integer

          If String.IsNullOrEmpty(stKeyData.Filler) Then
               stKeyData.Filler = String.Empty
          End If
          stKeyData.Filler = "WelsaLio"

          sb.Append(vbCrLf)
          Try
               ' The NUL marker is what _ToStructure uses to tell the header from a product line.
               sb.AppendFormat("{0}{1}", Chr(0), stKeyData.Filler)

               If stKeyData.dWrite.Year > 2000 AndAlso stKeyData.dWrite.Month >= 1 AndAlso stKeyData.dWrite.Day >= 1 Then
                    x = stKeyData.dWrite.Year - 2000

                    sb.AppendFormat("{0}{1}{2}", Chr(x), Chr(stKeyData.dWrite.Month), Chr(stKeyData.dWrite.Day))
               Else
                    sb.AppendFormat("{0}{1}{2}", Chr(0), Chr(0), Chr(0))
               End If
               sb.AppendFormat(vbTab & "{0}", stKeyData.Client)
          Catch ex As Exception
          End Try
          sb.Append(vbTab)

          If stKeyData.Products IsNot Nothing Then
               For I = 0 To stKeyData.Products.Count - 1
                    With stKeyData.Products(I)

                         Try

                              ' A product is written only if it has a MaxValue above 0 or at least
                              ' one expiry in or after 1900. A default product, with MaxValue 0
                              ' and both expiries at DateTime.MinValue, is left out entirely.
                              If (.MaxValue > 0) OrElse (((.ExpireProduct.Year >= 1900) AndAlso (.ExpireProduct.Month >= 1) AndAlso (.ExpireProduct.Day >= 1)) OrElse (((.ExpireUpgrade.Year >= 1900) AndAlso (.ExpireUpgrade.Month >= 1)) AndAlso (.ExpireUpgrade.Day >= 1))) Then
                                   sb.Append(vbCrLf)
                                   sb.AppendFormat("{0}{1}", Chr(.Key), Chr(.MaxValue))

                                   If (.ExpireProduct.Year >= 1900) AndAlso (.ExpireProduct.Month >= 1) AndAlso (.ExpireProduct.Day >= 1) Then
                                        x = .ExpireProduct.Year - 2000

                                        sb.AppendFormat("{0}{1}{2}", Chr(x), Chr(.ExpireProduct.Month), Chr(.ExpireProduct.Day))
                                   Else
                                        sb.AppendFormat("{0}{1}{2}", Chr(0), Chr(0), Chr(0))
                                   End If

                                   If ((.ExpireUpgrade.Year >= 1900) AndAlso (.ExpireUpgrade.Month >= 1)) AndAlso (.ExpireUpgrade.Day >= 1) Then
                                        x = .ExpireUpgrade.Year - 2000
                                        sb.AppendFormat("{0}{1}{2}", Chr(x), Chr(.ExpireUpgrade.Month), Chr(.ExpireUpgrade.Day))
                                   Else
                                        sb.AppendFormat("{0}{1}{2}", Chr(0), Chr(0), Chr(0))
                                   End If

                                   ' Base-128 split; for example, MaxChannels 300 gives 2 and 44,
                                   ' and _ToStructure rebuilds 2 * 128 + 44 = 300.
                                   Left = (.MaxChannels - (.MaxChannels Mod 128)) / 128
                                   Right = (.MaxChannels Mod 128)
                                   sb.AppendFormat("{0}{1}", Chr(Left), Chr(Right))
                                   Left = (.MaxUserM - (.MaxUserM Mod 128)) / 128
                                   Right = (.MaxUserM Mod 128)
                                   sb.AppendFormat("{0}{1}", Chr(Left), Chr(Right))
                                   Left = (.MaxUserI - (.MaxUserI Mod 128)) / 128
                                   Right = (.MaxUserI Mod 128)
                                   sb.AppendFormat("{0}{1}", Chr(Left), Chr(Right))

                                   sb.Append(vbTab)

                              End If


                         Catch ex As Exception
                         End Try

                    End With
               Next
          End If

          ' Only the closing separator goes: the last value's character may itself be a tab or
          ' a space.
          _ToStr = sb.ToString(0, sb.Length - 1)
          sb.Clear()
          sb = Nothing

          Return _ToStr

     End Function
     ''' <summary>
     ''' Returns the member name for each listed product; None, or any value without a Case, gives
     ''' an empty string, so a new enum member needs its own Case here.
     ''' </summary>
     Public Function _ToStr(ByVal iValue As EnumKeyProducts) As String
          Dim Ret As String = String.Empty

          Select Case iValue
               Case EnumKeyProducts.TVM_MediaManager_Corporate
                    Ret = "TVM_MediaManager_Corporate"
               Case EnumKeyProducts.TVM_Playout_Corporate
                    Ret = "TVM_Playout_Corporate"
               Case EnumKeyProducts.TVM_MediaEdit
                    Ret = "TVM_MediaEdit"
               Case EnumKeyProducts.TVM_VideoLogger_Corporate
                    Ret = "TVM_VideoLogger_Corporate"
               Case EnumKeyProducts.Radio_Playout_Corporate
                    Ret = "Radio_Playout_Corporate"
               Case EnumKeyProducts.SportCGPlayout_Corporate
                    Ret = "SportCGPlayout_Corporate"
               Case EnumKeyProducts.TemplateCG_Corporate
                    Ret = "TemplateCG_Corporate"
               Case EnumKeyProducts.TVM_MediaManager_Basic
                    Ret = "TVM_MediaManager_Basic"
               Case EnumKeyProducts.TVM_MediaManager_Standard
                    Ret = "TVM_MediaManager_Standard"
               Case EnumKeyProducts.TVM_MediaManager_Advanced
                    Ret = "TVM_MediaManager_Advanced"
               Case EnumKeyProducts.TVM_Playout_Basic
                    Ret = "TVM_Playout_Basic"
               Case EnumKeyProducts.TVM_Playout_Standard
                    Ret = "TVM_Playout_Standard"
               Case EnumKeyProducts.TVM_Playout_Advanced
                    Ret = "TVM_Playout_Advanced"
               Case EnumKeyProducts.TVM_VideoLogger_Basic
                    Ret = "TVM_VideoLogger_Basic"
               Case EnumKeyProducts.TVM_VideoLogger_Standard
                    Ret = "TVM_VideoLogger_Standard"
               Case EnumKeyProducts.TVM_VideoLogger_Advanced
                    Ret = "TVM_VideoLogger_Advanced"
               Case EnumKeyProducts.Radio_Playout_Basic
                    Ret = "Radio_Playout_Basic"
               Case EnumKeyProducts.Radio_Playout_Standard
                    Ret = "Radio_Playout_Standard"
               Case EnumKeyProducts.Radio_Playout_Advanced
                    Ret = "Radio_Playout_Advanced"
               Case EnumKeyProducts.SportCGPlayout_Basic
                    Ret = "SportCGPlayout_Basic"
               Case EnumKeyProducts.SportCGPlayout_Standard
                    Ret = "SportCGPlayout_Standard"
               Case EnumKeyProducts.SportCGPlayout_Advanced
                    Ret = "SportCGPlayout_Advanced"
               Case EnumKeyProducts.TemplateCG_Basic
                    Ret = "TemplateCG_Basic"
               Case EnumKeyProducts.TemplateCG_Standard
                    Ret = "TemplateCG_Standard"
               Case EnumKeyProducts.TemplateCG_Advanced
                    Ret = "TemplateCG_Advanced"
               Case EnumKeyProducts.TVM_AudioLogger_Corporate
                    Ret = "TVM_AudioLogger_Corporate"
               Case EnumKeyProducts.TVM_AudioLogger_Basic
                    Ret = "TVM_AudioLogger_Basic"
               Case EnumKeyProducts.TVM_AudioLogger_Standard
                    Ret = "TVM_AudioLogger_Standard"
               Case EnumKeyProducts.TVM_AudioLogger_Advanced
                    Ret = "TVM_AudioLogger_Advanced"
               Case EnumKeyProducts.AdvPlayout_Corporate
                    Ret = "AdvPlayout_Corporate"
               Case EnumKeyProducts.AdvPlayout_Basic
                    Ret = "AdvPlayout_Basic"
               Case EnumKeyProducts.AdvPlayout_Standard
                    Ret = "AdvPlayout_Standard"
               Case EnumKeyProducts.AdvPlayout_Advanced
                    Ret = "AdvPlayout_Advanced"
               Case EnumKeyProducts.Monitor_Corporate
                    Ret = "Monitor_Corporate"
               Case EnumKeyProducts.Monitor_Basic
                    Ret = "Monitor_Basic"
               Case EnumKeyProducts.Monitor_Standard
                    Ret = "Monitor_Standard"
               Case EnumKeyProducts.Monitor_Advanced
                    Ret = "Monitor_Advanced"
               Case EnumKeyProducts.SMSManager_Corporate
                    Ret = "SMSManager_Corporate"
               Case EnumKeyProducts.SMSManager_Basic
                    Ret = "SMSManager_Basic"
               Case EnumKeyProducts.SMSManager_Standard
                    Ret = "SMSManager_Standard"
               Case EnumKeyProducts.SMSManager_Advanced
                    Ret = "SMSManager_Advanced"
               Case EnumKeyProducts.Next_Playout
                    Ret = "Next_Playout"
               Case EnumKeyProducts.Next_Libraries
                    Ret = "Next_Libraries"
               Case EnumKeyProducts.Next_AudioManager
                    Ret = "Next_AudioManager"
               Case EnumKeyProducts.Next_Advertising
                    Ret = "Next_Advertising"
               Case EnumKeyProducts.Next_Billing
                    Ret = "Next_Billing"
               Case EnumKeyProducts.Next_Scheduler
                    Ret = "Next_Scheduler"
               Case EnumKeyProducts.Next_Multiradio
                    Ret = "Next_Multiradio"
               Case EnumKeyProducts.Next_Eva
                    Ret = "Next_Eva"
               Case EnumKeyProducts.Next_Light
                    Ret = "Next_Light"
               Case EnumKeyProducts.TVM_Playout_MediaPlayer
                    Ret = "TVM_Playout_MediaPlayer"
               Case EnumKeyProducts.Radio_Playout_MediaPlayer
                    Ret = "Radio_Playout_MediaPlayer"
               Case EnumKeyProducts.Next_Split
                    Ret = "Next_Split"
               Case EnumKeyProducts.IdraAdvFiller
                    Ret = "IdraAdvFiller"
               Case EnumKeyProducts.ZelosManualControl
                    Ret = "ZelosManualControl"
               Case EnumKeyProducts.MicrophoneDetect
                    Ret = "MicrophoneDetect"
               Case EnumKeyProducts.KeyPad
                    Ret = "KeyPad"
               Case EnumKeyProducts.DeviceManager_Standard
                    Ret = "DeviceManager_Standard"
               Case EnumKeyProducts.DeviceManager_Basic
                    Ret = "DeviceManager_Basic"
               Case EnumKeyProducts.DeviceManager_Advanced
                    Ret = "DeviceManager_Advanced"
               Case EnumKeyProducts.DTV_Check
                    Ret = "DTV_Check"
               Case EnumKeyProducts.NetworkPlayback
                    Ret = "NetworkPlayback"
               Case EnumKeyProducts.KhronosDelayPlayer
                    Ret = "KhronosDelayPlayer"
               Case EnumKeyProducts.ServerAudioEncoder
                    Ret = "ServerAudioEncoder"
               Case EnumKeyProducts.ClientAudioDecoder
                    Ret = "ClientAudioDecoder"
               Case EnumKeyProducts.Cart
                    Ret = "Cart"
               Case EnumKeyProducts.HotKey
                    Ret = "HotKey"
               Case EnumKeyProducts.Recorder
                    Ret = "Recorder"
               Case EnumKeyProducts.GPS_TimeSync
                    Ret = "GPS_TimeSync"
               Case EnumKeyProducts.AudioCast
                    Ret = "AudioCast"
               Case EnumKeyProducts.PlayerLive
                    Ret = "PlayerLive"
          End Select

          _ToStr = Ret
          Ret = Nothing
     End Function

End Class
