Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    ''' <summary>
    ''' Type is the change kind reported by the watcher, passed on unchanged.
    ''' </summary>
    Public Delegate Sub _evFileChangedEventHandler(ByVal Type As IO.WatcherChangeTypes)

End Class
End Namespace
