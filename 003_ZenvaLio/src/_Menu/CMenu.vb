' Wraps a Windows Forms ContextMenu so callers can build a tree of items identified by keys, show
' it at a point, and then read which item was picked. Items are added under the root or under an
' owner key found by depth-first search. Every item shares one click handler that records the
' clicked item's Name. After the menu closes, _Show turns that name into a path of keys, from the
' clicked item out to its top-level ancestor, which _SelectedItem reads by index. Menu members are
' reached by late binding on Object parameters, and Dispose empties and releases the menu.
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Namespace _Menu
    Public Class CMenu
        Implements IDisposable

#Region " Dichiarazioni Private "

        ''' <summary>
        ''' Carries one item's key, caption and check state into _Execute_Add.
        ''' </summary>
        Private Structure S_MenuDetails
            Public Name As Object
            Public Description As String
            Public [Checked] As Boolean
        End Structure

        ''' <summary>
        ''' oItem is filled by _MenuLoadSelected with the clicked key first, followed by each
        ''' ancestor's name out to the top level; Clicked holds the Name of the last clicked item.
        ''' </summary>
        Private Structure S_Selected
            Public oItem As List(Of Object)
            Public Clicked As Object
        End Structure

        Private Structure S_Private
            Public oLocalMenu As ContextMenu
            Public oSelected As S_Selected
            Public evMenuItemClick As EventHandler
        End Structure
        ''' <summary>
        ''' All instance state lives in this one structure; since structures are value types, fields
        ''' are written through stPrivate directly rather than through a copy.
        ''' </summary>
        Private stPrivate As S_Private

#End Region

#Region " Funzioni Class "

        Private disposed As Boolean = False
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' The disposed flag makes Local_Finalize run at most once, however often Dispose is
        ''' called.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed Then
                If disposing Then
                End If
                Local_Finalize()
                Me.disposed = True
            End If
        End Sub

        Sub New()
            Try
                stPrivate.oSelected.Clicked = Nothing
                stPrivate.oSelected.oItem = New List(Of Object)
                ' A single delegate is created here and passed to every item added, so all items
                ' report to the same handler.
                stPrivate.evMenuItemClick = AddressOf _MenuItem_Click
                stPrivate.oLocalMenu = New ContextMenu
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Items are cleared before the ContextMenu is disposed; exceptions are swallowed so that
        ''' Dispose still marks the object disposed.
        ''' </summary>
        Private Sub Local_Finalize()
            Try
                _Clear()
                stPrivate.oSelected.Clicked = Nothing
                stPrivate.evMenuItemClick = Nothing
                stPrivate.oLocalMenu.Dispose()
                stPrivate.oLocalMenu = Nothing
                stPrivate.oSelected.oItem.Clear()
                stPrivate.oSelected.oItem = Nothing
            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region " Proprieta "

        ReadOnly Property _SelectedItem() As Object
            Get
                Return Me._SelectedItem(0)
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing instead of throwing for a negative or too-large index; e.g. with oItem =
        ''' {"Save","File"}, index 1 gives "File" and index 2 gives Nothing.
        ''' </summary>
        ReadOnly Property _SelectedItem(ByVal iIndex As Long) As Object
            Get
                Dim oItem As Object = Nothing

                If iIndex >= 0 Then
                    If iIndex < stPrivate.oSelected.oItem.Count Then
                        oItem = stPrivate.oSelected.oItem(CInt(iIndex))
                    End If
                End If

                Return oItem
            End Get
        End Property

#End Region

