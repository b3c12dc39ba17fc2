''' <summary>
''' The members that ComWrapperH gives its clients. It carries no GUID of its own: ComClass makes
''' the COM interface under ComWrapperH.InterfaceId.
''' </summary>
Public Interface IComWrapperH
    Property _IsChanged() As Integer
    Property _Application_Version() As String
    Property _Key_TimerCheck() As Integer
    Property _Key_TimerReopenRead() As Integer
    Property _Key_TimerRead() As Integer
    Property _CheckUpdate_Timeout() As Integer
    Sub _UpgradeFromFolder_Add(ByVal Folder As String)
    Function _ProductsMax() As Integer
    Function _Products() As String()
    Function _Product(ByVal iIndex As Integer) As String
    Function _ToStr(ByVal iValue As Integer) As String
    Sub _Start()
    Sub _Stop()
    Sub _ProductList_Clear(ByVal iIndex As Integer)
    Sub _ProductList_Add(ByVal iIndex As Integer, ByVal iValue As Integer)
End Interface
