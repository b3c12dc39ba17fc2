Imports System.Runtime.InteropServices
Imports DranoVik._HwKey
Imports ZenvaLio._Misc

''' <summary>
''' The three GUID constants give the COM class, its interface and its events interface their
''' registered identities, so changing any of them breaks existing COM clients.
''' </summary>
<ComClass(ComWrapperH.ClassId, ComWrapperH.InterfaceId, ComWrapperH.EventsId)>
Public Class ComWrapperH
Implements IComWrapperH

    Public Const ClassId As String = "758250a6-173e-40d7-9d09-19b0269fb221"
    Public Const InterfaceId As String = "feeb4dfa-92e5-4ce0-9d5a-68ad5d4f77e8"
    Public Const EventsId As String = "8e5575c7-7ed7-4b94-ad2d-54cbf4a02967"

    Private WithEvents oKey As CCheckKey
    ''' <summary>
    ''' VB array declarations give an upper bound, so this array has one slot for each index from 0
    ''' up to the value _Enum_GetMax returns for EnumKeyProducts.
    ''' </summary>
    Private ProductList(_Enum_GetMax(GetType(CHwKey.EnumKeyProducts))) As List(Of Integer)
    Private isChanged As Boolean


    Public Sub New()

        ' Each slot needs its list created here, because _ProductList_Add and _ProductList_Clear
        ' call into the list without checking for Nothing.
        For i As Integer = 0 To (ProductList.Length - 1)
            ProductList(i) = New List(Of Integer)
        Next

        Me.oKey = New CCheckKey
    End Sub

    ''' <summary>
    ''' Exposes the Boolean flag as an Integer for COM callers. Reading it gives 1 or 0, and writing
    ''' any positive value sets it. For example, the 255 written by the change event reads back as
    ''' 1, and writing 0 or a negative value clears it.
    ''' </summary>
    Public Property _IsChanged() As Integer Implements IComWrapperH._IsChanged
        Get
            Return If(isChanged, 1, 0)
        End Get
        Set(value As Integer)
            isChanged = (value > 0)
        End Set
    End Property

    Public Property _Application_Version() As String Implements IComWrapperH._Application_Version
        Get
            ' Reads of the version return an empty string if the key object throws, while its
            ' setter silently drops any failure.
            Try
                Return Me.oKey._Application_Version
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(value As String)
            Try
                Me.oKey._Application_Version = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property _Key_TimerCheck() As Integer Implements IComWrapperH._Key_TimerCheck
        Get
            ' This getter and the other timer and timeout getters have no Try, so an exception
            ' from oKey reaches the COM caller, while their setters ignore failures.
            Return Me.oKey._Key_TimerCheck
        End Get
        Set(value As Integer)
            Try
                Me.oKey._Key_TimerCheck = value
            Catch ex As Exception

            End Try
        End Set
    End Property


    Public Property _Key_TimerReopenRead() As Integer Implements IComWrapperH._Key_TimerReopenRead
        Get
            Return Me.oKey._Key_TimerReopenRead
        End Get
        Set(value As Integer)
            Try
                Me.oKey._Key_TimerReopenRead = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property _Key_TimerRead() As Integer Implements IComWrapperH._Key_TimerRead
        Get
            Return Me.oKey._Key_TimerRead
        End Get
        Set(value As Integer)
            Try
                Me.oKey._Key_TimerRead = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property _CheckUpdate_Timeout() As Integer Implements IComWrapperH._CheckUpdate_Timeout
        Get
            Return Me.oKey._CheckUpdate_Timeout
        End Get
        Set(value As Integer)
            Try
                Me.oKey._CheckUpdate_Timeout = value
            Catch ex As Exception

            End Try
        End Set
    End Property


    <ComVisible(True)>
    Public Sub _UpgradeFromFolder_Add(ByVal Folder As String) Implements IComWrapperH._UpgradeFromFolder_Add
        Try
            Me.oKey._UpgradeFromFolder_Add(Folder)
        Catch ex As Exception
            Return
        End Try
    End Sub


    <ComVisible(True)>
    Public Function _ProductsMax() As Integer Implements IComWrapperH._ProductsMax
        ' The array starts empty, so if the call to oKey throws, the method reports 0 products.
        Dim Products() As CCheckKey.S_Product = {}

        Try
            Products = Me.oKey._Products()
        Catch ex As Exception

        End Try

        _ProductsMax = Products.Length

        Erase Products
    End Function

    <ComVisible(True)>
    Public Function _Products() As String() Implements IComWrapperH._Products
        Dim Products() As CCheckKey.S_Product = {}
        Dim Ret() As String = {}

        Try
            Products = Me.oKey._Products()
        Catch ex As Exception

        End Try

        ' Ret is sized only when products exist, so an empty or failed read returns a zero-length
        ' array.
        If Products.Length > 0 Then
            ReDim Ret(Products.Length - 1)
        End If

        For i As Integer = 0 To (Products.Length - 1)
            With Products(i)
                ' Each entry is one colon-separated line of nine fields: the position in this
                ' array, ID, iKey, Type, then the product's Key, MaxValue, the two expiry dates
                ' and dWrite, with all dates as yyyy-MM-dd.
                Ret(i) = i & ":" & .ID & ":" & .iKey & ":" & .Type & ":"
                Ret(i) &= .oProduct.Key & ":" & .oProduct.MaxValue & ":" & .oProduct.ExpireProduct.ToString("yyyy-MM-dd") & ":" & .oProduct.ExpireUpgrade.ToString("yyyy-MM-dd") & ":" & .oProduct.dWrite.ToString("yyyy-MM-dd")
            End With
        Next


        _Products = Ret

        Erase Products, Ret
    End Function

    <ComVisible(True)>
    Public Function _Product(ByVal iIndex As Integer) As String Implements IComWrapperH._Product
        Dim Products() As String = {}

        Try
            ' Each call rebuilds the whole product list to pick one entry.
            Products = _Products()
        Catch ex As Exception

        End Try

        ' This line is outside the Try, so an index that is negative or past the end throws an
        ' IndexOutOfRangeException to the caller.
        _Product = Products(iIndex)

        Erase Products
    End Function


    <ComVisible(True)>
    Public Function _ToStr(ByVal iValue As Integer) As String Implements IComWrapperH._ToStr
        Try
            _ToStr = Me.oKey._ToStr(iValue)
        Catch ex As Exception
            _ToStr = String.Empty
        End Try
    End Function

    <ComVisible(True)>
    Public Sub _Start() Implements IComWrapperH._Start
        Try
            Me.oKey._Start()
        Catch ex As Exception

        End Try
    End Sub


    <ComVisible(True)>
    Public Sub _Stop() Implements IComWrapperH._Stop
        Try
            Me.oKey._Stop()
        Catch ex As Exception

        End Try
    End Sub


    Private Sub oKey__evChanged(ByVal iKey As Integer, ByVal sKey As CCheckKey.S_Key) Handles oKey._evChanged
        ' Any change reported by the key object only raises the flag. The client polls _IsChanged
        ' and must write 0 to reset it.
        Me._IsChanged = 255
    End Sub

    <ComVisible(True)>
    Public Sub _ProductList_Clear(ByVal iIndex As Integer) Implements IComWrapperH._ProductList_Clear
        ' Indexes outside the ProductList array are ignored without an error.
        If (iIndex < 0) Then Exit Sub
        If (iIndex >= Me.ProductList.Length) Then Exit Sub

        ProductList(iIndex).Clear()
        ' After every clear or add, the whole list for that index is sent again, so oKey always
        ' holds the current list rather than a delta.
        Call ProductList_Check(iIndex)
    End Sub


    <ComVisible(True)>
    Public Sub _ProductList_Add(ByVal iIndex As Integer, ByVal iValue As Integer) Implements IComWrapperH._ProductList_Add
        If (iIndex < 0) Then Exit Sub
        If (iIndex >= Me.ProductList.Length) Then Exit Sub

        ProductList(iIndex).Add(iValue)
        Call ProductList_Check(iIndex)
    End Sub

    Private Sub ProductList_Check(ByVal iIndex As Integer)
        ' Buf starts empty, so a cleared list is sent to oKey as an empty array rather than being
        ' skipped.
        Dim Buf() As CHwKey.EnumKeyProducts = {}

        If (iIndex >= 0) AndAlso (iIndex < ProductList.Length) Then

            If ProductList(iIndex).Count > 0 Then
                ReDim Buf(ProductList(iIndex).Count - 1)
                For i As Integer = 0 To (Buf.Length - 1)
                    ' Each stored Integer is converted to the EnumKeyProducts type. Values outside
                    ' the enum's defined members pass through unchanged.
                    Buf(i) = ProductList(iIndex)(i)
                Next

            End If

            Call Me.oKey._Product_List(iIndex, Buf)
        End If

        Erase Buf
    End Sub

End Class
