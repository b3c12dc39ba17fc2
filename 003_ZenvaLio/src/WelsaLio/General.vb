Namespace WelsaLio
Module General
	''' <summary>
	''' Null is ignored and any exception from Dispose is swallowed.
	''' </summary>
	Public Sub TryDispose(ByVal disposable As IDisposable)
		Try
			If disposable Is Nothing Then Exit Sub
			disposable.Dispose()
		Catch ex As Exception

		End Try
	End Sub
End Module
End Namespace
