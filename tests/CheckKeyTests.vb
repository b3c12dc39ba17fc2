Imports DranoVik._HwKey

Public Class CheckKeyTests
    <Fact>
    Public Sub NoKeyGivesOneChangeThatIsNotNormal()
        Dim oCheck As New CCheckKey With {._Key_TimerReopenRead = 200, ._CheckUpdate_Timeout = 300}
        Dim vRaised As New List(Of KeyValuePair(Of Integer, CCheckKey.S_Key))
        AddHandler oCheck._evChanged, Sub(i, k)
                                          SyncLock vRaised
                                              vRaised.Add(New KeyValuePair(Of Integer, CCheckKey.S_Key)(i, k))
                                          End SyncLock
                                      End Sub
        oCheck._Start()
        Dim vList = {CHwKey.EnumKeyProducts.Radio_Playout_Basic, CHwKey.EnumKeyProducts.Cart}
        oCheck._Product_List(2, vList)
        oCheck._Product_List(2, vList)
        Threading.Thread.Sleep(1500)
        SyncLock vRaised
            Assert.Single(vRaised)
            Assert.Equal(2, vRaised(0).Key)
            Assert.NotEqual(CCheckKey.EnumMessage.Normal, vRaised(0).Value.Mode)
        End SyncLock
        Assert.Empty(oCheck._Products())
        Assert.Equal("Cart", oCheck._ToStr(CHwKey.EnumKeyProducts.Cart))

        oCheck._Product_List(2, New CHwKey.EnumKeyProducts() {})
        oCheck._Product_List(2, vList)
        Assert.NotEqual(CCheckKey.EnumMessage.Normal, vRaised.Last().Value.Mode)
        oCheck._Stop()
    End Sub
End Class
