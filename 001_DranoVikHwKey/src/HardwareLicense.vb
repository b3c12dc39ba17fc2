' Wraps a hardware license key, reached through an MSBTLC60.CInfo component, behind the IObj
' interface so callers can read and write an encrypted license string and the client id it belongs
' to. _Init must run first: it enables slot 0 only when the component could be created, and it
' caches the component's info entries. _Open and _Read then read the key through
' ExecuteKeyOperation. _Read decrypts the stored data by trying each cached info entry as the key
' and keeps the result in the slot, while _Write pads, encrypts and stores a value. All members
' share _state, and _lastError keeps the message from the last failed component call.
Imports ZenvaLio
Imports ZenvaLio._Error
Imports ZenvaLio._Misc

Public NotInheritable Class HardwareLicense
    Implements IObj

    ''' <summary>
    ''' Stays Nothing when the component cannot be created; every key operation then returns -1 and
    ''' slot 0 stays disabled.
    ''' </summary>
    Private _licenseInfo As MSBTLC60.CInfo = Nothing 'don't use Frm.Licence.LICENCEDATA1 - it's not thread save
    ''' <summary>
    ''' One key position; only _enabled, _clientId and _data are changed by the reads.
    ''' </summary>
    Private Structure LicenseSlot
        Dim _enabled As Boolean
        Dim _status As UShort
        Dim _hardwareId As UInteger
        Dim _sequence As UInteger
        Dim _data As String
        Dim _clientId As String
    End Structure
    Private Structure LicenseState
        Dim _slots() As LicenseSlot
        Dim _is64Bit As Boolean
        Dim _infos As List(Of String)
        Dim _lastError As String
    End Structure
    ''' <summary>
    ''' Shared by every IObj member; _Init fills it and _Open, _Read and _Close update it.
    ''' </summary>
    Private _state As LicenseState

