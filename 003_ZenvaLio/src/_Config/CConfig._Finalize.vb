' Releases the in-memory sections, the loader, the encoding and the file watcher when the object
' is disposed, and swallows any error from clearing the lists or disposing the watcher.
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Private Sub Local_Finalize()

        oFile = Nothing

        'Guard
        Try

            If Not stPrivate.vHeader Is Nothing Then

                For iDetail As Integer = 0 To stPrivate.vHeader.Count - 1
                    If Not stPrivate.vHeader(iDetail).vDetail Is Nothing Then
                        stPrivate.vHeader(iDetail).vDetail.Clear()
                        stPrivate.vHeader(iDetail).vDetail = Nothing
                    End If
                Next

                stPrivate.vHeader.Clear()
                stPrivate.vHeader = Nothing

            End If

        Catch ex As Exception
        End Try

        stPrivate.oEncoding = Nothing

        'Guard
        Try
            If Not oFileCheck Is Nothing Then oFileCheck.Dispose()
        Catch ex As Exception
        End Try

        oFileCheck = Nothing

        ' A new S_FileInfo sets bModified to False and both positions to Index 0 with no name, not
        ' the -1 that _InitFileData uses.
        stPrivate.oFileInfo = New S_FileInfo

    End Sub

End Class
End Namespace
