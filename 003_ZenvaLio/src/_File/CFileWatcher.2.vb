' Watches a single file path or a wildcard pattern and raises _evFileChanged with the instance
' key, a change type and a full file name. In FileSystem mode a FileSystemWatcher collects events,
' and a background loop creates, rebuilds or drops that watcher as its folder appears, errors or
' disappears. In Timer mode the same loop polls the matching files, diffs their date/size values
' against the last snapshot and queues Created, Changed and Deleted entries. Setting _FileName
' starts the loop thread. Every 30 ms the loop calls subEventHandler, which holds events back
' until _NotifyAfterMilliseconds have passed and then raises them. Dispose clears the lists,
' aborts the thread and disposes the watcher.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports System.Threading
Imports ZenvaLio._Folder

Namespace _File

''' <summary>
''' The _FileName setter runs on the caller's thread, FSW handlers run on the watcher's callback
''' thread, and the loop runs on its own thread; all of them share mud_FileSystemWatcher and the
''' lists.
''' </summary>
Public Class CFileWatcher
	Implements IDisposable

	'***Standaradvariable
	'''<summary>Enumeration Mode</summary>
	Public Enum EnumMode
		''' <summary>
		''' Events come from a FileSystemWatcher and are debounced before being raised.
		''' </summary>
		FileSystem = 0
		''' <summary>
		''' Files are polled every _CheckFile milliseconds and diffed against the previous snapshot.
		''' </summary>
		Timer = 1
	End Enum

	'***Privatevariable
	'''<summary>Privatevariable - Dispose</summary>
	Private mbDisposed As Boolean

	'''<summary>Privatevariable - Timeoutvaluereadfile (Dir)</summary>
	Private mlTimeoutCheckFile As Long = 1000

	'''<summary>Privatevariable - Timeoutvaluereadfile (Datetime/Size)</summary>
	Private mlCheckFile As Long = 1000

	'''<summary>Privatevariable - Key</summary>
	Private msKey As String

	'''<summary>Privatevariable - NotifyAfterMilliseconds</summary>
	Private mlNotifyAfterMilliseconds As Long = 200

	'''<summary>Privatevariable - FileSystemWatcher-Struk</summary>
	Private Structure TMyFileSystemWatcher
		''' <summary>
		''' Milliseconds between folder-existence checks in FileSystem mode; a value of 0 or less
		''' turns the checks off.
		''' </summary>
		Dim lCheckFolder As Long
		Dim sFileName As String
		''' <summary>
		''' True when the name contains ? or *, so each poll re-lists the pattern instead of reading
		''' one path.
		''' </summary>
		Dim bFileNameIsFolder As Boolean
		Dim typMyFileEvent As TMyFileSystemEvent
		''' <summary>
		''' Times the folder check in FileSystem mode and the poll interval in Timer mode.
		''' </summary>
		Dim sw_CheckFolder_FileName As Stopwatch
		''' <summary>
		''' True while a watcher has been set up successfully; the folder check compares it with the
		''' folder's real existence.
		''' </summary>
		Dim bCheckFolderIsAvailable As Boolean
		Dim typEnumMode As EnumMode
		''' <summary>
		''' Set by FSW_Error; on its next pass the loop disposes and recreates the watcher.
		''' </summary>
		Dim bFSWCreateError As Boolean
		''' <summary>
		''' Asks the loop to create the watcher on its next pass.
		''' </summary>
		Dim bFolderIsCreated As Boolean
		''' <summary>
		''' Asks the loop to dispose the watcher on its next pass.
		''' </summary>
		Dim bFSWSlowly As Boolean
		Dim bFolderIsDeleted As Boolean
	End Structure
	''' <summary>
	''' A structure held in a field, so assignments through Me.mud_FileSystemWatcher change the
	''' stored copy in place.
	''' </summary>
	Private mud_FileSystemWatcher As TMyFileSystemWatcher

	'''<summary>Privatevariable - FileSystem 'FileSystemWatcher (FSW)</summary>
	Private WithEvents FSW As FileSystemWatcher = Nothing

	'''<summary>Privatevariable - Timer (Seperate Task)</summary>
	Private mthTimerTask As Thread = Nothing

	'''<summary>Privatevariable - ListNewFiles</summary>
	Private mlstNew As List(Of TMyFileInfo) = New List(Of TMyFileInfo)

	'''<summary>Privatevariable - ListRemovedFiles</summary>
	Private mlstRemoved As List(Of String) = New List(Of String)

	'''<summary>Privatevariable - ListChangedFiles</summary>
	Private mlstChanged As List(Of System.IO.WatcherChangeTypes) = New List(Of System.IO.WatcherChangeTypes)

	'''<summary>Privatevariable - Structinfo</summary>
	Private Structure TMyFileSystemEvent
		''' <summary>
		''' Type and file name of the event waiting to be raised; in Timer mode they hold each
		''' queued entry just before it is raised.
		''' </summary>
		Dim Type As System.IO.WatcherChangeTypes
		Dim Cache_Filename As String
		Dim Cache_ID_NewEvent As Boolean
		''' <summary>
		''' Debounce clock; the pending event is raised only once this reaches
		''' _NotifyAfterMilliseconds.
		''' </summary>
		Dim sw_Before_NotifyAfterMilliseconds As Stopwatch
		''' <summary>
		''' Armed flag, true while an event is pending and its delay is running.
		''' </summary>
		Dim Cache_ID As Boolean
	End Structure

	'''<summary>Privatevariable - Fileinfo</summary>
	Private NotInheritable Class TMyFileInfo
		Public sName As String
		''' <summary>
		''' Holds the values as filled by modFile._DateTime_Size; a difference in either one counts
		''' as a change.
		''' </summary>
		Public Size As String
		Public Datetime As Long
	End Class

	'***Konstruktor/Destruktor
	'The Constructor of this class.
	Sub New(Optional ByVal iMode As EnumMode = EnumMode.FileSystem, Optional ByVal iTimerInterval As Integer = 200)

		''Set Key
		Me._Key = ZenvaLio._Misc.modMiscellaneous._Guid_Get()

		' A folder check runs every 2000 ms by default.
		Me.mud_FileSystemWatcher.lCheckFolder = 2000
		Me.mud_FileSystemWatcher.sFileName = String.Empty
		Me.mud_FileSystemWatcher.typEnumMode = iMode
		' The stopwatches are created stopped, so the first loop pass runs its check at once.
		Me.mud_FileSystemWatcher.sw_CheckFolder_FileName = New Stopwatch()
		Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds = New Stopwatch()
	End Sub


	'Public destructor Calls the object-dispose function
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	'Destructs object
	Private Sub Dispose(ByVal disposing As Boolean)
		' Later Dispose calls do nothing.
		If Not Me.mbDisposed Then

			Me.subDeInitObject()

			'***Set flag
			mbDisposed = True
		End If
	End Sub

	'***Eventhandling
	'Raises by: New 'Raises when: New FileChange event
	Public Event _evFileChanged(ByVal Key As String, ByVal Type As System.IO.WatcherChangeTypes, ByVal Filename As String)

