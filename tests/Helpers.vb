' Test classes run one after another: UDP big data, watchers and logs wait on timings that
' other classes' worker loops would stretch.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    ''' <summary>A new empty folder under the system's temporary folder, with a trailing separator.</summary>
    Function NewFolder() As String
        Dim sFolder = Path.Combine(Path.GetTempPath(), "zl_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Function WaitFor(ByVal Condition As Func(Of Boolean), ByVal TimeoutMs As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < TimeoutMs
            If Condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return Condition()
    End Function
End Module
