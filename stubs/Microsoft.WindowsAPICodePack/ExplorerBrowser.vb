' Stand-in for the Windows API Code Pack explorer browser: a UserControl that lists the folder it
' navigates to in a ListView (a library file lists the contents of its folders), beside an empty
' navigation pane that can be shown or hidden, and raises the navigation and selection events.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.WindowsAPICodePack.Shell

Namespace Microsoft.WindowsAPICodePack.Controls

    Public Enum ExplorerBrowserViewMode
        Details
        Icon
        List
        SmallIcon
        Thumbnail
        Tile
    End Enum

    Public Enum PaneVisibilityState
        Show
        Hide
    End Enum

    Public Class NavigationCompleteEventArgs
        Inherits EventArgs
        Public Property NewLocation As ShellObject
    End Class

End Namespace

Namespace Microsoft.WindowsAPICodePack.Controls.WindowsForms

    Public Class ExplorerBrowser
        Inherits UserControl

        Private ReadOnly list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Private ReadOnly pane As New Panel With {.Dock = DockStyle.Left, .Width = 180}
        Private itemsOfView As New ShellObjectCollection(New ShellObject() {})
        Private selected As ShellObjectCollection

        Public Event NavigationComplete As EventHandler(Of NavigationCompleteEventArgs)
        Public Event ViewEnumerationComplete As EventHandler
        Public Event SelectionChanged As EventHandler
        Public Event ViewSelectedItemChanged As EventHandler

        Public Property PropertyBagName As String
        Public ReadOnly Property ContentOptions As ExplorerBrowserContentOptions
        Public ReadOnly Property NavigationOptions As ExplorerBrowserNavigationOptions

        Public Sub New()
            ContentOptions = New ExplorerBrowserContentOptions(list)
            NavigationOptions = New ExplorerBrowserNavigationOptions(pane)
            list.Columns.Add("Name", 260)
            list.Columns.Add("Type", 120)
            list.Columns.Add("Size", 100, HorizontalAlignment.Right)
            Controls.Add(list)
            Controls.Add(pane)
            AddHandler list.SelectedIndexChanged, AddressOf OnSelection
            AddHandler list.ItemActivate, AddressOf OnActivate
            AddHandler list.KeyDown, AddressOf OnKey
        End Sub

        ' All items of the current folder, in view order.
        Public ReadOnly Property Items As ShellObjectCollection
            Get
                Return itemsOfView
            End Get
        End Property

        ' The selected items; clearing this collection deselects them in the view.
        Public ReadOnly Property SelectedItems As ShellObjectCollection
            Get
                If selected Is Nothing Then
                    selected = New ShellObjectCollection(list.SelectedItems.Cast(Of ListViewItem)().Select(Function(r) CType(r.Tag, ShellObject)), Sub() list.SelectedItems.Clear())
                End If
                Return selected
            End Get
        End Property

        ' Lists the location (folders first, then files), then raises NavigationComplete and
        ' ViewEnumerationComplete.
        Public Sub Navigate(location As ShellObject)
            Dim folders As String() = {}
            If Directory.Exists(location.ParsingName) Then
                folders = {location.ParsingName}
            ElseIf location.ParsingName.EndsWith(".library-ms") AndAlso File.Exists(location.ParsingName) Then
                folders = ShellLibrary.FoldersOf(location.ParsingName)
            End If
            Dim found As New List(Of ShellObject)
            For Each folder In folders
                For Each entry In Directory.GetDirectories(folder).OrderBy(Function(p) p, StringComparer.CurrentCultureIgnoreCase).Concat(
                                  Directory.GetFiles(folder).OrderBy(Function(p) p, StringComparer.CurrentCultureIgnoreCase))
                    found.Add(New ShellObject(entry, Path.GetFileName(entry)))
                Next
            Next
            list.BeginUpdate()
            list.Items.Clear()
            For Each item In found
                Dim row = list.Items.Add(item.Name)
                row.Tag = item
                row.SubItems.Add(item.Properties.System.ItemTypeText.Value)
                row.SubItems.Add(If(File.Exists(item.ParsingName), (New FileInfo(item.ParsingName).Length + 1023) \ 1024 & " KB", ""))
            Next
            list.EndUpdate()
            itemsOfView = New ShellObjectCollection(found)
            selected = Nothing
            RaiseEvent NavigationComplete(Me, New NavigationCompleteEventArgs With {.NewLocation = location})
            RaiseEvent ViewEnumerationComplete(Me, EventArgs.Empty)
        End Sub

        Public Shadows Function Focus() As Boolean
            Return list.Focus()
        End Function

        Private Sub OnSelection(sender As Object, e As EventArgs)
            selected = Nothing
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            RaiseEvent ViewSelectedItemChanged(Me, EventArgs.Empty)
        End Sub

        ' Opening a folder or library navigates into it.
        Private Sub OnActivate(sender As Object, e As EventArgs)
            Dim item = CType(list.SelectedItems(0).Tag, ShellObject)
            If Directory.Exists(item.ParsingName) OrElse item.ParsingName.EndsWith(".library-ms") Then Navigate(item)
        End Sub

        Private Sub OnKey(sender As Object, e As KeyEventArgs)
            If e.Control AndAlso e.KeyCode = Keys.A Then
                list.BeginUpdate()
                For Each row As ListViewItem In list.Items
                    row.Selected = True
                Next
                list.EndUpdate()
            End If
        End Sub
    End Class

    Public Class ExplorerBrowserContentOptions
        Private ReadOnly list As ListView

        Friend Sub New(list As ListView)
            Me.list = list
        End Sub

        ' Thumbnail shows large icons here.
        Public WriteOnly Property ViewMode As ExplorerBrowserViewMode
            Set(value As ExplorerBrowserViewMode)
                list.View = {View.Details, View.LargeIcon, View.List, View.SmallIcon, View.LargeIcon, View.Tile}(value)
            End Set
        End Property
    End Class

    Public Class ExplorerBrowserNavigationOptions
        Public ReadOnly Property PaneVisibility As ExplorerBrowserPaneVisibility

        Friend Sub New(pane As Control)
            PaneVisibility = New ExplorerBrowserPaneVisibility(pane)
        End Sub
    End Class

    Public Class ExplorerBrowserPaneVisibility
        Private ReadOnly pane As Control

        Friend Sub New(pane As Control)
            Me.pane = pane
        End Sub

        ' Shows or hides the navigation pane.
        Public WriteOnly Property Navigation As PaneVisibilityState
            Set(value As PaneVisibilityState)
                pane.Visible = (value = PaneVisibilityState.Show)
            End Set
        End Property
    End Class

End Namespace
