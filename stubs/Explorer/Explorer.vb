' The host example: a small explorer window standing in for the PDM explorer that hosts the
' plug-in. It opens a vault folder (the sample vault by default, or the folder named on the
' command line), loads the plug-ins of its own folder through the Loader, offers the registered
' sites' commands on right-click, and shows the registered tabs beside the uses/where-used trees
' and the EF list views in its detail pane.
Imports Autodesk.Connectivity.Explorer.Extensibility
Imports Autodesk.Connectivity.WebServices
Imports Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections
Imports Autodesk.DataManagement.Client.Framework.Vault.Settings
Imports dordaTo.EF.Vault.Common
Imports dordaTo.Vault.Common
Imports dordaTo.Vault.Common.Entitys
Imports dordaTo.Vault.Common.Enums
Imports dordaTo.Vault.Explorer

Public Class ExplorerForm
    Inherits Form

    Private ReadOnly loader As Loader
    Private ReadOnly docs As DocumentService
    Private ReadOnly folders As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
    Private ReadOnly files As dordaTo.EF.Vault.Common.ListView
    Private ReadOnly items As dordaTo.EF.Vault.Common.ListView
    Private ReadOnly details As New System.Windows.Forms.TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly tabControls As New Dictionary(Of DetailPaneTab, Control)

    <STAThread>
    Public Shared Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim localConfig = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SecDocManager")
        IO.Directory.CreateDirectory(localConfig)
        Dim vault = If(args.Any, args(0), IO.Path.Combine(folder, "SampleVault"))
        Dim loader As New Loader(New VaultUtils(New Connection(vault, Environment.UserName)), folder, folder, localConfig)
        Dim form As New ExplorerForm(loader)
        loader.LoadPlugIns()
        Application.Run(form)
    End Sub

    Public Sub New(loader As Loader)
        Me.loader = loader
        docs = loader.VaultUtils.Connection.WebServiceManager.DocumentService
        Text = "Vault Explorer"
        Size = New Size(1000, 700)
        Dim columns = {"Name", "Part Number", "Revision", "Title", "Number"}.Select(Function(c) New Column With {.Name = c, .Width = 120}).ToList
        Dim allItems = loader.VaultUtils.Connection.WebServiceManager.ItemService.GetAllItems
        Dim allFolders = Me.AllFolders
        Dim latest = docs.GetLatestFilesByFolderIds(allFolders.Select(Function(f) f.Id).ToArray, False).SelectMany(Function(fa) fa.Files).ToArray
        files = NewList(columns, VaultEntityType.File, {})
        items = NewList(columns, VaultEntityType.Item, allItems)

        Dim browse As New System.Windows.Forms.TabControl With {.Dock = DockStyle.Fill}
        browse.TabPages.Add(HostPage("Files", files))
        browse.TabPages.Add(HostPage("Items", items))
        ' The EF views are made once the window is shown, when the plug-ins' menus on them lay out.
        AddHandler Shown,
            Sub()
                browse.TabPages.Add(HostPage("File lists", New dordaTo.EF.Vault.Common.TabControl(loader.PlugInDllLocalPath, loader.PlugInConfigFileCentralPath,
                    New dordaTo.EF.Vault.Common.TabPage("Vault files", NewList(columns, VaultEntityType.File, latest)))))
                browse.TabPages.Add(HostPage("Entity lists", New dordaTo.EF.Vault.Common.Misc.TabControl(loader.PlugInDllLocalPath, loader.PlugInConfigFileCentralPath,
                    New dordaTo.EF.Vault.Common.Misc.TabPage("Files", VaultEntityType.File, NewList(columns, VaultEntityType.File, latest)),
                    New dordaTo.EF.Vault.Common.Misc.TabPage("Items", VaultEntityType.Item, NewList(columns, VaultEntityType.Item, allItems)))))
            End Sub

        Dim right As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        right.Panel1.Controls.Add(browse)
        right.Panel2.Controls.Add(details)
        Dim main As New SplitContainer With {.Dock = DockStyle.Fill}
        main.Panel1.Controls.Add(folders)
        main.Panel2.Controls.Add(right)
        Controls.Add(main)
        main.SplitterDistance = 220
        right.SplitterDistance = 300

        For Each f In allFolders
            Dim parent = FindNode(folders.Nodes, f.ParId)
            Dim node As New TreeNode(f.FullName) With {.Tag = f}
            If parent Is Nothing Then folders.Nodes.Add(node) Else parent.Nodes.Add(node)
        Next
        folders.ExpandAll()
        ' Selecting a folder here only refills the file list and shows no detail tabs, unlike
        ' Vault Explorer, which shows the tabs registered for folders when a folder is selected.
        AddHandler folders.AfterSelect, Sub() ShowFolder(CType(folders.SelectedNode.Tag, Folder))
        AddHandler folders.NodeMouseClick,
            Sub(s, e)
                If e.Button <> MouseButtons.Right Then Exit Sub
                folders.SelectedNode = e.Node
                Dim menu As New ContextMenuStrip
                FillMenu(menu, {New Selection(CType(e.Node.Tag, Folder).Id, SelectionTypeId.Folder, e.Node.Text.Split("/"c).Last)})
                menu.Show(folders, e.Location)
            End Sub
        AddHandler files.SelectedIndexChanged, Sub() SelectionChanged(files)
        AddHandler items.SelectedIndexChanged, Sub() SelectionChanged(items)
    End Sub

    Private Function AllFolders() As List(Of Folder)
        Dim root = docs.GetFolderRoot
        Dim all As New List(Of Folder) From {root}
        all.AddRange(docs.GetFoldersByParentIds({root.Id}, True)(0).Folders)
        Return all
    End Function

    Private Shared Function FindNode(nodes As TreeNodeCollection, folderId As Long) As TreeNode
        For Each n As TreeNode In nodes
            If CType(n.Tag, Folder).Id = folderId Then Return n
            Dim found = FindNode(n.Nodes, folderId)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Function NewList(columns As List(Of Column), type As VaultEntityType, ents As Object()) As dordaTo.EF.Vault.Common.ListView
        Dim list As New dordaTo.EF.Vault.Common.ListView(loader.VaultUtils, columns, type, 500, New dordaTo.Common.Settings.Extension With {.Extension = "dwf"}, ";", True)
        list.AddItems(ents)
        Return list
    End Function

    Private Function HostPage(text As String, content As Control) As System.Windows.Forms.TabPage
        Dim page As New System.Windows.Forms.TabPage(text)
        content.Dock = DockStyle.Fill
        page.Controls.Add(content)
        Return page
    End Function

    Private Sub ShowFolder(folder As Folder)
        files.Items.Clear()
        files.AddItems(docs.GetLatestFilesByFolderIds({folder.Id}, False)(0).Files)
    End Sub

    ''' <summary>The host's selection of a row: a file by its master id, an item or a folder by its id.</summary>
    Private Shared Function ToSelection(row As ListViewItem) As ISelection
        Dim ent = CType(row.Tag, VaultEntity).Ent
        If TypeOf ent Is File Then Return New Selection(ent.MasterId, SelectionTypeId.File, ent.Name)
        Return New Selection(ent.Id, SelectionTypeId.Item, CType(row.Tag, VaultEntity).VaultFullName)
    End Function

    ''' <summary>Fills the menu with the commands of the sites registered for the selection's entity type, each run on the selection.</summary>
    Private Sub FillMenu(menu As ContextMenuStrip, selection As ISelection())
        menu.Items.Clear()
        ' Sites are matched by their location only, and each command's NavigationTypes is never
        ' read, so every command of a matching site is offered; Vault Explorer also uses
        ' NavigationTypes to decide which selections a command applies to.
        For Each cmdSite In loader.Sites.Where(Function(s) s.Location.EntityClassId = selection(0).TypeId.ToString)
            Dim siteItem As New ToolStripMenuItem(cmdSite.Label)
            For Each cmd In cmdSite.CommandItems
                Dim command = cmd
                siteItem.DropDownItems.Add(New ToolStripMenuItem(cmd.Label, cmd.Image, Sub() command.Run(selection)) With {
                    .Enabled = cmd.MultiSelectEnabled OrElse selection.Length = 1, .ToolTipText = cmd.Hint})
            Next
            menu.Items.Add(siteItem)
        Next
    End Sub

    Private Sub SelectionChanged(list As dordaTo.EF.Vault.Common.ListView)
        If list.NothingSelected Then Exit Sub
        Dim selection = list.SelectedItems.Cast(Of ListViewItem).Select(AddressOf ToSelection).ToArray
        FillMenu(list.MainMenu, selection)
        ShowDetails(selection(0), CType(list.SelectedItems(0).Tag, VaultEntity).Ent)
    End Sub

    ''' <summary>Shows the tabs registered for the selection's type, each told of the selection, and its uses/where-used trees.</summary>
    Private Sub ShowDetails(selection As ISelection, ent As Object)
        details.TabPages.Clear()
        For Each paneTab In loader.Tabs.Where(Function(t) t.SelectionType = selection.TypeId)
            If Not tabControls.ContainsKey(paneTab) Then tabControls(paneTab) = CType(Activator.CreateInstance(paneTab.ControlType), Control)
            details.TabPages.Add(HostPage(paneTab.Label, tabControls(paneTab)))
            paneTab.ChangeSelection(selection, tabControls(paneTab))
        Next
        Dim uses As New TreeView With {.Dock = DockStyle.Fill}
        Dim whereUsed As New TreeView With {.Dock = DockStyle.Fill}
        If TypeOf ent Is File Then
            Dim relations As New FileRelations(loader.VaultUtils, ent, VersionGatheringOption.Actual, loader.PlugInDllLocalPath, uses, whereUsed)
        Else
            Dim relations As New ItemRelations(loader.VaultUtils, ent, loader.PlugInDllLocalPath, uses, whereUsed)
        End If
        details.TabPages.Add(HostPage("Uses", uses))
        details.TabPages.Add(HostPage("Where used", whereUsed))
    End Sub
End Class
