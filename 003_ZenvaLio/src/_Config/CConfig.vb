' Declares the callback type for _evFileChanged and the enums for write timing and file format.
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Public Delegate Sub _evFileChangedEventHandler(ByVal Type As IO.WatcherChangeTypes)

    Public Enum EnumWhenWriteMode
        WriteImmediately
    End Enum

    Public Enum EnumFileType As Byte
        Xml = 0
        Windows = 4
        ''' <summary>
        ''' Follows Windows = 4, so it takes the value 5.
        ''' </summary>
        CSVWithSchema
    End Enum

End Class
End Namespace