#Region " Funzioni "

        Public Sub _AddSeparator()
            Me._AddSeparator(Nothing)
        End Sub

        Public Sub _AddSeparator(ByVal oKeyOwner As Object)
            ' The caption "-" makes Windows Forms draw a separator line; the GUID suffix gives
            ' each separator its own key, so removing one never matches the others.
            Me._Add("SEPARATOR_" & ZenvaLio._Misc.modMiscellaneous._Guid_Get(), "-", False, oKeyOwner)
        End Sub

        Public Sub _Add(ByVal Key As Object, ByVal Description As String)
            Me._Add(Key, Description, False, Nothing)
        End Sub

        Public Sub _Add(ByVal Key As Object, ByVal Description As String, ByVal Checked As Boolean)
            Me._Add(Key, Description, Checked, Nothing)
        End Sub

        Public Sub _Add(ByVal Key As Object, ByVal Description As String, ByVal oKeyOwner As Object)
            Me._Add(Key, Description, False, oKeyOwner)
        End Sub

        Public Sub _Add(ByVal Key As Object, ByVal Description As String, ByVal Checked As Boolean, ByVal oKeyOwner As Object)
            Dim stMenuDetails As S_MenuDetails

            stMenuDetails.Name = Key
            stMenuDetails.Description = Description
            stMenuDetails.Checked = Checked

            Me._Execute_Add(stPrivate.oLocalMenu, stMenuDetails, oKeyOwner)
            stMenuDetails = Nothing
        End Sub

        ''' <summary>
        ''' With no owner the item is appended to oMenu. Otherwise the tree is searched depth-first
        ''' and the first item whose Name equals oKeyOwner gets the new child. It returns False when
        ''' no owner is found, and then nothing is added; _Add ignores this result.
        ''' </summary>
        Private Function _Execute_Add(ByVal oMenu As Object, ByVal stMenuDetails As S_MenuDetails, ByVal oKeyOwner As Object) As Boolean
            Dim iCount As Integer
            Dim bIsOk As Boolean

            If oKeyOwner Is Nothing Then
                With oMenu
                    .MenuItems.Add(stMenuDetails.Description, stPrivate.evMenuItemClick)

                    ' After Add, the new item is the last one, so Count - 1 addresses it to set
                    ' its Name and Checked.
                    .MenuItems(.MenuItems.Count - 1).Name = stMenuDetails.Name
                    .MenuItems(.MenuItems.Count - 1).Checked = stMenuDetails.Checked
                End With
            Else
                For iCount = 0 To oMenu.MenuItems.Count - 1

                    With oMenu.MenuItems().Item(iCount)
                        If .Name = oKeyOwner Then
                            With .MenuItems

                                .Add(stMenuDetails.Description, stPrivate.evMenuItemClick)

                                .Item(.Count - 1).Name = stMenuDetails.Name
                                .Item(.Count - 1).Checked = stMenuDetails.Checked
                            End With
                            bIsOk = True
                            Exit For
                        Else
                            If .MenuItems.Count > 0 Then
                                ' Recursion happens only into items that have children, and the
                                ' search stops at the first subtree that accepts the item.
                                bIsOk = Me._Execute_Add(oMenu.MenuItems(iCount), stMenuDetails, oKeyOwner)
                                If bIsOk Then Exit For
                            End If
                        End If
                    End With

                Next
            End If

            _Execute_Add = bIsOk
        End Function

        Public Sub _Remove(ByVal oKey As Object)
            Me._Execute_Remove(stPrivate.oLocalMenu, oKey)
        End Sub

        Private Sub _Execute_Remove(ByVal oMenu As Object, ByVal oKey As Object)
            Dim iCount As Integer

            ' The loop runs backward so that RemoveAt does not shift items not yet visited. Every
            ' match at every depth is removed, not just the first one.
            For iCount = oMenu.MenuItems.Count - 1 To 0 Step -1
                If oMenu.MenuItems(iCount).Name = oKey Then
                    oMenu.MenuItems.RemoveAt(iCount)
                Else
                    If oMenu.MenuItems(iCount).MenuItems.Count > 0 Then
                        Me._Execute_Remove(oMenu.MenuItems(iCount), oKey)
                    Else
                        ' With oKey Nothing, each item without children is removed, while items
                        ' with children are kept unless their own Name matches.
                        If oKey Is Nothing Then oMenu.MenuItems.RemoveAt(iCount)
                    End If
                End If
            Next
        End Sub

        Public Sub _Clear()
            _Execute_Clear(stPrivate.oLocalMenu)
        End Sub

        ''' <summary>
        ''' Always works on the first item. If it has children, that subtree is emptied first; on
        ''' the next pass the item has no children and is removed. Each pass either removes an item
        ''' or empties a subtree, so the GoTo loop ends once the list is empty.
        ''' </summary>
        Private Sub _Execute_Clear(ByVal oMenu As Object)
