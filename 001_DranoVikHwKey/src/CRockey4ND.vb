' Wraps a hardware key reached through the native Rockey function, picking the 32- or 64-bit
' library at construction and caching what it finds in a slot table held in m_Key. _Init closes
' any open slots and enumerates the attached keys into that table, _Open then opens each found
' slot with the four seed words, and _Read and _Write move a client ID and a Triple DES encrypted
' text block between the device and a slot. Callers read the cached values through the indexed
' properties, which ignore out-of-range indexes. Every native call goes through ktmn_Rockey, where
' a zero return means success.
Imports System.Runtime.InteropServices
Imports ZenvaLio._Crypt
Imports ZenvaLio._Misc

Partial Public NotInheritable Class CRockey4ND : Implements IObj
    ' Private Variables.
    Private m_Info As MSBTLC60.CInfo
    ''' <summary>
    ''' Holds the slot table, the seed words and the library choice; it is a structure, so its
    ''' members are changed in place through the field.
    ''' </summary>
    Private m_Key As KeyConfig

    Public Sub New()
        m_Info = Nothing

        ' Set Private Variables.
        If modMiscellaneous._Cpu_32Or64Bit() = 64 Then
            ' This flag decides in ktmn_Rockey whether the 64-bit or 32-bit library is called.
            m_Key.Is64Bit = True
        Else
            m_Key.Is64Bit = False
        End If

        ' The four seeds are copied into the password words before each find and open command.
        m_Key.Seed1 = 50704
        m_Key.Seed2 = 2566
        m_Key.Seed3 = 14945
        m_Key.Seed4 = 2805
        ' ReDim with an upper bound of 32 gives 33 slots, indexes 0 through 32.
        ReDim m_Key.Slots(32)

        Try
            ' If this object cannot be created, m_Info stays Nothing.
            m_Info = New MSBTLC60.CInfo
        Catch ex As Exception
            m_Info = Nothing
        End Try
    End Sub

#Region " [Rockey4ND] for all library™ Functions. "

#Region " _MaxKey: Property "
    Public ReadOnly Property _MaxKey() As Int16 Implements IObj._MaxKey
        Get
            Dim iCount As Integer = 0
            Dim i As Integer

            ' After ktmn_Find_Delete the valid slots form an unbroken run from index 0, so this
            ' count is also the number of keys found.
            For i = 0 To m_Key.Slots.Count - 1
                If m_Key.Slots(i).IsValid Then iCount += 1
            Next

            Return iCount
        End Get
    End Property
#End Region
#Region " _Data: Property "
    Public Property _Data(ByVal iKey As Int16) As String Implements IObj._Data
        Get
            ' A negative or too-large index returns an empty string instead of throwing.
            If iKey >= 0 AndAlso iKey < m_Key.Slots.Count Then
                Return m_Key.Slots(iKey).Data
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            ' Out-of-range writes are silently dropped.
            If iKey >= 0 AndAlso iKey < m_Key.Slots.Count Then
                m_Key.Slots(iKey).Data = value
            End If
        End Set
    End Property
#End Region
#Region " _ClientID: Property "
    Public Property _ClientID(ByVal iKey As Int16) As String Implements IObj._ClientID
        Get
            If iKey >= 0 AndAlso iKey < m_Key.Slots.Count Then
                Return m_Key.Slots(iKey).ClientId
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            If iKey >= 0 AndAlso iKey < m_Key.Slots.Count Then
                m_Key.Slots(iKey).ClientId = value
            End If
        End Set
    End Property
#End Region
#Region " _HID: Property "
    Public ReadOnly Property _HID(ByVal iKey As Int16) As Long Implements IObj._HID
        Get
            If iKey >= 0 AndAlso iKey < m_Key.Slots.Count Then
                ' Widened from the unsigned 32-bit Hid; out-of-range indexes return 0.
                Return m_Key.Slots(iKey).Hid
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

#Region " _GetError: Method "
    Public Sub _GetError(ByRef Description As String) Implements IObj._GetError
        ' Copies the stored error text into the caller's argument.
        Description = m_Key.ErrorText
    End Sub
#End Region
#Region " _Init: Method "
    Public Sub _Init() Implements IObj._Init
        ' Closing first releases any slots still open before the table is rebuilt.
        Call _Close()
        Call ktmn_Find_Delete(m_Key.Slots)
    End Sub
