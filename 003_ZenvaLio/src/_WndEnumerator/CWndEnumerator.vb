Namespace _WndEnumerator

	Public Class ApiWindow
		Public ClassName As String
		Public MainWindowTitle As String
		Public hWnd As IntPtr
	End Class

	''' <summary>
	''' Class to help in enumeration of window handles and find windows
	''' </summary>
	Public Class CWndEnumerator
		Implements IDisposable

#Region " FINALIZE Instructions "
		''' <summary>
		''' Callbacks return nonzero to let Windows continue the enumeration; a zero would stop it
		''' early.
		''' </summary>
		Private Delegate Function EnumCallBackDelegate(hwnd As Int32, lParam As Int32) As Int32
		Private Declare Function EnumWindows Lib "user32" Alias "EnumWindows" (lpEnumFunc As EnumCallBackDelegate, lParam As Int32) As Int32
		Private Declare Function EnumChildWindows Lib "user32" Alias "EnumChildWindows" (hWndParent As IntPtr, lpEnumFunc As EnumCallBackDelegate, lParam As Int32) As Int32
		Private Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (hwnd As IntPtr, lpClassName As System.Text.StringBuilder, nMaxCount As Int32) As Int32
		Private Declare Function IsWindowVisible Lib "user32" Alias "IsWindowVisible" (hwnd As IntPtr) As Int32
		Private Declare Function GetParent Lib "user32" Alias "GetParent" (hwnd As IntPtr) As Int32
		Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (hwnd As IntPtr, wMsg As Int32, wParam As Int32, lParam As Int32) As Int32
		Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (hwnd As IntPtr, wMsg As Int32, wParam As Int32, lParam As System.Text.StringBuilder) As Int32

		''' <summary>
		''' Executes object disposing
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
		Private disposed As Boolean
		Private Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposed Then
				If disposing Then
					'Component disposal
				End If
				Local_Finalize()
				Me.disposed = True
			End If
		End Sub
		Private Sub Local_Finalize()
			Try
				_listChildren.Clear()
				_listTopLevel.Clear()
			Catch ex As Exception
			End Try

			' After Dispose both lists are Nothing, so the Get methods then return Nothing.
			_listChildren = Nothing
			_listTopLevel = Nothing
		End Sub
#End Region

#Region "Constants"
		Private Const WM_GETTEXT As Int32 = &HD
		Private Const WM_GETTEXTLENGTH As Int32 = &HE
#End Region

#Region "Variables"
		Private _listChildren As New List(Of ApiWindow)
		Private _listTopLevel As New List(Of ApiWindow)

		Private _topLevelClass As String = ""
		Private _childClass As String = ""
#End Region

#Region "Methods"
		''' <summary>
		''' Gets the top level windows in the active desktop window
		'''	</summary>
		Public Function GetTopLevelWindows() As List(Of ApiWindow)
			Try
				_listTopLevel.Clear()
				EnumWindows(AddressOf EnumWindowProc, 0)
			Catch ex As Exception

			End Try

			' The caller gets the class's own list, not a copy, so Dispose and later enumerations
			' change it.
			Return _listTopLevel
		End Function

		Public Function GetTopLevelWindows(className As String) As List(Of ApiWindow)
			' The filter is kept, so later calls without a class name still apply it; pass "" to
			' clear it.
			_topLevelClass = className

			Return GetTopLevelWindows()
		End Function

		''' <summary>
		''' Gets the child windows of a specified window handle
		'''	</summary>
		Public Function GetChildWindows(hwnd As IntPtr) As List(Of ApiWindow)
			Try
				' Cleared first so the result holds only the children of this hwnd.
				_listChildren.Clear()
				EnumChildWindows(hwnd, AddressOf EnumChildWindowProc, 0)
			Catch ex As Exception

			End Try

			Return _listChildren
		End Function

		Public Function GetChildWindows(hwnd As IntPtr, childClass As String) As List(Of ApiWindow)
			' The filter is kept for later calls of the one-argument overload as well.
			_childClass = childClass

			Return GetChildWindows(hwnd)
		End Function
#End Region


		Private Function EnumWindowProc(hwnd As IntPtr, lParam As IntPtr) As Int32
			Try
				'if it has a parent then it does not qualify as a top level window
				If GetParent(hwnd) = 0 Then

					'enumerate only visible windows -- however some
					'windows will show up as visible that aren't because
					'of design of client or window manager used.
					If IsWindowVisible(hwnd) <> 0 Then

						'get the window identification
						Dim appWindow As ApiWindow = GetWindowIdentification(hwnd)

						' An empty filter accepts every class; the match ignores case.
						If (_topLevelClass.Length = 0) OrElse (appWindow.ClassName.ToLower = _topLevelClass.ToLower) Then
							'add the window identification to the collection
							_listTopLevel.Add(appWindow)
						End If

						appWindow = Nothing
					End If

				End If
			Catch ex As Exception

			End Try

			' Errors are swallowed and 1 is returned so one failing window does not end the
			' enumeration.
			Return 1
		End Function
		Private Function EnumChildWindowProc(hwnd As IntPtr, lParam As Int32) As Int32
			'get the window identification
			Dim appWindow As ApiWindow = GetWindowIdentification(hwnd)

			Try
				If (_childClass.Length = 0) OrElse (appWindow.ClassName.ToLower = _childClass.ToLower) Then
					'add the child window identification to the collection
					_listChildren.Add(appWindow)
				End If
			Catch ex As Exception

			End Try

			appWindow = Nothing

			Return 1
		End Function
		Private Function GetWindowIdentification(hwnd As IntPtr) As ApiWindow
			Dim apiWnd As ApiWindow
			Dim lenTitle As Int32
			Dim sbTitle As New System.Text.StringBuilder
			Dim sbClass As New System.Text.StringBuilder(64)

			apiWnd = New ApiWindow

			Try
				'get the window title
				lenTitle = SendMessage(hwnd, WM_GETTEXTLENGTH, 0, 0)

				If lenTitle > 0 Then
					' WM_GETTEXTLENGTH excludes the terminating null, so one extra character is
					' reserved: a 5-character title needs capacity 6.
					sbTitle = New System.Text.StringBuilder(lenTitle + 1)
					SendMessage(hwnd, WM_GETTEXT, sbTitle.Capacity, sbTitle)
				End If

				' The 64-character buffer includes the null, so class names longer than 63
				' characters come back truncated.
				GetClassName(hwnd, sbClass, 64)

				apiWnd.ClassName = sbClass.ToString
				apiWnd.MainWindowTitle = sbTitle.ToString
				apiWnd.hWnd = hwnd
			Catch ex As Exception

			End Try

			sbTitle.Clear()
			sbTitle = Nothing
			sbClass.Clear()
			sbClass = Nothing

			GetWindowIdentification = apiWnd
			apiWnd = Nothing
		End Function
	End Class
End Namespace
