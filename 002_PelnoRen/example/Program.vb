''' <summary>
''' Does a COM client's part: creates ComWrapperH by its ProgId, asks for the products given on the
''' command line on index 0, and prints what the key allows.
''' Usage: ComClient [folder of License.dat] [product number ...]
''' </summary>
Module Program
    Sub Main(ByVal Args() As String)
        Dim oKey As Object = CreateObject("PelnoRen.ComWrapperH")
        oKey._Application_Version = "1.0.0.0"
        oKey._Key_TimerCheck = 0
        oKey._Key_TimerRead = 1000
        oKey._Key_TimerReopenRead = 1000
        oKey._CheckUpdate_Timeout = 1000
        If Args.Length > 0 Then oKey._UpgradeFromFolder_Add(Args(0))
        Dim vProducts As New List(Of Integer)
        For Each sProduct As String In Args.Skip(1)
            vProducts.Add(CInt(sProduct))
        Next
        If vProducts.Count = 0 Then vProducts.AddRange({1, 2})
        For Each iProduct As Integer In vProducts
            oKey._ProductList_Add(0, iProduct)
        Next
        oKey._Start()
        Threading.Thread.Sleep(3000)
        Console.WriteLine("_IsChanged: " & oKey._IsChanged)
        Console.WriteLine("_ProductsMax: " & oKey._ProductsMax())
        For Each sLine As String In oKey._Products()
            Console.WriteLine(sLine)
        Next
        For Each iProduct As Integer In vProducts
            Console.WriteLine(iProduct & ": " & oKey._ToStr(iProduct))
        Next
        oKey._IsChanged = 0
        oKey._Stop()
    End Sub
End Module
