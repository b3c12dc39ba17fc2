' Chooses which cached lookup position _InitFileData resets: header, detail or both.
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Private Enum EnumInitFileData As Integer

        Header
        Detail
        HeaderAndDetail

    End Enum

End Class
End Namespace