Continue_Clear:
            If oMenu Is Nothing Then Exit Sub
            If oMenu.MenuItems.count < 1 Then Exit Sub

            If oMenu.MenuItems(0).MenuItems.Count > 0 Then
                Me._Execute_Clear(oMenu.MenuItems(0))
            Else
                oMenu.MenuItems.Remove(oMenu.MenuItems(0))
            End If
            GoTo Continue_Clear
        End Sub

        ''' <summary>
        ''' Counts items at all depths, separators included; e.g. two top-level items, one holding
        ''' three children, give 5.
        ''' </summary>
        Public Function _MaxElement() As Integer
            Dim nCount As Integer = 0

            Me._CountElement(stPrivate.oLocalMenu, nCount)

            _MaxElement = nCount
        End Function

        Private Sub _CountElement(ByVal oLocalMenu As Object, ByRef nCount As Integer)
            Dim iCount As Integer

            For iCount = 0 To oLocalMenu.MenuItems.Count - 1
                nCount += 1

                ' Items whose MenuItems is Nothing are counted but not descended into.
                If oLocalMenu.MenuItems(iCount).MenuItems IsNot Nothing Then
                    If oLocalMenu.MenuItems(iCount).MenuItems.Count > 0 Then
                        Me._CountElement(oLocalMenu.MenuItems(iCount), nCount)
                    End If
                End If
            Next
        End Sub

        Private Sub _MenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Only the Name is kept, so items that share a Name cannot be told apart afterwards.
            stPrivate.oSelected.Clicked = sender.Name
        End Sub

        ''' <summary>
        ''' On a match the key is added; then, as each recursive call returns, the enclosing item's
        ''' name is appended. Clicking "Save" under "File" therefore yields {"Save","File"}.
        ''' </summary>
        Private Function _MenuLoadSelected(ByVal oMenu As Object, ByVal oKey As Object) As Boolean
            Dim iCount As Integer
            Dim bIsFound As Boolean = False

            For iCount = 0 To oMenu.MenuItems.Count - 1
                If oMenu.MenuItems(iCount).Name = oKey Then
                    stPrivate.oSelected.oItem.Add(oKey)

                    bIsFound = True
                    Exit For
                Else
                    If oMenu.MenuItems(iCount).MenuItems.Count > 0 Then
                        bIsFound = Me._MenuLoadSelected(oMenu.MenuItems(iCount), oKey)
                        If bIsFound Then
                            stPrivate.oSelected.oItem.Add(oMenu.MenuItems(iCount).Name)
                            Exit For
                        End If
                    End If
                End If
            Next
            _MenuLoadSelected = bIsFound
        End Function
        ''' <summary>
        ''' Clears the previous choice first, so an earlier selection never carries over. The result
        ''' is True only when an item was clicked; an empty menu is not shown and gives False. An
        ''' error from Show is stored in modError._Exception and is not rethrown.
        ''' </summary>
        Public Function _Show(ByVal oObjOwner As Object, ByVal Left As Integer, ByVal Top As Integer) As Boolean
            Dim pPosition As Point = New Point

            stPrivate.oSelected.Clicked = Nothing
            stPrivate.oSelected.oItem.Clear()

            If stPrivate.oLocalMenu.MenuItems.Count > 0 Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

                pPosition = New Point(Left, Top)

                Try
                    stPrivate.oLocalMenu.Show(oObjOwner, pPosition)
                Catch ex As Exception
                    ZenvaLio._Error.modError._Exception = ex
                End Try
                ' Lets pending window messages, such as a queued click, be processed before
                ' Clicked is read.
                Application.DoEvents()

                If stPrivate.oSelected.Clicked IsNot Nothing Then
                    Me._MenuLoadSelected(stPrivate.oLocalMenu, stPrivate.oSelected.Clicked)
                    _Show = True
                End If
            End If

            pPosition = Nothing
        End Function

        ''' <summary>
        ''' The menu is placed at the mouse, with the cursor position converted into oObjOwner's
        ''' client coordinates. _Exception is reset first so it reflects only this call. If the
        ''' conversion fails, Left and Top stay 0, the error is recorded, and the menu is still
        ''' shown.
        ''' </summary>
        Public Function _Show(ByVal oObjOwner As Object) As Boolean
            ZenvaLio._Error.modError._Exception = Nothing

            Dim Left As Integer
            Dim Top As Integer

            Try
                Left = oObjOwner.PointToClient(Cursor.Position).X

                Top = oObjOwner.PointToClient(Cursor.Position).Y
            Catch ex As Exception
                ZenvaLio._Error.modError._Exception = ex
            End Try

            Return Me._Show(oObjOwner, Left, Top)
        End Function

#End Region

    End Class
End Namespace
