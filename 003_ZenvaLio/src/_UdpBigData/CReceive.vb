Imports ZenvaLio._Udp.CReceive
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace _UdpBigData
''' <summary>
''' Wraps a UDP receiver, acknowledges chunks that ask for it, and rebuilds messages split into
''' headed chunks before raising _evReceive; datagrams without a header are passed through.
''' </summary>
Public Class CReceive
	Public Event _evConnect(Key As String)
	Public Event _evDisconnect(Key As String)
	Public Event _evError(Key As String, Type As EnumReceiveError, Value As String)
	Public Event _evReceive(Key As String, oData As S_ReceiveData)
	''' <summary>
	''' Milliseconds an incomplete message may wait for its remaining chunks before _Exec_Timer
	''' discards it.
	''' </summary>
	Public Property _TimeOut As Long = 1000 * 60
	Public Property _ReceiveData_ExecuteImmediately As Boolean = True
	Public Property _TimerSleep As Integer = 10
	''' <summary>
	''' Milliseconds an ID/step pair is remembered so duplicate chunks can be dropped; zero or less
	''' turns duplicate checking off.
	''' </summary>
	Public Property _CheckSameID_RemoveAfter As Integer = 1000 * 60
	''' <summary>
	''' Setting True starts the background loop that drains the queue every _TimerSleep
	''' milliseconds; False asks it to cancel.
	''' </summary>
	Public Property _InternalTimer As Boolean
		Get
			Return stPrivate.bInternalTimer
		End Get
		Set( _
		bValue As Boolean)
			stPrivate.bInternalTimer = bValue
			If Not stPrivate.bInternalTimer Then
				If bgw_Background.IsBusy Then
					bgw_Background.CancelAsync()
				End If
			Else
				If Not bgw_Background.IsBusy Then
					bgw_Background.RunWorkerAsync()
				End If
			End If
		End Set
	End Property
	''' <summary>
	''' One message being rebuilt: vStep marks which chunks have arrived and vValue holds them, both
	''' sized to iStepMax and indexed by iStep minus one.
	''' </summary>
	Private Class C_Receive
		Public ID As String = ""
		Public dUtcNow As Date = Nothing
		Public iStepMax As Integer
		Public vStep As New List(Of Boolean)
		Public vValue As New List(Of S_ReceiveList)
		Public swElapsed As New Stopwatch
		Public Sub _Close()
			swElapsed.Stop()
		End Sub
		Public Sub New( _
		ID As String, _
		dUtcNow As Date, _
		iStepMax As Integer)
			Me.ID = ID
			Me.dUtcNow = dUtcNow
			Me.iStepMax = iStepMax
			
			vStep.Clear()
			vValue.Clear()
			For i = 1 To iStepMax
				vStep.Add(False)
				vValue.Add(Nothing)
			Next
			swElapsed.Restart()
		End Sub
	End Class
	''' <summary>
	''' Remembers one ID/step key so a repeated chunk is ignored until its stopwatch passes
	''' _CheckSameID_RemoveAfter.
	''' </summary>
	Private Class C_ReceiveID
		Public ID As String
		Public swElapsed As New Stopwatch
		Public Sub New( _
		ID As String)
			Me.ID = ID
			swElapsed.Restart()
		End Sub
		Public Sub _Close()
			Try
				swElapsed.Stop()
			Catch ex As Exception
			End Try
		End Sub
	End Class
	''' <summary>
	''' Fields parsed from the 67-character chunk header by _GetHeader.
	''' </summary>
	Private Structure S_Header
		Public ID As String
		Public dUtcNow As Date
		Public iStep As Integer
		Public iStepMax As Integer
		Public PortAck As Integer
	End Structure
	Private Structure S_Private
		Public bInternalTimer As Boolean
	End Structure
	Private Structure S_ReceiveList
		Public Key As String
		Public dReceive As Date
		Public Data As S_ReceiveData
	End Structure
	Private WithEvents oReceive As New ZenvaLio._Udp.CReceive
	Private WithEvents oSend As New ZenvaLio._Udp.CSend
	Private stPrivate As S_Private
	Private vReceive As New List(Of C_Receive)
	''' <summary>
	''' Queue of received datagrams waiting for _Exec_Timer, shared by the receive handler and the
	''' background loop.
	''' </summary>
	Private vReceiveList As New List(Of S_ReceiveList)
	Private vReceiveID As New List(Of C_ReceiveID)
	Private WithEvents bgw_Background As New BackgroundWorker
	Private oZip As New _Zip.GZipStream
	Public Sub New()
		bgw_Background.WorkerSupportsCancellation = True
		' The background loop stays off until _InternalTimer is set True.
		_InternalTimer = False
	End Sub
	''' <summary>
	''' Each wrapper below forwards to the inner receiver and returns a default instead of throwing.
	''' </summary>
	Public ReadOnly Property _IsConnected As Boolean
		Get
			Try
				Return oReceive._IsConnected
			Catch ex As Exception
				Return False
			End Try
		End Get
	End Property
	Public ReadOnly Property _Local As ZenvaLio._Udp.S_Connection
		Get
			Try
				Return oReceive._Local
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property
	Public ReadOnly Property _Status As EnumIpStatus
		Get
			Try
				Return oReceive._Status
			Catch ex As Exception
				Return EnumIpStatus.Disconnected
			End Try
		End Get
	End Property
	Public Property _Key As String
		Get
			Try
				Return oReceive._Key
			Catch ex As Exception
				Return ""
			End Try
		End Get
		Set( _
		value As String)
			Try
				oReceive._Key = value
			Catch ex As Exception
			End Try
		End Set
	End Property
	Public Sub _Connect( _
	iPort As Integer)
		Try
			oReceive._Connect(iPort)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub _Connect( _
	Address As String, _
	iPort As Integer)
		Try
			oReceive._Connect(Address, iPort)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub _Connect( _
	Address As String, _
	iPort As Integer, _
	bReuseAddress As Boolean)
		Try
			oReceive._Connect(Address, iPort, bReuseAddress)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub _Disconnect()
		Try
			oReceive._Disconnect()
		Catch ex As Exception
		End Try
	End Sub
	Public Sub _Send( _
	Address As String, _
	Port As Integer, _
	vByte As Byte())
		Try
			oReceive._Send(Address, Port, vByte)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub _Send( _
	Address As String, _
	Port As Integer, _
	Value As String)
		Try
			oReceive._Send(Address, Port, Value)
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Connect, disconnect and error events are passed through unchanged.
	''' </summary>
	Private Sub oReceive__evConnect(Key As String) Handles oReceive._evConnect
		RaiseEvent _evConnect(Key)
	End Sub
	Private Sub oReceive__evDisconnect(Key As String) Handles oReceive._evDisconnect
		RaiseEvent _evDisconnect(Key)
	End Sub
	Private Sub oReceive__evError(Key As String, Type As EnumReceiveError, Value As String) _
			Handles oReceive._evError
		RaiseEvent _evError(Key, Type, Value)
	End Sub
	''' <summary>
	''' Acknowledges chunks whose header type is S, then queues the datagram and, when
	''' _ReceiveData_ExecuteImmediately is set, processes the queue on this thread.
	''' </summary>
	Private Sub oReceive__evReceive(Key As String, oData As S_ReceiveData) Handles oReceive._evReceive
		Dim oSendAck As New System.Text.StringBuilder
		Dim iPortAck As Integer
		Dim stHeader As New S_Header
		Dim sValue As String
		Dim oReceiveList As New S_ReceiveList
		oReceiveList.dReceive = Date.UtcNow
		
		If _ExistHeader(oData.Value) Then
			If _ExistHeader_Acknowledge(oData.Value) Then
				Try
					oSendAck.Clear()
					' The reply is the first 67 characters of the chunk with the type letter at
					' index 3 changed from S to A, e.g. BDHS... becomes BDHA....
					oSendAck.Append(oData.Value.Substring(0, 67))
					oSendAck(3) = "A"c
					
					sValue = oData.Value
					' Parsing sValue rather than oData.Value leaves the queued text with its
					' header, which _Exec_Timer needs.
					_GetHeader(sValue, stHeader)
					iPortAck = stHeader.PortAck
					' An ack port of zero, including one that failed to parse, replies through the
					' receiving socket to the sender's port; otherwise the sending socket connects
					' to the sender's address on the given port.
					If iPortAck = 0 Then
						oReceive._Send(oData.Sender.Address, oData.Sender.Port, oSendAck.ToString)
					Else
						oSend._Connect(oData.Sender.Address, iPortAck, False)
						oSend._Send(oSendAck.ToString)
					End If
				Catch ex As Exception
				End Try
			End If
		End If
		
		oReceiveList.Key = Key
		oReceiveList.Data = oData
		' The timer runs the same routine on its own thread, so both take the list's lock.
		SyncLock vReceiveList
			vReceiveList.Add(oReceiveList)
			
			If Me._ReceiveData_ExecuteImmediately Then
				Me._Exec_Timer()
			End If
		End SyncLock
		
		oSendAck.Clear()
		oSendAck = Nothing
		sValue = Nothing
		oReceiveList = Nothing
	End Sub
	''' <summary>
	''' A header is at least 67 characters: BDH, a type letter S or D, then step (4), step count
	''' (4), ack port (5), ID (32), a yyyyMMddHHmmssfff timestamp (17), and a space at index 66.
	''' </summary>
	Private Function _ExistHeader(Value As String) As Boolean
		Dim bValue As Boolean = False
		If Value.Length > 66 AndAlso Value.StartsWith("BDH") AndAlso Value.Substring(66, 1) = " " Then
			Dim sTypeHeader As String = Value.Substring(3, 1)
			Select Case sTypeHeader
				Case "S", "D"
					
				Case Else
					Return bValue
			End Select
			
			bValue = True
		End If
		Return bValue
	End Function
	''' <summary>
	''' There is no length check here; it is only called after _ExistHeader has confirmed the
	''' header.
	''' </summary>
	Private Function _ExistHeader_Acknowledge(Value As String) As Boolean
		Dim bValue As Boolean = False
		If Value.StartsWith("BDHS") AndAlso Value.Substring(66, 1) = " " Then
			bValue = True
		End If
		Return bValue
	End Function
	''' <summary>
	''' Fills oData from the header fields and, through ByRef, strips the first 67 characters from
	''' Value; text without a valid header is left unchanged.
	''' </summary>
	Private Sub _GetHeader( _
	ByRef Value As String, _
	ByRef oData As S_Header)
		If _ExistHeader(Value) Then
			Dim bResult As Boolean = True
			
			' If step and step count both fail to parse they fall back to 1, so the chunk is read
			' as a single-chunk message.
			If Not Int32.TryParse(Value.Substring(4, 4), oData.iStep) Then
				oData.iStep = 1
			End If
			If Not Int32.TryParse(Value.Substring(8, 4), oData.iStepMax) Then
				oData.iStepMax = 1
			End If
			If Not Int32.TryParse(Value.Substring(12, 5), oData.PortAck) Then
				' Nothing for an Integer is 0, which the receive handler treats as replying to the
				' sender's port.
				oData.PortAck = Nothing
			End If
			oData.ID = Value.Substring(17, 32)
			If Not Date.TryParseExact(Value.Substring(49, 17), "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture, DateTimeStyles.None, oData.dUtcNow) Then
				oData.dUtcNow = Nothing
			End If
			
			Value = Value.Substring(67)
		End If
	End Sub
	''' <summary>
	''' Runs _Exec_Timer under the queue lock and sleeps _TimerSleep milliseconds between passes,
	''' until cancellation is requested.
	''' </summary>
	Private Sub bgw_Background_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgw_Background.DoWork
		Do
			If bgw_Background Is Nothing Then Exit Do
			If bgw_Background.CancellationPending Then Exit Do
			
			SyncLock vReceiveList
				_Exec_Timer()
			End SyncLock
			Threading.Thread.Sleep(Me._TimerSleep)
		Loop
		Try
			If Not bgw_Background.CancellationPending Then bgw_Background.CancelAsync()
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Takes no lock itself; both internal callers hold vReceiveList's lock, and _evReceive
	''' handlers run on the calling thread inside it.
	''' </summary>
	Public Sub _Exec_Timer()
		Dim i As Integer
		Dim iIndex As Integer
		Dim vBigData As New List(Of S_ReceiveList)
		Dim bAdd As Boolean
		Dim sHeaderID As String
		Dim stHeader As New S_Header
		Dim oReceiveList As New S_ReceiveList
		Dim bResult As Boolean
		
		' The loops run backwards so that RemoveAt does not skip the next element.
		For i = vReceive.Count - 1 To 0 Step -1
			' Messages still incomplete after _TimeOut are dropped and raise no event.
			If vReceive(i).swElapsed.ElapsedMilliseconds >= Me._TimeOut Then
				vReceive(i)._Close()
				vReceive.RemoveAt(i)
			End If
		Next
		If Me._CheckSameID_RemoveAfter > 0 Then
			For i = vReceiveID.Count - 1 To 0 Step -1
				If vReceiveID(i).swElapsed.ElapsedMilliseconds >= Me._CheckSameID_RemoveAfter Then
					vReceiveID(i)._Close()
					vReceiveID.RemoveAt(i)
				End If
			Next
		End If
		
		If vReceiveList.Count > 0 Then
			Try
				' Moves the whole queue into vBigData, so datagrams that arrive during processing
				' wait for the next pass.
				vBigData.AddRange(vReceiveList)
				vReceiveList.RemoveRange(0, vBigData.Count)
			Catch ex As Exception
			End Try
		End If
		
		For i = 0 To vBigData.Count - 1
			bResult = False
			Try
				oReceiveList = vBigData(i)
				
				If _ExistHeader(oReceiveList.Data.Value) Then
					' Strips the header from Data.Value, so each stored chunk's text is payload
					' only while vArray still holds the header bytes.
					_GetHeader(oReceiveList.Data.Value, stHeader)
					
					' Chunks with a step outside 1 to iStepMax are ignored.
					If stHeader.iStepMax < 1 OrElse stHeader.iStep < 1 OrElse stHeader.iStep > stHeader.iStepMax Then
						bAdd = False
					ElseIf Me._CheckSameID_RemoveAfter > 0 Then
						' The key is the ID plus /step, e.g. ID/2; a second chunk with the same
						' key inside the window is ignored.
						iIndex = vReceiveID.FindIndex( _
							Function(x As C_ReceiveID) x.ID = stHeader.ID & "/" & stHeader.iStep)
						If iIndex < 0 Then
							vReceiveID.Add(New C_ReceiveID(stHeader.ID & "/" & stHeader.iStep))
							bAdd = True
						Else
							bAdd = False
						End If
					Else
						bAdd = True
					End If
					
					If bAdd Then
						' The first chunk seen for an ID creates the entry and fixes its chunk
						' count, even when that chunk is not step 1.
						iIndex = vReceive.FindIndex( _
							Function(x As C_Receive) String.Compare(x.ID, stHeader.ID, StringComparison.Ordinal) = 0)
						If iIndex < 0 Then
							vReceive.Add(New C_Receive(stHeader.ID, stHeader.dUtcNow, stHeader.iStepMax))
							iIndex = vReceive.Count - 1
						End If
						' A later chunk whose step exceeds that count throws, and the catch below
						' drops it.
						If stHeader.iStep > vReceive(iIndex).vStep.Count Then
							Throw New ArgumentOutOfRangeException("iStep")
						End If
						vReceive(iIndex).vValue(stHeader.iStep - 1) = oReceiveList
						vReceive(iIndex).vStep(stHeader.iStep - 1) = True
						
						' Once every slot is filled, e.g. steps 2, 1, 3 of three, texts and bytes
						' are joined in step order and the first chunk's key and sender are kept.
						If vReceive(iIndex).vStep.IndexOf(False) < 0 Then
							For j = 0 To vReceive(iIndex).vStep.Count - 1
								vReceive(iIndex).vStep(j) = False
							Next
							vReceive(iIndex)._Close()
							oReceiveList = vReceive(iIndex).vValue(0)
							' The bytes of each chunk follow its 67-byte header.
							Dim vJoined As New List(Of Byte)(oReceiveList.Data.vArray.Skip(67))
							For j = 1 To vReceive(iIndex).vValue.Count - 1
								oReceiveList.Data.Value &= vReceive(iIndex).vValue(j).Data.Value
								vJoined.AddRange(vReceive(iIndex).vValue(j).Data.vArray.Skip(67))
							Next
							oReceiveList.Data.vArray = vJoined.ToArray
							' After removal, a late chunk with the same ID starts a new message
							' unless the ID/step check drops it.
							vReceive.RemoveAt(iIndex)
							' A ZIP/ prefix marks Base64 text of compressed bytes; both vArray and
							' Value are replaced by the unzipped result.
							If oReceiveList.Data.Value.StartsWith("ZIP/") Then
								oReceiveList.Data.vArray = oZip._Decompress(Convert.FromBase64String(oReceiveList.Data.Value.Substring(4)))
								' The text is that of the unzipped bytes, in the encoding _Decompress uses.
								oReceiveList.Data.Value = Encoding.Default.GetString(oReceiveList.Data.vArray)
							End If
							
							bResult = True
						End If
					End If
				Else
					' Datagrams without a header are delivered as they are, after unzipping any
					' text that starts with ZIP/.
					If oReceiveList.Data.Value.StartsWith("ZIP/") Then
						oReceiveList.Data.Value = oZip._Decompress(oReceiveList.Data.Value.Substring(4))
					End If
					bResult = True
				End If
			Catch ex As Exception
			End Try
			
			' Any exception above leaves bResult False, so that datagram raises no event and is
			' lost.
			If bResult Then
				Try
					RaiseEvent _evReceive(oReceiveList.Key, oReceiveList.Data)
				Catch ex As Exception
				End Try
			End If
		Next
		
		vBigData.Clear()
		vBigData = Nothing
		stHeader = Nothing
		sHeaderID = Nothing
		oReceiveList = Nothing
	End Sub
End Class
End Namespace
