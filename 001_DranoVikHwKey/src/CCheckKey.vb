''' <summary>
''' The licence check that client programs ask through ComWrapperH: it owns one CHwKey (local keys)
''' and, for each index with a list of wanted products, one CRemote (keys served over UDP, one
''' product at a time), and raises _evChanged when the state of an index changes.
''' </summary>
Public Class CCheckKey

    ''' <summary>
    ''' Demo is the state of no key or an expired product; it is the default, so an empty S_Key
    ''' never reads as Normal.
    ''' </summary>
    Public Enum EnumMessage
        Demo = 0
        Normal
        Demo_ExpireUpgrade
    End Enum

    Public Structure S_Key
        Public ProductKey As CHwKey.EnumKeyProducts
        Public ProductType As String
        Public Number As String
        Public Mode As EnumMessage
        Public dExpireProduct As Date
        Public dExpireUpgrade As Date
        Public dWrite As Date
        Public MaxValue As Integer
        Public MaxChannels As Integer
        Public MaxUserI As Integer
        Public MaxUserM As Integer
        Public UserI As Integer
        Public UserM As Integer
        Public Remote As String
    End Structure

    Public Structure S_Product
        Public ID As String
        Public iKey As Integer
        Public Type As CHwKey.EnumType
        Public oProduct As CHwKey.S_KeyProduct
    End Structure

    Public Event _evChanged(ByVal iKey As Integer, ByVal sKey As S_Key)

    Private WithEvents m_HwKey As CHwKey
    ' Holds the address, version and timeout that each index's CRemote is given; it is not started.
    Private ReadOnly m_Remote As CRemote
    Private ReadOnly m_Sync As New Object
    Private ReadOnly m_Lists As New Dictionary(Of Integer, CHwKey.EnumKeyProducts())
    Private ReadOnly m_Raised As New Dictionary(Of Integer, S_Key)
    Private ReadOnly m_Remotes As New Dictionary(Of Integer, CRemote)
    Private ReadOnly m_RemoteKeys As New Dictionary(Of Integer, S_Key)
    Private ReadOnly m_Asked As New Dictionary(Of Integer, String)
    Private m_bStarted As Boolean

    Public Sub New()
        m_HwKey = New CHwKey
        m_Remote = New CRemote
        m_Remote._Address = My.Settings.RemoteAddress
    End Sub

    Public Property _Application_Version As String
        Get
            Return m_Remote._Application_Version
        End Get
        Set(value As String)
            m_Remote._Application_Version = value
            For Each oRemote As CRemote In m_Remotes.Values
                oRemote._Application_Version = value
            Next
        End Set
    End Property
    Public Property _Key_TimerCheck As Integer
        Get
            Return CInt(m_HwKey._TimerCheck)
        End Get
        Set(value As Integer)
            m_HwKey._TimerCheck = value
        End Set
    End Property
    Public Property _Key_TimerRead As Integer
        Get
            Return CInt(m_HwKey._TimerRead)
        End Get
        Set(value As Integer)
            m_HwKey._TimerRead = value
        End Set
    End Property
    Public Property _Key_TimerReopenRead As Integer
        Get
            Return CInt(m_HwKey._TimerReopenRead)
        End Get
        Set(value As Integer)
            m_HwKey._TimerReopenRead = value
        End Set
    End Property
    Public Property _CheckUpdate_Timeout As Integer
        Get
            Return CInt(m_Remote._TimeoutSend)
        End Get
        Set(value As Integer)
            m_Remote._TimeoutSend = value
            For Each oRemote As CRemote In m_Remotes.Values
                oRemote._TimeoutSend = value
            Next
        End Set
    End Property

    Public Sub _UpgradeFromFolder_Add(ByVal Folder As String)
        m_HwKey._UpgradeFromFolder_Add(Folder)
    End Sub

    Public Sub _Start()
        m_HwKey._Start()
        SyncLock m_Sync
            m_bStarted = True
            For Each oRemote As CRemote In m_Remotes.Values
                oRemote._Start()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A CRemote is stopped outside the lock, which its thread may be waiting for.
    ''' </summary>
    Public Sub _Stop()
        Dim vRemotes() As CRemote
        m_HwKey._Stop()
        SyncLock m_Sync
            m_bStarted = False
            vRemotes = m_Remotes.Values.ToArray()
        End SyncLock
        For Each oRemote As CRemote In vRemotes
            oRemote._Stop()
        Next
    End Sub

    Public Function _ToStr(ByVal iValue As Integer) As String
        Return m_HwKey._ToStr(CType(iValue, CHwKey.EnumKeyProducts))
    End Function

    ''' <summary>
    ''' The products of every local key, then those the key servers hold, each server's once.
    ''' </summary>
    Public Function _Products() As S_Product()
        Dim vList As New List(Of S_Product)
        Try
            For k As Short = 0 To CShort(m_HwKey._MaxKey - 1)
                Dim oData As CHwKey.S_KeyData = m_HwKey._Data(k)
                If oData.Products Is Nothing Then Continue For
                For Each oProduct As CHwKey.S_KeyProduct In oData.Products
                    vList.Add(New S_Product With {.ID = m_KeyID(k), .iKey = k, .Type = m_HwKey._Model(k), .oProduct = oProduct})
                Next
            Next
        Catch ex As Exception
        End Try
        Try
            Dim vServers As New List(Of String)
            SyncLock m_Sync
                For Each oIndexRemote As CRemote In m_Remotes.Values
                    For Each oRemote As CRemote.RemoteEntry In oIndexRemote._remotes.ToArray()
                        If oRemote.oProducts IsNot Nothing AndAlso Not vServers.Contains(oRemote.sRemote) Then
                            vServers.Add(oRemote.sRemote)
                            vList.AddRange(oRemote.oProducts)
                        End If
                    Next
                Next
            End SyncLock
        Catch ex As Exception
        End Try
        Return vList.ToArray()
    End Function

    ''' <summary>
    ''' Keeps the wanted products of an index (an empty array clears them) and evaluates it. The
    ''' index's CRemote is made when it first gets a list, and runs while the others do.
    ''' </summary>
    Public Sub _Product_List(ByVal iIndex As Integer, ByVal Products() As CHwKey.EnumKeyProducts)
        SyncLock m_Sync
            m_Lists(iIndex) = If(Products Is Nothing, New CHwKey.EnumKeyProducts() {}, CType(Products.Clone(), CHwKey.EnumKeyProducts()))
            If Not m_Remotes.ContainsKey(iIndex) Then m_Remotes(iIndex) = m_NewRemote(iIndex)
            m_Evaluate(iIndex)
            If m_bStarted Then m_Remotes(iIndex)._Start()
        End SyncLock
    End Sub

    Private Function m_NewRemote(ByVal iIndex As Integer) As CRemote
        Dim oRemote As New CRemote With {._Address = m_Remote._Address, ._Application_Version = m_Remote._Application_Version, ._TimeoutSend = m_Remote._TimeoutSend}
        AddHandler oRemote._evAdded, Sub(sender, bValue, Value, ValueAux) m_RemoteAnswer(iIndex, If(bValue, Value, Nothing))
        AddHandler oRemote._evChanged, Sub(sender, Value, ValueAux) m_RemoteAnswer(iIndex, Value)
        Return oRemote
    End Function

    Private Sub m_EvaluateAll()
        SyncLock m_Sync
            For Each iIndex As Integer In m_Lists.Keys.ToArray()
                m_Evaluate(iIndex)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The first product of the list that a local key carries decides; else the answer of the key
    ''' server to the index's CRemote, which asks for the first product. _evChanged is raised when
    ''' the result differs from the last one raised for the index.
    ''' </summary>
    Private Sub m_Evaluate(ByVal iIndex As Integer)
        Dim oKey As New S_Key With {.Remote = String.Empty}
        Dim vList() As CHwKey.EnumKeyProducts = m_Lists(iIndex)
        Dim bFound As Boolean = False
        Dim oLast, oRemoteKey As S_Key
        Dim sAsked As String = Nothing

        Try
            For Each eProduct As CHwKey.EnumKeyProducts In vList
                For k As Short = 0 To CShort(m_HwKey._MaxKey - 1)
                    Dim oProduct As CHwKey.S_KeyProduct = m_HwKey._Product(k, eProduct)
                    If eProduct <> CHwKey.EnumKeyProducts.None AndAlso oProduct.Key = eProduct Then
                        With oKey
                            .ProductKey = eProduct
                            .ProductType = m_HwKey._Model(k).ToString()
                            .Number = m_KeyID(k)
                            .dExpireProduct = oProduct.ExpireProduct
                            .dExpireUpgrade = oProduct.ExpireUpgrade
                            .dWrite = oProduct.dWrite
                            .MaxValue = oProduct.MaxValue
                            .MaxChannels = oProduct.MaxChannels
                            .MaxUserI = oProduct.MaxUserI
                            .MaxUserM = oProduct.MaxUserM
                        End With
                        oKey.Mode = m_Mode(oKey)
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then Exit For
            Next
        Catch ex As Exception
            oKey = New S_Key With {.Remote = String.Empty}
            bFound = False
        End Try

        If Not bFound AndAlso vList.Length > 0 Then
            m_RemoteKeys.TryGetValue(iIndex, oRemoteKey)
            If Array.IndexOf(vList, oRemoteKey.ProductKey) >= 0 AndAlso oRemoteKey.ProductKey <> CHwKey.EnumKeyProducts.None Then
                oKey = oRemoteKey
                If oKey.Mode = EnumMessage.Normal Then oKey.Mode = m_Mode(oKey)
            End If
            Dim sProduct As String = m_HwKey._ToStr(vList(0))
            m_Asked.TryGetValue(iIndex, sAsked)
            If sProduct <> sAsked Then
                m_Asked(iIndex) = sProduct
                m_Remotes(iIndex)._Add(sProduct)
            End If
        End If

        If Not m_Raised.TryGetValue(iIndex, oLast) OrElse Not oLast.Equals(oKey) Then
            m_Raised(iIndex) = oKey
            RaiseEvent _evChanged(iIndex, oKey)
        End If
    End Sub

    ''' <summary>
    ''' Normal only for a product that has not expired and whose upgrade date covers the
    ''' application's version (the rule of CRemote.m_CheckUpgrade).
    ''' </summary>
    Private Function m_Mode(ByVal oKey As S_Key) As EnumMessage
        If oKey.dExpireProduct <> Nothing AndAlso oKey.dExpireProduct < DateTime.Today Then Return EnumMessage.Demo
        If Not m_Remote.m_CheckUpgrade(oKey) Then Return EnumMessage.Demo_ExpireUpgrade
        Return EnumMessage.Normal
    End Function

    ''' <summary>
    ''' A licence-component key is known by its KeyID, a dongle by its HID.
    ''' </summary>
    Private Function m_KeyID(ByVal k As Short) As String
        If m_HwKey._Model(k) = CHwKey.EnumType.Lic Then Return m_HwKey._Data(k).KeyID
        Return CStr(m_HwKey._Data(k).HID)
    End Function

    ' CHwKey raises these while it holds its own lock, which the evaluation takes too: evaluating
    ' on another thread keeps a caller inside _Product_List from waiting on it the other way round.
    Private Sub m_HwKey_evChanged(ByVal iKey As Short) Handles m_HwKey._evChanged
        Threading.ThreadPool.QueueUserWorkItem(Sub(o) m_EvaluateAll())
    End Sub
    Private Sub m_HwKey_evKeyAddedRemoved() Handles m_HwKey._evKeyAddedRemoved
        Threading.ThreadPool.QueueUserWorkItem(Sub(o) m_EvaluateAll())
    End Sub
    Private Sub m_RemoteAnswer(ByVal iIndex As Integer, ByVal Value As S_Key)
        SyncLock m_Sync
            m_RemoteKeys(iIndex) = Value
            m_Evaluate(iIndex)
        End SyncLock
    End Sub

End Class
