Module Helpers
    Sub New()
        ' Test classes run side by side, and many keep a worker loop on a pool thread; more pool
        ' threads up front keep socket callbacks from waiting for new ones.
        Threading.ThreadPool.SetMinThreads(32, 32)
    End Sub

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