#Region "Properties"
	'Filechanged-Event - Timeoutvaluereadfile
	Public Property _TimeoutCheckFile() As Long
		Get
			Return mlTimeoutCheckFile
		End Get
		Set(ByVal Value As Long)
			mlTimeoutCheckFile = Value
		End Set
	End Property

	'Filechanged-Event - Timeoutvaluereadfile (Datetime/Size)
	Public Property _CheckFile() As Long
		Get
			Return mlCheckFile
		End Get
		Set(ByVal Value As Long)
			mlCheckFile = Value
		End Set
	End Property

	'Privatevariable - Key
	Public Property _Key() As String
		Get
			Return msKey
		End Get
		Set(ByVal Value As String)
			msKey = Value
		End Set
	End Property

	'Filechanged-Event - NotifyAfterMilliseconds
	Public Property _NotifyAfterMilliseconds() As Long
		Get
			Return mlNotifyAfterMilliseconds
		End Get
		Set(ByVal value As Long)
			mlNotifyAfterMilliseconds = value
		End Set
	End Property

	'Property - CheckFolder
	Public Property _CheckFolder() As Long
		Get
			Return Me.mud_FileSystemWatcher.lCheckFolder
		End Get
		Set(ByVal Value As Long)
			Me.mud_FileSystemWatcher.lCheckFolder = Value
		End Set
	End Property

	'Property - Filename
	Public Property _FileName() As String
		Get
			Return Me.mud_FileSystemWatcher.sFileName
		End Get
		Set(ByVal Value As String)
			Dim lMax, lCount As Integer
			Dim aLIST As String() = New String() {}

			' Case-insensitive, so re-setting the same path with different casing does nothing;
			' the initial value is String.Empty, so setting an empty name first also does nothing.
			If String.Compare(Me.mud_FileSystemWatcher.sFileName, Value, True) <> 0 Then
				Me.mud_FileSystemWatcher.sFileName = Value

				Try
					If String.IsNullOrEmpty(Me.mud_FileSystemWatcher.sFileName) = False Then
						Try
							Select Case Me.mud_FileSystemWatcher.typEnumMode
								Case EnumMode.FileSystem
									' The loop builds the watcher on its next pass, off the
									' caller's thread.
									Me.mud_FileSystemWatcher.bFolderIsCreated = True
								Case EnumMode.Timer
									' Disarms any pending event for the previous name.
									Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = False
									' Only the new name is watched: the entries of the one before go.
									Me.mlstNew.Clear()
									Me.mlstChanged.Clear()

									If Me.mud_FileSystemWatcher.sFileName.IndexOfAny(New Char() {"?"c, "*"c}) >= 0 Then
										Me.mud_FileSystemWatcher.bFileNameIsFolder = True

										' Fills aLIST with the paths matching the pattern.
										Call modFile._List(Me.mud_FileSystemWatcher.sFileName, aLIST, 0)
										lMax = aLIST.Length - 1
										For lCount = 0 To lMax
											Me.mlstNew.Add(New TMyFileInfo)
											Me.mlstNew(mlstNew.Count - 1).sName = aLIST(lCount)
										Next lCount
									Else
										Me.mud_FileSystemWatcher.bFileNameIsFolder = False

										Me.mlstNew.Add(New TMyFileInfo)
										Me.mlstNew(mlstNew.Count - 1).sName = Me.mud_FileSystemWatcher.sFileName

									End If

									' Every initial entry is queued as Created, so files already
									' present are reported as Created once the notify delay has
									' passed.
									For lCount = 0 To Me.mlstNew.Count - 1
										Me.mlstChanged.Add(System.IO.WatcherChangeTypes.Created)
										With Me.mlstNew(lCount)
											Call modFile._DateTime_Size(.sName, .Datetime, .Size)
										End With
									Next lCount
							End Select
						Catch Excep As Exception
						End Try

						' Only one loop thread exists; it is started on the first non-empty name
						' or after it has ended, and later name changes reuse it.
						If Me.mthTimerTask Is Nothing OrElse Me.mthTimerTask.IsAlive = False Then
							Try
								Me.mthTimerTask = Nothing
								Me.mthTimerTask = New Thread(AddressOf Me.subTimerTask)
								Me.mthTimerTask.IsBackground = True
								Me.mthTimerTask.Start()
							Catch Excep As Exception
							End Try
						End If
					Else
						Select Case Me.mud_FileSystemWatcher.typEnumMode
							Case EnumMode.FileSystem
								' Asks for the watcher to be dropped; the thread is then aborted
								' right below.
								Me.mud_FileSystemWatcher.bFSWSlowly = True
							Case EnumMode.Timer

						End Select

						Try
							If Me.mthTimerTask IsNot Nothing AndAlso Me.mthTimerTask.IsAlive Then Me.mthTimerTask.Abort()
						Catch Excep As Exception
						End Try
						Me.mthTimerTask = Nothing

					End If
				Catch ExceP As Exception
				End Try
			End If

			aLIST = Nothing
		End Set
	End Property