#Region "Functions IObj"
    Public Sub New()
        If _Cpu_32Or64Bit() = 64 Then _state._is64Bit = True Else _state._is64Bit = False
        _state._infos = New List(Of String)
        ' Gives two slots, indices 0 and 1; ResetSlots only ever enables slot 0, so slot 1 is
        ' counted by _MaxKey and the loops but stays disabled.
        ReDim _state._slots(1)
        Try
            _licenseInfo = New MSBTLC60.CInfo
        Catch ex As Exception
            _licenseInfo = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Counts enabled slots rather than the array size, so it returns 0 after _Close or after a
    ''' failed _Open.
    ''' </summary>
    Public ReadOnly Property _MaxKey() As Short Implements IObj._MaxKey
        Get
            Dim i As Integer = 0
            For c As Integer = 0 To _state._slots.Count - 1
                If _state._slots(c)._enabled Then i += 1
            Next
            Return CShort(i)
        End Get
    End Property
    Public Property _Data(ByVal iKey As Short) As String Implements IObj._Data
        Set(ByVal value As String)
            If iKey >= 0 AndAlso iKey < _state._slots.Count Then
                _state._slots(iKey)._data = value
            End If
        End Set
        Get
            ' An out-of-range index yields an empty string instead of throwing; the setter ignores
            ' such an index in the same way.
            If iKey >= 0 AndAlso iKey < _state._slots.Count Then _Data = _state._slots(iKey)._data Else _Data = String.Empty
        End Get
    End Property
    Public Property _ClientID(ByVal iKey As Short) As String Implements IObj._ClientID
        Set(ByVal value As String)
            If iKey >= 0 AndAlso iKey < _state._slots.Count Then
                _state._slots(iKey)._clientId = value
            End If
        End Set
        Get
            If iKey >= 0 AndAlso iKey < _state._slots.Count Then _ClientID = _state._slots(iKey)._clientId Else _ClientID = String.Empty
        End Get
    End Property
    Public ReadOnly Property _HID(ByVal iKey As Short) As Long Implements IObj._HID
        Get
            If iKey >= 0 AndAlso iKey < _state._slots.Count Then
                _HID = _state._slots(iKey)._hardwareId
            Else
                _HID = 0
            End If
        End Get
    End Property
    Public Sub _GetError(ByRef Description As String) Implements IObj._GetError
        Description = _state._lastError
    End Sub

    'Must be called fist
    Public Sub _Init() Implements IObj._Init
        ' Without this call slot 0 keeps its default _enabled = False, so _Open returns False and
        ' _Read changes nothing.
        _Close()
        ResetSlots(_state._slots)
    End Sub
    Private Sub ResetSlots(ByRef slots() As LicenseSlot)
        For i As Integer = 0 To slots.Count - 1
            With slots(i)
                ._enabled = False
                ._status = 0
                ._hardwareId = 0
                ._data = String.Empty
                ._clientId = String.Empty
            End With
        Next
        '
        With slots(0)
            ._enabled = (_licenseInfo IsNot Nothing)
            Dim sTmp As String
            Try
                ' With no component this throws at once, and the empty catch leaves the cached
                ' info list from an earlier call in place.
                sTmp = _licenseInfo.GetInfo(1)
                Dim i As Integer = _licenseInfo.GetInfoMax
                _state._infos.Clear()
                ' The component numbers its entries from 1, while _infos holds them from index 0.
                For c As Integer = 1 To i
                    Dim s As String = _licenseInfo.GetInfo(CShort(c))
                    _state._infos.Add(s)
                Next c
                If _state._infos.Count > 0 Then
                    ._clientId = _state._infos(0)
                Else
                    ._clientId = String.Empty
                End If
            Catch ex As Exception
            End Try
            sTmp = Nothing
        End With
    End Sub

    'Before called every view
    Public Function _Open() As Boolean Implements IObj._Open
        Dim bOK As Boolean = False
        Dim sData As String = String.Empty
        Dim j As Integer
        Dim sClientID As String = String.Empty
        '
        For j = 0 To _state._slots.Count - 1
            If _state._slots(j)._enabled Then
                ' The read does not depend on j, so every enabled slot repeats the same key read;
                ' any failure disables that slot for later _Read calls.
                If ExecuteKeyOperation(LicenseOperation.LIC_HW_KEY_READ, sClientID, sData) = 0 Then
                    'Do not store sClientID in the slot: Multiple Keys could be used one after another
                    bOK = True
                Else
                    _state._slots(j)._enabled = False
                End If
            End If
        Next
        '
        sData = Nothing
        sClientID = Nothing
        '
        Return bOK
    End Function
    'Before called every view
    Public Sub _Close() Implements IObj._Close
        If _state._slots IsNot Nothing Then
            For i As Integer = 0 To _state._slots.Count - 1
                If _state._slots(i)._enabled = True Then _state._slots(i)._enabled = False
            Next
        End If
    End Sub

    Public Function _Read(ByRef bChanged As Boolean) As Boolean Implements IObj._Read
        Dim b As Boolean = False
        Dim s As String
        Dim sData As String = String.Empty
        Dim sClientID As String = String.Empty
        Dim slot As LicenseSlot

        bChanged = False
        For j As Integer = 0 To _state._slots.Count - 1
            If _state._slots(j)._enabled Then
                ' LicenseSlot is a structure, so this is a copy; the changes reach the array only
                ' through the assignments after the comparison.
                slot = _state._slots(j)
                slot._clientId = String.Empty 'Anmeldename
                slot._data = String.Empty 'LizenzNr
                Dim iErr As Short = ExecuteKeyOperation(LicenseOperation.LIC_HW_KEY_READ, sClientID, sData)
                If iErr = 0 Then
                    slot._clientId = sClientID
                    Try
                        _licenseInfo.SetInfo3(sData)
                        For i As Integer = 0 To _state._infos.Count - 1
                            ' An entry shorter than the client id read from the key cannot supply
                            ' a prefix of that length and is skipped.
                            If _state._infos(i).Length >= sClientID.Length Then
                                slot._data = sData
                                s = _state._infos(i).Substring(0, sClientID.Length)
                                ' The prefix of the info entry, cut to the length of the read
                                ' client id, is the TripleDES key; TrimEnd strips the space
                                ' padding that _Write adds.
                                s = ZenvaLio._Crypt.modCrypt._StrDeCryptTripleDES(slot._data, s).TrimEnd
                                slot._data = String.Empty
                                ' The ",," marker that _Write puts in front shows that the right
                                ' entry was used; for example ",,ABC" becomes "ABC", and the
                                ' entry's prefix replaces the client id.
                                If s.Length > 2 AndAlso s.StartsWith(",,") Then
                                    slot._data = s.Remove(0, 2)
                                    slot._clientId = _state._infos(i).Substring(0, sClientID.Length)
                                    Exit For
                                End If
                            End If
                        Next
                        ' Set even when no entry matched; the slot then keeps the client id from
                        ' the key and an empty _data.
                        b = True
                    Catch ex As Exception
                    End Try
                End If
                ' Compares with the stored values before they are replaced, so a first read after
                ' _Init reports a change as soon as it decrypts any data.
                If String.Compare(_state._slots(j)._clientId, slot._clientId) <> 0 OrElse String.Compare(_state._slots(j)._data, slot._data) <> 0 Then bChanged = True
                _state._slots(j)._clientId = slot._clientId
                _state._slots(j)._data = slot._data
                slot = Nothing
            End If
        Next
        '
        _Read = b
        '
        slot = Nothing
        sData = Nothing
        sClientID = Nothing
        s = Nothing
    End Function
    Public Function _Write(ByVal iKey As Integer, ByVal ClientID As String, ByVal sValue As String) As Boolean Implements IObj._Write
        Dim b As Boolean = False

        ' For example "ABC" becomes ",,ABC" followed by 727 spaces; a value longer than 730
        ' characters is cut off, because the result is always 732 characters.
        sValue = Left(",," & sValue & New String(" "c, 732), 732)

        Dim sData As String
        sData = ClientID
        ' The client id is the encryption key, so _Read can only recover the value if an info
        ' entry starts with this same client id.
        sData = ZenvaLio._Crypt.modCrypt._StrCryptTripleDES(sValue, sData)
        _licenseInfo.SetInfo4(sData)
        Dim iErr As Short
        iErr = ExecuteKeyOperation(LicenseOperation.LIC_HW_KEY_WRITE, ClientID, sData)
        '
        If iErr = 0 Then b = True
        _Write = b
        '
        sData = Nothing
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Returns 0 on success and -1 on a failed call, a missing component or an exception.
    ''' </summary>
    Private Function ExecuteKeyOperation(ByVal operation As LicenseOperation, ByRef clientId As String, ByRef data As String) As Short
        Dim lErrNo As Long
        Dim i As Integer = -1
        Try
            If _licenseInfo IsNot Nothing Then
                Dim sError As String = String.Empty
                ' Cleared first so that a successful operation leaves an empty description for
                ' _GetError.
                _state._lastError = sError
                '
                Select Case operation
                    Case LicenseOperation.LIC_HW_KEY_READ
                        If _licenseInfo.ValueRead2(clientId, data) Then
                            i = 0
                        Else
                            ' Only the message is kept; the numeric error code is not returned.
                            _licenseInfo.GetError(lErrNo, _state._lastError)
                        End If
                    Case LicenseOperation.LIC_HW_KEY_WRITE
                        If _licenseInfo.ValueWrite2(clientId, data) Then
                            i = 0
                        Else
                            _licenseInfo.GetError(lErrNo, _state._lastError)
                        End If
                End Select
            End If
        Catch ex As Exception
        End Try
        '
        ExecuteKeyOperation = CShort(i)
    End Function
    Private Enum LicenseOperation As Byte
        LIC_HW_KEY_READ
        LIC_HW_KEY_WRITE
    End Enum
#End Region

End Class
