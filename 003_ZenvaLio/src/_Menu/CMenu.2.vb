' Wraps a Windows Forms ContextMenu as a keyed menu: callers add items and separators with keys,
' optionally with an owner key, then remove, clear, count and show them. After _Show, the clicked
' item's key sits in mblnClick, and mFindSelected rebuilds mvarCol as the path from that item up
' through its parents, which _SelectedItem reads by index. Items are reached through late binding
' on MenuItems and ItemKey, so the recursive helpers walk every nested level the same way. Dispose
' clears the items before releasing the menu.
Imports ZenvaLio._Misc
Imports ZenvaLio._Error

Namespace _Menu
	Partial Public Class CMenu
		Implements IDisposable

		Private ContextMenu As System.Windows.Forms.ContextMenu

		''' <summary>
		''' Selection path filled by mFindSelected: index 0 is the clicked key, and each later index
		''' is the next parent up.
		''' </summary>
		Private mvarCol As List(Of Object)
		''' <summary>
		''' Key of the last clicked item, or Nothing; _Show resets it before each display.
		''' </summary>
		Private mblnClick As Object
		Private mClickHandler As EventHandler

		Private Structure MyMenuItem
			Public ItemKey As Object
			Public ItemText As String
			Public ItemChecked As Boolean
		End Structure

		Public Sub New()
			Try
				Me.mblnClick = Nothing
				Me.mvarCol = New List(Of Object)
				' The handler reads ItemKey from the sender through late binding, so it only works
				' for senders that expose that member.
				Me.mClickHandler = New EventHandler(Sub(sender As Object, e As EventArgs) Me.mblnClick = sender.ItemKey)
				Me.ContextMenu = New System.Windows.Forms.ContextMenu
			Catch ex As Exception

			End Try
		End Sub

#Region " Object interface "
		Public Sub Dispose() Implements System.IDisposable.Dispose
			Me.Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		Private Sub Dispose(ByVal disposing As Boolean)
			' The flag makes repeated Dispose calls run the teardown once.
			If Not Me.disposed Then
				DisposeContextMenu()
				Me.disposed = True
			End If
		End Sub

		Private Sub DisposeContextMenu()
			Try
				' Items are removed first so the menu is empty when it is disposed; any exception
				' in the teardown is swallowed.
				Me._Clear()

				Me.mblnClick = Nothing
				Me.mClickHandler = Nothing
				Me.ContextMenu.Dispose()
				Me.ContextMenu = Nothing

				Me.mvarCol.Clear()
				Me.mvarCol = Nothing
			Catch ex As Exception

			End Try
		End Sub
#End Region

		Public ReadOnly Property _SelectedItem() As Object
			Get
				_SelectedItem = Me._SelectedItem(0)
			End Get
		End Property

		Public ReadOnly Property _SelectedItem(ByVal iIndex As Long) As Object
			Get

				Dim ret As Object
				ret = Nothing

				' Indexes outside 0 to Count - 1 return Nothing rather than throwing.
				If iIndex >= 0 Then
					If iIndex < Me.mvarCol.Count Then
						ret = Me.mvarCol.Item(iIndex)
					End If
				End If

				Return ret
			End Get
		End Property

		Public Sub _AddSeparator()
			Me._AddSeparator(Nothing)
		End Sub

		Public Sub _AddSeparator(ByVal oKeyOwner As Object)
			' A GUID suffix gives every separator its own key, so _Remove can target one separator
			' without touching the others.
			Call Me._Add(PREFIX_MENU_KEY & _Guid_Get(), VS_CHAR_MINUS, False, oKeyOwner)
		End Sub

		Public Sub _Add(ByVal Key As Object, ByVal Description As String)
			Call Me._Add(Key, Description, False, Nothing)
		End Sub

		Public Sub _Add(ByVal Key As Object, ByVal Description As String, ByVal Checked As Boolean)
			Call Me._Add(Key, Description, Checked, Nothing)
		End Sub

		Public Sub _Add(ByVal Key As Object, ByVal Description As String, ByVal oKeyOwner As Object)
			Call Me._Add(Key, Description, False, oKeyOwner)
		End Sub

		Public Sub _Add(ByVal Key As Object, ByVal Description As String, ByVal Checked As Boolean, ByVal oKeyOwner As Object)
			Dim MenuItem As MyMenuItem
			MenuItem = New MyMenuItem

			MenuItem.ItemKey = Key
			MenuItem.ItemText = Description
			MenuItem.ItemChecked = Checked

			' SubAdd receives the item's key, text and check state together with oKeyOwner; the
			' shorter overloads pass False and Nothing.
			Call SubAdd(Me.ContextMenu, MenuItem, oKeyOwner)

			MenuItem = Nothing
		End Sub

		Public Sub _Remove(ByVal oKey As Object)
			Call SubRemove(Me.ContextMenu, oKey)
		End Sub

		Private Sub SubRemove(ByVal oContextMenu As Object, ByVal sKey As Object)
			Dim a As Integer

			' Walking backwards keeps the indexes still to be visited valid after RemoveAt. A
			' matching item goes with its whole submenu; with a Nothing key, leaf items are
			' removed.
			For a = oContextMenu.MenuItems.Count - 1 To 0 Step -1
				If oContextMenu.MenuItems(a).ItemKey = sKey Then
					Call oContextMenu.MenuItems.RemoveAt(a)
				ElseIf oContextMenu.MenuItems(a).MenuItems.Count > 0 Then
					Call SubRemove(oContextMenu.MenuItems(a), sKey)
				ElseIf sKey Is Nothing Then
					Call oContextMenu.MenuItems.RemoveAt(a)
				End If
			Next
		End Sub

		Public Sub _Clear()
			Call SubClear(Me.ContextMenu)
		End Sub

		Private Sub SubClear(ByVal oContextMenu As Object)
			' Always works on the first item. A parent's children are emptied first, and on the
			' next pass the now childless parent is removed itself.
			Do While Not oContextMenu Is Nothing
				If oContextMenu.MenuItems.Count < 1 Then
					Exit Do
				End If

				If oContextMenu.MenuItems(0).MenuItems.Count > 0 Then
					Call SubClear(oContextMenu.MenuItems(0))
				Else
					Call oContextMenu.MenuItems.Remove(oContextMenu.MenuItems(0))
				End If
			Loop
		End Sub

		Public Function _MaxElement() As Integer
			Dim iMax As Integer
			iMax = 0

			Call SubMaxElement(Me.ContextMenu, iMax)

			Return iMax
		End Function

		Private Sub SubMaxElement(ByVal oMenuItem As Object, ByRef iMax As Integer)
			Dim a As Integer

			For a = 0 To oMenuItem.MenuItems.Count - 1
				' Counts every item at every depth, not the nesting depth: two top items, one of
				' them with three children, give 5.
				iMax = iMax + 1

				If Not oMenuItem.MenuItems(a).MenuItems Is Nothing Then
					If oMenuItem.MenuItems(a).MenuItems.Count > 0 Then
						Call SubMaxElement(oMenuItem.MenuItems(a), iMax)
					End If
				End If
			Next
		End Sub

		Private Sub ctrContextMenu_MyClick(ByVal sender As Object, ByVal e As System.EventArgs)
			Me.mblnClick = sender.ItemKey
		End Sub

		Private Function mFindSelected(ByVal oMenuItem As Object, ByVal oKey As Object) As Boolean
			Dim blnRet As Boolean
			Dim a As Integer
			blnRet = False

			For a = 0 To oMenuItem.MenuItems.Count - 1
				' When the key is found at this level, it is added first. Each caller that finds
				' it below then adds its own key, so the path runs from the item up to the top.
				If oMenuItem.MenuItems(a).ItemKey = oKey Then
					Me.mvarCol.Add(oKey)

					blnRet = True

					Exit For
				End If

				If oMenuItem.MenuItems(a).MenuItems.Count > 0 Then
					blnRet = mFindSelected(oMenuItem.MenuItems(a), oKey)

					If blnRet Then
						Me.mvarCol.Add(oMenuItem.MenuItems(a).ItemKey)

						Exit For
					End If
				End If
			Next

			Return blnRet
		End Function

		Public Function _Show(ByVal oObjOwner As Object, ByVal Left As Integer, ByVal Top As Integer) As Boolean
			Dim p As Point

			p = New Point

			Me.mblnClick = Nothing

			Me.mvarCol.Clear()

			' An empty menu is not shown, and the call returns False.
			If Me.ContextMenu.MenuItems.Count > 0 Then
				Cursor.Current = Cursors.Default

				p = New Point(Left, Top)

				Try
					Me.ContextMenu.Show(oObjOwner, p)
				Catch ex As Exception
					_Exception = ex
				End Try

				' Here i'm waiting for the user:
				' to cancel
				' to select an item
				' to call a subLevel of the menu
				Application.DoEvents()

				If Not Me.mblnClick Is Nothing Then
					Call mFindSelected(Me.ContextMenu, Me.mblnClick)

					' True only when an item was clicked; otherwise the function keeps its default
					' False.
					_Show = True
				End If
			End If

			p = Nothing
		End Function

		Public Function _Show(ByVal oObjOwner As Object) As Boolean
			Dim iPosX As Integer, iPosY As Integer

			' Reset here only; errors from the other overload add to whatever this one stored.
			_Exception = Nothing

			Try
				' Cursor.Position is in screen coordinates and Show expects a point relative to
				' the owner. If the conversion fails, the error is stored and the menu opens at
				' 0,0.
				iPosX = oObjOwner.PointToClient(Cursor.Position).X
				iPosY = oObjOwner.PointToClient(Cursor.Position).Y
			Catch ex As Exception
				_Exception = ex
			End Try

			Return Me._Show(oObjOwner, iPosX, iPosY)
		End Function

	End Class
End Namespace