#End Region
#Region " ktmn_Find_Delete: Method "
    ''' <summary>
    ''' Clears every slot, then asks the device for one key per slot until a call fails.
    ''' </summary>
    Private Sub ktmn_Find_Delete(ByRef aAppNfo() As KeySlot)
        Dim iRet As Int16
        Dim i As Integer
        Dim iCmd As KeyCommand = KeyCommand.Find
        Dim iHID4Real As UInt32, iHID4Random As UInt32
        Dim wPassword1, wPassword2, wPassword3, wPassword4 As UInt16
        Dim baBuff(1024) As Byte

        For i = 0 To aAppNfo.Count - 1
            ' Resetting every slot first means slots past the last key found stay invalid with
            ' empty strings.
            aAppNfo(i).IsValid = False
            aAppNfo(i).Address = 0
            aAppNfo(i).Hid = 0
            aAppNfo(i).Data = String.Empty
            aAppNfo(i).ClientId = String.Empty
        Next

        For i = 0 To aAppNfo.Count - 1
            ' The password words are passed ByRef, so they are reloaded from the seeds on each
            ' pass in case the call changed them.
            wPassword1 = m_Key.Seed1
            wPassword2 = m_Key.Seed2
            wPassword3 = m_Key.Seed3
            wPassword4 = m_Key.Seed4
            ' Address is passed ByRef straight from the slot, so the device writes its handle into
            ' the table.
            iRet = ktmn_Rockey(CShort(iCmd), aAppNfo(i).Address, iHID4Real, iHID4Random, wPassword1, wPassword2, wPassword3, wPassword4, baBuff)
            aAppNfo(i).Hid = iHID4Real
            aAppNfo(i).Serial = iHID4Random
            ' The first nonzero return ends the search, so if three keys are attached, slots 0 to
            ' 2 become valid and 3 onward stay invalid.
            If iRet <> 0 Then Exit For

            aAppNfo(i).IsValid = True
            ' Only the first call uses Find; every later one continues the search with FindNext.
            iCmd = KeyCommand.FindNext
        Next

        baBuff = Nothing
    End Sub
#End Region
#Region " _Open: Method "
    ''' <summary>
    ''' Returns True when at least one valid slot opens with command 3; slots whose command fails
    ''' are marked invalid so later reads and writes skip them.
    ''' </summary>
    Public Function _Open() As Boolean Implements IObj._Open
        Dim bRet As Boolean = False
        Dim iRet As Int16
        Dim i As Integer
        Dim baBuff(1024) As Byte
        Dim wPassword1 As UShort, wPassword2 As UShort, wPassword3 As UShort, wPassword4 As UShort

        For i = 0 To m_Key.Slots.Count - 1
            If m_Key.Slots(i).IsValid = False Then Continue For

            wPassword1 = m_Key.Seed1
            wPassword2 = m_Key.Seed2
            wPassword3 = m_Key.Seed3
            wPassword4 = m_Key.Seed4
            ' The slot's Hid and Serial are passed ByRef, so the device may overwrite the stored
            ' values.
            iRet = ktmn_Rockey(3, m_Key.Slots(i).Address, m_Key.Slots(i).Hid, m_Key.Slots(i).Serial, wPassword1, wPassword2, wPassword3, wPassword4, baBuff)

            If iRet = 0 Then
                bRet = True
            Else
                m_Key.Slots(i).IsValid = False
            End If
        Next

        Return bRet
    End Function
#End Region
#Region " _Close: Method "
    Public Sub _Close() Implements IObj._Close
        Dim i As Integer
        Dim iRet As Int16
        Dim iHID4Revise As UInt32, iHID4Random As UInt32
        Dim wAddr, wLen, wPassword1, wPassword2 As UInt16
        Dim baBuff4w(1024) As Byte

        If m_Key.Slots Is Nothing = False Then
            For i = 0 To m_Key.Slots.Count - 1
                If m_Key.Slots(i).IsValid = False Then Continue For

                ' Each valid slot gets command 4 and is marked invalid whatever the call returns.
                iRet = ktmn_Rockey(4, m_Key.Slots(i).Address, iHID4Revise, iHID4Random, wAddr, wLen, wPassword1, wPassword2, baBuff4w)
                m_Key.Slots(i).IsValid = False
            Next
        End If
    End Sub
#End Region
#Region " _Read: Method "
    ''' <summary>
    ''' Returns True if the data block of any valid slot was read; bChanged reports whether any
    ''' slot's client ID or data differs from what was cached before.
    ''' </summary>
    Public Function _Read(ByRef bChanged As Boolean) As Boolean Implements IObj._Read
        Dim bRet As Boolean = False
        Dim iRet As Int16, i As Integer, iFlag As Integer
        Dim strTemp As String = String.Empty, tempAppNfo As KeySlot
        Dim iHID4Real As UInt32, iHID4Random As UInt32
        Dim wAddr, wLen, wPassword1, wPassword2 As UInt16
        Dim baBuff4r(1024) As Byte

        If True Then
            bChanged = False
            For i = 0 To m_Key.Slots.Count - 1
                If m_Key.Slots(i).IsValid = False Then Continue For

                ' Assigning a structure copies it, so the slot itself is untouched until the new
                ' values are stored below.
                tempAppNfo = m_Key.Slots(i)
                tempAppNfo.ClientId = String.Empty
                tempAppNfo.Data = String.Empty

                iRet = ktmn_Rockey(10, m_Key.Slots(i).Address, iHID4Real, iHID4Random, wAddr, wLen, wPassword1, wPassword2, baBuff4r)
                ' The unsigned number from command 10 becomes the client ID string; if the call
                ' fails the ID stays empty.
                If iRet = 0 Then tempAppNfo.ClientId = iHID4Real

                wAddr = Convert.ToUInt16(0)
                wLen = Convert.ToUInt16(1000)
                ' Zeroing the buffer keeps bytes from the previous slot out of this slot's read.
                For iFlag = 0 To baBuff4r.Count - 1
                    baBuff4r(iFlag) = 0
                Next
                iRet = ktmn_Rockey(5, m_Key.Slots(i).Address, iHID4Real, iHID4Random, wAddr, wLen, wPassword1, wPassword2, baBuff4r)
                If iRet = 0 Then
                    bRet = True

                    m_Info.SetInfo(baBuff4r, wLen, strTemp)
                    tempAppNfo.Data = strTemp
                    ' The decryption key string comes from the slot's Hid through the same call
                    ' _Write uses.
                    strTemp = modCrypt._NumberCrypt(tempAppNfo.Hid)
                    strTemp = modCrypt._StrDeCryptTripleDES(tempAppNfo.Data, strTemp)
                    strTemp = strTemp.TrimEnd()

                    tempAppNfo.Data = String.Empty
                    ' Text written by _Write starts with "..", so "..ABC" padded with spaces trims
                    ' to "..ABC" and yields "ABC"; anything shorter than three characters or
                    ' without the prefix leaves the data empty.
                    If strTemp.Length > 2 Then
                        If strTemp.Substring(0, 2) = ".." Then
                            tempAppNfo.Data = strTemp.Remove(0, 2)
                        End If
                    End If
                End If

                If String.Compare(m_Key.Slots(i).ClientId, tempAppNfo.ClientId) <> 0 OrElse String.Compare(m_Key.Slots(i).Data, tempAppNfo.Data) <> 0 Then
                    bChanged = True
                End If

                m_Key.Slots(i).ClientId = tempAppNfo.ClientId
                m_Key.Slots(i).Data = tempAppNfo.Data

                tempAppNfo = Nothing
            Next
        End If

        strTemp = Nothing
        tempAppNfo = Nothing
        Return bRet
    End Function
#End Region
#Region " _Write: Method "
    Public Function _Write(ByVal iKey As Integer, ByVal ClientID As String, ByVal sValue As String) As Boolean Implements IObj._Write
        Dim bRet As Boolean = False
        Dim iRet As Int16, i As Integer
        Dim strTemp As String = String.Empty
        Dim iHID4Revise2 As UInt32, iHID4Real As UInt32
        Dim wAddr, wLen, wPassword1, wPassword2 As UInt16
        Dim baBuff4w(1024) As Byte

        Try
            ' A ClientID that is not a UInt32 number, or an out-of-range iKey, throws here and is
            ' turned into a failure, so the method returns False without writing.
            iHID4Revise2 = Convert.ToUInt32(ClientID)
            iRet = ktmn_Rockey(9, m_Key.Slots(iKey).Address, iHID4Revise2, iHID4Real, wAddr, wLen, wPassword1, wPassword2, baBuff4w)
        Catch ex As Exception
            iRet = -1
        End Try
        If iRet = 0 Then
            For i = 0 To baBuff4w.Length - 1
                baBuff4w(i) = 0
            Next

            ' Prefixes ".." and pads or cuts to exactly 732 characters: "ABC" becomes "..ABC" plus
            ' 727 spaces, while text over 730 characters is truncated and trailing spaces are lost
            ' on read.
            sValue = Left(".." & sValue & New String(" "c, 732), 732)
            strTemp = modCrypt._NumberCrypt(m_Key.Slots(iKey).Hid)
            strTemp = modCrypt._StrCryptTripleDES(sValue, strTemp)
            ' Puts the encrypted text into the cleared buffer that command 6 then writes from
            ' address 0 with length 1000.
            m_Info.SetInfo2(baBuff4w, wLen, strTemp)

            Try
                wAddr = Convert.ToUInt16(0)
                wLen = Convert.ToUInt16(1000)
                iRet = ktmn_Rockey(6, m_Key.Slots(iKey).Address, iHID4Revise2, iHID4Real, wAddr, wLen, wPassword1, wPassword2, baBuff4w)
            Catch ex As Exception
                iRet = -1
            End Try
        End If

        If iRet = 0 Then
            bRet = True
        End If

        strTemp = Nothing
        Return bRet
    End Function
#End Region


#Region " 使用 RockeyAPI的内部私有功能. (Using the RockeyAPI.) "
    ' cmd, HID for DLLOpen, HID for Delete, Rockey Characteristic Value, time for Encrypt by Rockey, __ReadOrWrite, __ReadOrWrite, 
    ' __ReadOrWrite, 
    Private Function ktmn_Rockey(ByVal iCmd As Int16, ByRef wHandle As UInt16, ByRef lp1 As UInt32, ByRef lp2 As UInt32, ByRef p1 _
        As UInt16, ByRef p2 As UInt16, ByRef p3 As UInt16, ByRef p4 As UInt16, ByVal baBuffer() As Byte) As Int16

        Try
            ' Any exception from the native call, such as a missing library, is reported as -1 so
            ' callers see an ordinary failure.
            If m_Key.Is64Bit Then
                Return Rockey64(iCmd, wHandle, lp1, lp2, p1, p2, p3, p4, baBuffer)
            Else
                Return Rockey32(iCmd, wHandle, lp1, lp2, p1, p2, p3, p4, baBuffer)
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Declare Function Rockey32 Lib "MSKRDB32.dll" Alias "Rockey" (ByVal iCmd As Short, ByRef wHandle As UShort, ByRef lp1 As UInt32, ByRef lp2 As UInt32, ByRef p1 As UShort, ByRef p2 As UShort, ByRef p3 As UShort, ByRef p4 As UShort, ByVal baBuffer() As Byte) As Short
    Private Declare Function Rockey64 Lib "MSKRDB64.dll" Alias "Rockey" (ByVal iCmd As Short, ByRef wHandle As UShort, ByRef lp1 As UInt32, ByRef lp2 As UInt32, ByRef p1 As UShort, ByRef p2 As UShort, ByRef p3 As UShort, ByRef p4 As UShort, ByVal baBuffer() As Byte) As Short
#End Region

#End Region

    ''' <summary>
    ''' One attached key: its device handle, hardware ID, serial and the cached client ID and
    ''' decrypted data.
    ''' </summary>
    Private Structure KeySlot
        Public IsValid As Boolean
        Public Address As UShort
        Public Hid As UInteger
        Public Serial As UInteger
        Public Data As String
        Public ClientId As String
    End Structure

    Private Structure KeyConfig
        Public Slots() As KeySlot
        Public Seed1 As UShort
        Public Seed2 As UShort
        Public Seed3 As UShort
        Public Seed4 As UShort
        Public Is64Bit As Boolean
        Public ErrorText As String
    End Structure
End Class
