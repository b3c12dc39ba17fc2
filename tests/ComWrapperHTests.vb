''' <summary>
''' Drives the COM wrapper late-bound through CreateObject. With no key, a one-product list sets
''' _IsChanged to 1, which the client resets by assigning 0. The product list stays empty, so
''' _Product(0) throws, while _ToStr still names the enum value.
''' </summary>
Public Class ComWrapperHTests
    <Fact>
    Public Sub ClientSeesNoProductsAndTheChangeFlag()
        GetType(PelnoRen.ComWrapperH).ToString()
        Dim oWrapper As Object = CreateObject("PelnoRen.ComWrapperH")
        oWrapper._Key_TimerReopenRead = 200
        oWrapper._CheckUpdate_Timeout = 300
        oWrapper._ProductList_Add(1, CInt(DranoVik._HwKey.CHwKey.EnumKeyProducts.Cart))
        oWrapper._Start()
        Threading.Thread.Sleep(1000)
        Assert.Equal(1, oWrapper._IsChanged)
        oWrapper._IsChanged = 0
        Assert.Equal(0, oWrapper._IsChanged)
        Assert.Equal(0, oWrapper._ProductsMax())
        Assert.Empty(CType(oWrapper._Products(), String()))
        Assert.ThrowsAny(Of Exception)(Sub() oWrapper._Product(0))
        Assert.Equal("Cart", oWrapper._ToStr(CInt(DranoVik._HwKey.CHwKey.EnumKeyProducts.Cart)))
        oWrapper._Stop()
    End Sub
End Class
