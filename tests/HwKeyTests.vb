Imports DranoVik._HwKey

Public Class HwKeyTests
    <Fact>
    Public Sub HwKeyStartedAndStoppedWithNoKeyReportsNone()
        ' A sampler thread reads _KeyExist nonstop while the key is started and stopped five
        ' times, 400 ms each. Any exception or True reading fails the test, and so does a nonzero
        ' _MaxKey after the cycles.
        Dim oKey As New CHwKey With {._TimerReopenRead = 200}
        Dim vErrors As New List(Of Exception), bExist As Boolean, bDone As Boolean
        Dim oSampler As New Threading.Thread(Sub()
                                                 While Not bDone
                                                     Try
                                                         bExist = bExist Or oKey._KeyExist
                                                     Catch ex As Exception
                                                         vErrors.Add(ex)
                                                     End Try
                                                 End While
                                             End Sub)
        oSampler.Start()
        For i = 1 To 5
            oKey._Start()
            Threading.Thread.Sleep(400)
            oKey._Stop()
        Next
        bDone = True
        oSampler.Join()
        Assert.Empty(vErrors)
        Assert.False(bExist)
        Assert.Equal(0, oKey._MaxKey)
        oKey._Dispose()
    End Sub

    <Fact>
    Public Sub ALicenceFileInAnUpgradeFolderIsRefused()
        Dim sFolder = NewFolder()
        ' A License.dat of arbitrary text in a folder given to _UpgradeFromFolder_Add must not
        ' make _KeyExist True within 1.5 s of running.
        File.WriteAllText(sFolder & "License.dat", "not a licence")
        Dim oKey As New CHwKey With {._TimerReopenRead = 200}
        oKey._UpgradeFromFolder_Add(sFolder)
        oKey._Start()
        Threading.Thread.Sleep(1500)
        Assert.False(oKey._KeyExist)
        ' An upgrade that a key took deletes its file.
        Assert.True(File.Exists(sFolder & "License.dat"))
        oKey._Dispose()
    End Sub

    <Fact>
    Public Sub KeyDataWrittenByToStrReadsBack()
        Dim oKey As New CHwKey
        ' The second product has no ExpireProduct, so the default date must survive the string
        ' form too. _ToStr and _ToStructure together must give back every field checked below.
        Dim oData As New CHwKey.S_KeyData With {.Client = "ACME Radio", .dWrite = New Date(2024, 5, 17)}
        oData.Products = {
            New CHwKey.S_KeyProduct With {.Key = CHwKey.EnumKeyProducts.Radio_Playout_Basic, .MaxValue = 3, .ExpireProduct = New Date(2030, 1, 2), .ExpireUpgrade = New Date(2027, 6, 30), .MaxChannels = 300, .MaxUserM = 2, .MaxUserI = 1},
            New CHwKey.S_KeyProduct With {.Key = CHwKey.EnumKeyProducts.Cart, .MaxValue = 1, .ExpireUpgrade = New Date(2026, 12, 1), .MaxChannels = 4, .MaxUserM = 1, .MaxUserI = 32}}
        Dim oRead As CHwKey.S_KeyData
        ' _ToStructure fills oRead through its second argument from the string that _ToStr
        ' produced.
        oKey._ToStructure(oKey._ToStr(oData), oRead)

        Assert.Equal("ACME Radio", oRead.Client)
        Assert.Equal(oData.dWrite, oRead.dWrite)
        Assert.Equal(2, oRead.Products.Length)
        For i = 0 To 1
            Assert.Equal(oData.Products(i).Key, oRead.Products(i).Key)
            Assert.Equal(oData.Products(i).MaxValue, oRead.Products(i).MaxValue)
            Assert.Equal(oData.Products(i).ExpireProduct, oRead.Products(i).ExpireProduct)
            Assert.Equal(oData.Products(i).ExpireUpgrade, oRead.Products(i).ExpireUpgrade)
            Assert.Equal(oData.Products(i).MaxChannels, oRead.Products(i).MaxChannels)
            Assert.Equal(oData.Products(i).MaxUserM, oRead.Products(i).MaxUserM)
            Assert.Equal(oData.Products(i).MaxUserI, oRead.Products(i).MaxUserI)
        Next
    End Sub

    <Fact>
    Public Sub RemoteWithNoServerReportsNoneWithinTimeout()
        Dim oRemote As New CRemote With {._Address = "127.0.0.1", ._TimeoutSend = 500}
        ' The values are nullable so that an event not yet raised differs from one that reported
        ' False.
        Dim bExist As Boolean? = Nothing, bAdded As Boolean? = Nothing
        AddHandler oRemote._evExist, Sub(s, b) bExist = b
        AddHandler oRemote._evAdded, Sub(s, b, k, a) bAdded = b
        oRemote._Start()
        oRemote._Add(oRemote.ToString())
        Assert.True(WaitFor(Function() bExist.HasValue AndAlso bAdded.HasValue, 3000))
        oRemote._Dispose()
        Assert.False(bExist.Value)
        Assert.False(bAdded.Value)
    End Sub

    <Fact>
    Public Sub DriversFindNoKey()
        ' Both drivers are used only through IObj. With no key found, every call must report
        ' failure, _MaxKey must be zero and the item at 0 must be empty.
        For Each oDriver As IObj In New IObj() {New HardwareLicense(), New CRockey4ND()}
            Dim bChanged As Boolean
            oDriver._Init()
            Assert.False(oDriver._Open())
            Assert.Equal(0, oDriver._MaxKey)
            Assert.False(oDriver._Read(bChanged))
            Assert.Equal(String.Empty, oDriver(0))
            Assert.False(oDriver._Write(0, "1", "data"))
        Next
    End Sub
End Class
