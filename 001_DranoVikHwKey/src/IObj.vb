''' <summary>
''' A key driver, one per kind of key (CRockey4ND, HardwareLicense). CHwKey calls _Init once, _Open
''' before reading, then _Read; a key index runs from 0 to _MaxKey - 1.
''' </summary>
Public Interface IObj
    ReadOnly Property _MaxKey() As Short
    Default Property _Data(ByVal iKey As Short) As String
    Property _ClientID(ByVal iKey As Short) As String
    ReadOnly Property _HID(ByVal iKey As Short) As Long
    Sub _GetError(ByRef Description As String)
    Sub _Init()
    Function _Open() As Boolean
    Sub _Close()
    Function _Read(ByRef bChanged As Boolean) As Boolean
    Function _Write(ByVal iKey As Integer, ByVal ClientID As String, ByVal sValue As String) As Boolean
End Interface
