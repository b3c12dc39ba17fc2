Namespace _Error
''' <summary>
''' One value shared by every caller; nothing in this module sets or clears it.
''' </summary>
Public Module modError

    '    Holds the last exception thrown (if defined).
    Public Property _Exception As Exception

End Module
End Namespace