#End Region

	'''<summary>Sub Clear Lists</summary>
	Private Sub subDeInitObject()
		Try
			Me.mlstNew.Clear()
			Me.mlstChanged.Clear()
			Me.mlstRemoved.Clear()
		Catch Excep As Exception
		End Try

		Me.mlstNew = Nothing
		Me.mlstChanged = Nothing
		Me.mlstRemoved = Nothing

		Try
			Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.Stop()
			Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.Stop()
		Catch Excep As Exception
		End Try

		Try
			' The thread is stopped before the watcher is disposed and the fields are cleared.
			If Me.mthTimerTask IsNot Nothing AndAlso Me.mthTimerTask.IsAlive Then Me.mthTimerTask.Abort()
		Catch Excep As Exception
		End Try
		Me.mthTimerTask = Nothing

		Try
			If Me.FSW IsNot Nothing Then Me.FSW.Dispose()
			Me.FSW = Nothing
		Catch Excep As Exception
		End Try

		Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename = Nothing
		Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds = Nothing
		Me.mud_FileSystemWatcher.sFileName = Nothing
		Me.mud_FileSystemWatcher.sw_CheckFolder_FileName = Nothing
	End Sub

	'''<summary>Sub which hold the Register and EventSender</summary>
	Private Sub subEventHandler()
		Dim I, lEnd As Integer
		Dim aLIST As String() = New String() {}

		Try
			Select Case Me.mud_FileSystemWatcher.typEnumMode
				Case EnumMode.FileSystem
					' Each FSW event restarts the clock, so the event is raised only after a quiet
					' spell. For example, with a 200 ms delay and events at 0, 100 and 150 ms, one
					' event is raised at about 350 ms or later, carrying the last path and type.
					If Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = False OrElse _
							Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.ElapsedMilliseconds < Me._NotifyAfterMilliseconds Then Exit Sub
					Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = False
					Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.Reset()

					Try
						RaiseEvent _evFileChanged(Me._Key, Me.mud_FileSystemWatcher.typMyFileEvent.Type, Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename)
					Catch Excep As Exception
					End Try
				Case EnumMode.Timer
					' A slot marked All has already been reported; the scan stops at the first
					' slot still pending, so I < Count means something is queued.
					lEnd = Me.mlstChanged.Count - 1
					I = 0
					While I <= lEnd
						If Me.mlstChanged(I) <> System.IO.WatcherChangeTypes.All Then Exit While
						I += 1
					End While

					' First pending work starts the delay and returns. Unlike FileSystem mode,
					' further changes do not restart the clock; they join the batch.
					If Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = False Then
						If I < Me.mlstChanged.Count OrElse Me.mlstRemoved.Count > 0 Then
							Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = True
							Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.Restart()
							Exit Select
						End If
					End If


					If Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = True AndAlso Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.ElapsedMilliseconds >= Me._NotifyAfterMilliseconds Then
						Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = False
						Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.Reset()

						If Me.mlstRemoved.Count > 0 Then
							' Only the copied count is removed, so names appended after the copy
							' stay queued for the next batch.
							aLIST = Me.mlstRemoved.ToArray()
							Me.mlstRemoved.RemoveRange(0, aLIST.Length)

							lEnd = aLIST.Length - 1
							I = 0
							While I <= lEnd
								Try
									Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename = aLIST(I)
									' Deleted entries are raised before the Created/Changed ones.
									Me.mud_FileSystemWatcher.typMyFileEvent.Type = System.IO.WatcherChangeTypes.Deleted
									RaiseEvent _evFileChanged(Me._Key, Me.mud_FileSystemWatcher.typMyFileEvent.Type, Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename)
								Catch Excep As Exception

								End Try

								I += 1
							End While
						End If
						lEnd = Me.mlstChanged.Count - 1
						I = 0
						While I <= lEnd
							' The slot is marked All before raising, so an exception in a handler
							' still counts the entry as reported and it is not repeated.
							If Me.mlstChanged(I) <> System.IO.WatcherChangeTypes.All Then
								Try
									Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename = mlstNew(I).sName
									Me.mud_FileSystemWatcher.typMyFileEvent.Type = mlstChanged(I)
									Me.mlstChanged(I) = System.IO.WatcherChangeTypes.All
									RaiseEvent _evFileChanged(Me._Key, Me.mud_FileSystemWatcher.typMyFileEvent.Type, Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename)
								Catch Excep As Exception
								End Try
							End If

							I += 1
						End While
					End If
			End Select

		Catch Excep As Exception
		End Try

		aLIST = Nothing
	End Sub

	'''<summary>Sub TKL FileChanged</summary>
	'''<param name="sender">Sender</param>
	'''<param name="e">The FileSystemEventArgs</param>
	Private Sub FSW_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FSW.Changed, FSW.Created, FSW.Deleted, FSW.Renamed
		Try
			' Renamed events also arrive here, and FullPath is then the new path; each call
			' overwrites the previous one, so only the last event within the delay is reported.
			Me.mud_FileSystemWatcher.typMyFileEvent.Type = e.ChangeType
			Me.mud_FileSystemWatcher.typMyFileEvent.Cache_Filename = e.FullPath

			Me.mud_FileSystemWatcher.typMyFileEvent.sw_Before_NotifyAfterMilliseconds.Restart()
			Me.mud_FileSystemWatcher.typMyFileEvent.Cache_ID = True
		Catch Excep As Exception
		End Try
	End Sub

	'''<summary>Sub TKL Error</summary>
	'''<param name="sender">Sender</param>
	'''<param name="e">The Error string</param>
	Private Sub FSW_Error(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs) Handles FSW.Error
		' Only sets a flag; the loop handles the rebuild on its own thread.
		Me.mud_FileSystemWatcher.bFSWCreateError = True
	End Sub

	'''<summary>Sub create FileSystemWatcher-Object</summary>
	Private Sub subCreateFSW()
		If String.IsNullOrEmpty(Me.mud_FileSystemWatcher.sFileName) = False Then
			Try
				'Set FSW
				If Me.FSW Is Nothing Then
					Me.FSW = New FileSystemWatcher

				End If
				' The watched name is split into its folder, which becomes Path, and its file
				' part, which becomes Filter, so a wildcard name watches the matching files in
				' that one folder.
				Me.FSW.Path = modFile._GetFolder(Me.mud_FileSystemWatcher.sFileName)
				Me.FSW.Filter = modFile._GetFileName(Me.mud_FileSystemWatcher.sFileName, True)
				Me.FSW.IncludeSubdirectories = False
				Me.FSW.NotifyFilter = CType(NotifyFilters.LastWrite Or NotifyFilters.FileName Or NotifyFilters.CreationTime Or NotifyFilters.Size, NotifyFilters)
				Me.FSW.EnableRaisingEvents = True

				' Recorded so the folder check does not request another creation.
				Me.mud_FileSystemWatcher.bCheckFolderIsAvailable = True

			Catch Excep As Exception
				' If setup throws, for example because the folder does not exist, the watcher is
				' dropped and marked unavailable; the folder check then requests a new try once
				' the folder exists.
				Me.subDisposeFSW()
			End Try
		End If
	End Sub

	'''<summary>Sub destroy FileSystemWatcher-Object</summary>
	Private Sub subDisposeFSW()
		Try
			If Me.FSW IsNot Nothing Then Me.FSW.Dispose()
		Catch Excep As Exception
		End Try
		Me.FSW = Nothing

		Me.mud_FileSystemWatcher.bCheckFolderIsAvailable = False
	End Sub

	'''<summary>Sub as a task (FSW, File newly created, file removed, file changed (size/datetime))</summary>
	Private Sub subTimerTask()
		Dim I, J As Integer
		Dim aLIST As String() = New String() {}
		Dim bID As Boolean
		Dim lDateTime As Long
		Dim sCreateDateTime As String
		' Snapshot of the current poll, reused and cleared on each pass.
		Dim Old As New List(Of TMyFileInfo)

		While True
			Try
				Select Case Me.mud_FileSystemWatcher.typEnumMode
					Case EnumMode.FileSystem
						' An error rebuild also clears the drop and create requests, since the
						' rebuild already covers both.
						If Me.mud_FileSystemWatcher.bFSWCreateError = True Then
							Me.mud_FileSystemWatcher.bFSWCreateError = False
							Me.mud_FileSystemWatcher.bFSWSlowly = False
							Me.mud_FileSystemWatcher.bFolderIsCreated = False

							subDisposeFSW()
							subCreateFSW()
						End If
						If Me.mud_FileSystemWatcher.bFSWSlowly = True Then
							Me.mud_FileSystemWatcher.bFSWSlowly = False
							subDisposeFSW()
						End If
						If Me.mud_FileSystemWatcher.bFolderIsCreated = True Then
							Me.mud_FileSystemWatcher.bFolderIsCreated = False
							subCreateFSW()
						End If
						' With the default 2000 ms, a deleted folder drops the watcher within
						' about 2 s, and a recreated folder brings it back within the same time.
						If Me._CheckFolder > 0 Then
							If Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.IsRunning = False OrElse Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.ElapsedMilliseconds >= Me._CheckFolder Then
								If String.IsNullOrEmpty(Me.mud_FileSystemWatcher.sFileName) = False Then
									'Check Path
									If modFolder._Exist(modFile._GetFolder(Me.mud_FileSystemWatcher.sFileName), 0) = True Then
										' Folder present but no watcher: request creation. Folder
										' gone while a watcher exists: request disposal.
										If Me.mud_FileSystemWatcher.bCheckFolderIsAvailable = False Then Me.mud_FileSystemWatcher.bFolderIsCreated = True
										bID = True
									Else
										If Me.mud_FileSystemWatcher.bCheckFolderIsAvailable = True Then Me.mud_FileSystemWatcher.bFSWSlowly = True
										bID = False
									End If
									Me.mud_FileSystemWatcher.bCheckFolderIsAvailable = bID
								Else
									Me.mud_FileSystemWatcher.bCheckFolderIsAvailable = False
								End If
								' Guarded because subDeInitObject sets this stopwatch to Nothing.
								If Me.mud_FileSystemWatcher.sw_CheckFolder_FileName IsNot Nothing Then Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.Restart()
							End If
						End If
					Case EnumMode.Timer
						'if timer 
						Try

							' Polls at most every _CheckFile ms, 1000 by default;
							' _TimeoutCheckFile is passed to each read.
							If Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.IsRunning = False OrElse Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.ElapsedMilliseconds >= Me._CheckFile Then

								'Check Files
								lDateTime = 0
								sCreateDateTime = String.Empty
								Try
									Old.Clear()

									If Me.mud_FileSystemWatcher.bFileNameIsFolder = True Then
										aLIST = Nothing
										aLIST = New String() {}

										Call modFile._List(Me.mud_FileSystemWatcher.sFileName, aLIST, 0)

										For I = 0 To aLIST.Length - 1
											Old.Add(New TMyFileInfo)
											Old(Old.Count - 1).sName = aLIST(I)
										Next I
									Else
										Old.Add(New TMyFileInfo)
										' In single-file mode the snapshot always holds the
										' watched name, so no Deleted entry arises there; a
										' vanished file shows only through changed date/size
										' values.
										Old(Old.Count - 1).sName = Me.mud_FileSystemWatcher.sFileName
									End If

									For I = 0 To Old.Count - 1
										Call modFile._DateTime_Size(Old(I).sName, lDateTime, sCreateDateTime, Me._TimeoutCheckFile)
										bID = True
										' A nonzero date with an empty size is not stored, so that
										' entry keeps Datetime 0 and Size Nothing for this pass.
										If lDateTime <> 0 AndAlso String.IsNullOrEmpty(sCreateDateTime) = True Then bID = False
										If bID = True Then
											Old(I).Datetime = lDateTime
											Old(I).Size = sCreateDateTime
										End If
									Next I

									' The loop walks backwards so that RemoveAt does not shift
									' entries not yet visited, and the parallel mlstChanged slot
									' is removed too. For example, known entries [a,b,c] and
									' snapshot [a,c,d] remove b, leaving [a,c], and then the next
									' loop appends d as Created at index 2.
									For I = Me.mlstNew.Count - 1 To 0 Step -1
										J = Old.FindIndex(Function(px As TMyFileInfo) px.sName.Equals(Me.mlstNew(I).sName, StringComparison.OrdinalIgnoreCase))
										If J < 0 Then
											Me.mlstRemoved.Add(Me.mlstNew(I).sName)

											Me.mlstNew.RemoveAt(I)
											If I < Me.mlstChanged.Count Then Me.mlstChanged.RemoveAt(I)
										End If
									Next I

									For I = 0 To Old.Count - 1
										J = Me.mlstNew.FindIndex(Function(px As TMyFileInfo) px.sName.Equals(Old(I).sName, StringComparison.OrdinalIgnoreCase))
										If J < 0 Then
											Me.mlstNew.Add(New TMyFileInfo)
											With Me.mlstNew(Me.mlstNew.Count - 1)
												.sName = Old(I).sName
												.Datetime = Old(I).Datetime
												.Size = Old(I).Size
											End With
											Me.mlstChanged.Add(System.IO.WatcherChangeTypes.Created)
										Else
											' A differing date or size marks the slot Changed and
											' stores the new values, so a later poll does not
											' report it again; this overwrites a Created entry
											' that has not yet been raised.
											If Old(I).Datetime <> Me.mlstNew(J).Datetime OrElse String.Compare(Old(I).Size, Me.mlstNew(J).Size, StringComparison.OrdinalIgnoreCase) <> 0 Then
												Me.mlstChanged(J) = System.IO.WatcherChangeTypes.Changed
												Me.mlstNew(J).Datetime = Old(I).Datetime
												Me.mlstNew(J).Size = Old(I).Size

											End If
										End If
									Next I
								Catch Excep As Exception
								End Try
								If Me.mud_FileSystemWatcher.sw_CheckFolder_FileName IsNot Nothing Then Me.mud_FileSystemWatcher.sw_CheckFolder_FileName.Restart()
							End If
						Catch Excep As Exception
						End Try
				End Select

			Catch Excep As Exception

			End Try

			' Runs on every pass, so events are raised from this thread with about 30 ms
			' granularity.
			Call Me.subEventHandler()

			Thread.Sleep(30)
		End While
	End Sub

End Class
End Namespace
