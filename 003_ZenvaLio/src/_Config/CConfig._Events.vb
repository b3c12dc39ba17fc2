' Turns file-watcher notices into a pending reload and a public _evFileChanged event, while muting
' notices during a _Save and the first notice after one.
Imports ZenvaLio._File
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Private Sub oFileCheck__evFileChanged(ByVal Key As String, ByVal Type As IO.WatcherChangeTypes, ByVal Filename As String) Handles oFileCheck._evFileChanged

        Select Case stPrivate.oFileChanged.Freeze

            Case EnumFreeze.Start

            ' The first notice after a save is taken as the save's own write and only returns
            ' Freeze to None.
            Case EnumFreeze.End
                stPrivate.oFileChanged.Freeze = EnumFreeze.None

            Case Else
                stPrivate.oFileChanged.bChanged = True
                Try
                    RaiseEvent _evFileChanged(Type)
                Catch ex As Exception
                End Try

        End Select

    End Sub

End Class
End Namespace
