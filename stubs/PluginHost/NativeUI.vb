' Replacement for the RAGENativeUI menu library (namespaces RAGENativeUI, RAGENativeUI.Elements):
' the visible menu is handled on key press edges read with Game.IsKeyDown and printed, not drawn.
Imports System.Windows.Forms
Imports Rage
Imports RAGENativeUI.Elements

Namespace RAGENativeUI

    Public Delegate Sub ItemActivatedEvent(sender As UIMenu, selectedItem As UIMenuItem)
    Public Delegate Sub ItemListEvent(sender As UIMenuListItem, newIndex As Integer)

    Public Class MenuPool
        Private Shared ReadOnly NavigationKeys As Keys() = {Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Enter, Keys.Back}
        Private ReadOnly menus As New List(Of UIMenu)
        Private ReadOnly wasDown As New HashSet(Of Keys)

        Public Sub Add(menu As UIMenu)
            menus.Add(menu)
        End Sub

        ''' <summary>Adds an item named text to parent that opens the new menu.</summary>
        Public Function AddSubMenu(parent As UIMenu, text As String) As UIMenu
            Dim subMenu As New UIMenu(parent.TitleText, text) With {.ParentMenu = parent}
            Add(subMenu)
            parent.AddItem(New UIMenuItem(text) With {.SubMenu = subMenu})
            Return subMenu
        End Function

        Public Sub ProcessMenus()
            ' Only keyboard keys are read, and each counts once, on the call where it goes from up
            ' to down; RAGENativeUI also takes game controls such as a gamepad.
            Dim pressed = NavigationKeys.Where(Function(k) Game.IsKeyDown(k) AndAlso Not wasDown.Contains(k)).ToList()
            wasDown.Clear()
            wasDown.UnionWith(NavigationKeys.Where(Function(k) Game.IsKeyDown(k)))
            Dim menu = menus.FirstOrDefault(Function(m) m.Visible)
            If menu IsNot Nothing AndAlso pressed.Count > 0 Then menu.HandleKey(pressed(0))
        End Sub
    End Class

    Public Class UIMenu
        Private shown As Boolean

        Public Sub New(title As String, subtitle As String)
            TitleText = title
            SubtitleText = subtitle
        End Sub

        Public Property TitleText As String
        Public Property SubtitleText As String
        Public ReadOnly Property MenuItems As New List(Of UIMenuItem)
        Public Property CurrentSelection As Integer
        Friend ParentMenu As UIMenu

        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                If value = shown Then Return
                shown = value
                If value Then Print() Else Game.Print("menu", "closed " & SubtitleText)
            End Set
        End Property

        Public Sub AddItem(item As UIMenuItem)
            MenuItems.Add(item)
        End Sub

        Private Sub Print()
            Game.Print("menu", TitleText & " - " & SubtitleText)
            For i = 0 To MenuItems.Count - 1
                Game.Print("menu", If(i = CurrentSelection, "> ", "  ") & MenuItems(i).ToString())
            Next
        End Sub

        Friend Sub HandleKey(key As Keys)
            Dim item = If(MenuItems.Count > 0, MenuItems(CurrentSelection), Nothing)
            Dim list = TryCast(item, UIMenuListItem)
            Select Case key
                Case Keys.Up, Keys.Down
                    CurrentSelection = (CurrentSelection + If(key = Keys.Up, MenuItems.Count - 1, 1)) Mod MenuItems.Count
                Case Keys.Left, Keys.Right
                    If list Is Nothing OrElse list.Collection.Count = 0 Then Return
                    list.Index = (list.Index + If(key = Keys.Left, list.Collection.Count - 1, 1)) Mod list.Collection.Count
                    list.ChangeList()
                Case Keys.Enter
                    If item Is Nothing Then Return
                    If item.SubMenu Is Nothing Then
                        item.Activate(Me)
                        Return
                    End If
                    Visible = False
                    item.SubMenu.Visible = True
                    Return
                Case Keys.Back
                    Visible = False
                    If ParentMenu IsNot Nothing Then ParentMenu.Visible = True
                    Return
            End Select
            Print()
        End Sub
    End Class

End Namespace

Namespace RAGENativeUI.Elements

    Public Class UIMenuItem
        Public Sub New(text As String)
            Me.New(text, "")
        End Sub

        Public Sub New(text As String, description As String)
            Me.Text = text
            Me.Description = description
        End Sub

        Public Property Text As String
        ''' <summary>
        ''' The description is stored but never printed here, whereas RAGENativeUI shows the
        ''' selected item's description below the menu.
        ''' </summary>
        Public Property Description As String
        Friend SubMenu As UIMenu

        Public Event Activated As ItemActivatedEvent

        Friend Sub Activate(menu As UIMenu)
            RaiseEvent Activated(menu, Me)
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class UIMenuListItem
        Inherits UIMenuItem

        Public Sub New(text As String, description As String, items As IEnumerable(Of Object))
            MyBase.New(text, description)
            Collection = items.ToList()
        End Sub

        Public ReadOnly Property Collection As List(Of Object)
        Public Property Index As Integer

        Public Event OnListChanged As ItemListEvent

        Friend Sub ChangeList()
            RaiseEvent OnListChanged(Me, Index)
        End Sub

        Public Overrides Function ToString() As String
            Return Text & ": < " & If(Collection.Count > Index, Collection(Index).ToString(), "") & " >"
        End Function
    End Class

End Namespace
