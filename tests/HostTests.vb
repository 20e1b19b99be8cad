Imports Autodesk.Connectivity.Explorer.Extensibility
Imports Autodesk.DataManagement.Client.Framework.Vault.Settings
Imports dordaTo.EF.Vault.Common
Imports dordaTo.Vault.Common
Imports dordaTo.Vault.Common.Entitys
Imports dordaTo.Vault.Common.Enums

''' <summary>What the plug-in registers with its host and with the EF views, and its sub plug-ins.</summary>
Public Class HostTests
    ''' <summary>
    ''' Builds settings that hold the given collectors, with the detail tab enabled for files and
    ''' items and a single Name column.
    ''' </summary>
    Private Shared Function Settings(ParamArray collectors As SDCollector()) As Settings
        Dim s As New Settings
        s.SDCollectors.AddRange(collectors)
        s.SDTab.EnableTabForEntitys.AddRange({VaultEntityType.File, VaultEntityType.Item})
        s.SDTab.Columns.Add(New Column With {.Name = "Name"})
        Return s
    End Function

    ''' <summary>
    ''' Loading the plug-ins runs the plug-in's activation, which fills the loader's Sites and Tabs.
    ''' </summary>
    Private Shared Function Started(settings As Settings) As dordaTo.Vault.Explorer.Loader
        Dim loader = TestHost.NewLoader(settings:=settings)
        loader.LoadPlugIns()
        Return loader
    End Function

    ''' <summary>
    ''' Wraps the entities in an EF list view with one Name column, ready to be placed on a tab
    ''' page.
    ''' </summary>
    Private Shared Function NewList(loader As dordaTo.Vault.Explorer.Loader, ParamArray ents As Object()) As dordaTo.EF.Vault.Common.ListView
        Dim list As New dordaTo.EF.Vault.Common.ListView(loader.VaultUtils, New List(Of Column) From {New Column With {.Name = "Name"}}, VaultEntityType.File, 500, Nothing, ";", True)
        list.AddItems(ents)
        Return list
    End Function

    Private Shared Function MenuNames(menu As ContextMenuStrip) As String()
        ' Single makes the helper fail when the Secondary Documents menu is absent or appears
        ' twice.
        Return menu.Items.OfType(Of ToolStripMenuItem).Single(Function(m) m.Text = "Secondary Documents").DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray
    End Function

    Private Shared Function Click(menu As ContextMenuStrip, command As String) As String()
        ' The clipboard is cleared and the click runs inside an Answers scope, so only this
        ' command's files are returned.
        Clipboard.Clear()
        Using New Answers
            menu.Items.OfType(Of ToolStripMenuItem).Single(Function(m) m.Text = "Secondary Documents").DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = command).PerformClick()
        End Using
        Return TestHost.ClipboardNames
    End Function

    <Test>
    Public Sub Activate_RegistersASiteForEachTypeWithItsCollectorsAndTheTabs()
        ' There is one site per entity type, in the order File, Item, Folder. A collector with no
        ' type is listed on every site, Folder included, while a typed collector appears only on
        ' its own site. Within a site the collectors keep their order in the settings, hence Files
        ' before All and All before Items.
        Dim loader = Started(Settings(TestHost.Collector("Files", VaultEntityType.File), TestHost.Collector("All"), TestHost.Collector("Items", VaultEntityType.Item)))
        Assert.That(loader.Sites.Select(Function(s) s.Location.EntityClassId & ":" & String.Join(",", s.CommandItems.Select(Function(c) c.Label))),
                    [Is].EqualTo({"File:Files,All", "Item:All,Items", "Folder:All"}))
        Assert.That(loader.Sites.All(Function(s) s.Label = "Secondary Documents"))
        ' Tabs follow EnableTabForEntitys, so there is none for folders.
        Assert.That(loader.Tabs.Select(Function(t) t.SelectionType), [Is].EqualTo({SelectionTypeId.File, SelectionTypeId.Item}))
        Assert.That(loader.Tabs.All(Function(t) t.Label = "Secondary Documents" AndAlso t.ControlType Is GetType(SecDocTab)))
    End Sub

    <Test>
    Public Sub Activate_MissingDependencyOrSettingsShowsTheErrorAndRegistersNothing()
        Dim noITextSharp = TestHost.NewFolder
        ' The new folder gets the plug-in and the PDF library but not itextsharp.dll, so the first
        ' loader's activation must stop on the missing dependency.
        For Each dll In {"dordaTo.Vault.Explorer.PlugIn.SecDocManager.dll", "dordaTo.PDF.Common.dll"}
            IO.File.Copy(Path.Combine(TestHost.PlugInFolder, dll), Path.Combine(noITextSharp, dll))
        Next
        ' The second loader gets no settings, so its error message names the configuration file.
        Dim loaders = {TestHost.NewLoader(noITextSharp, Settings(TestHost.Collector("All"))), TestHost.NewLoader()}
        Using answers As New Answers
            loaders(0).LoadPlugIns()
            loaders(1).LoadPlugIns()
            ' The loaders run one after another, so the first message is the missing DLL and the
            ' second the settings.
            Assert.That(answers.Shown(0), Does.Contain("SecDocManager dependency file missing: ""itextsharp.dll"""))
            Assert.That(answers.Shown(1), Does.Contain(TestHost.ConfigName))
        End Using
        ' A failed activation must leave neither loader with sites or tabs.
        Assert.That(loaders.SelectMany(Function(l) l.Sites), [Is].Empty)
        Assert.That(loaders.SelectMany(Function(l) l.Tabs), [Is].Empty)
    End Sub

    <Test>
    Public Sub Tab_ListsTheSecondaryDocumentsOfTheSelectedFileOrItem()
        Dim s = Settings()
        ' Only pdf documents pass the tab's condition.
        s.SDTab.SDPropertyConditionLists = TestHost.Conditions("File Extension", "pdf")
        Dim loader = Started(s)
        ' The tab control is made from its type with no arguments and then fed selections through
        ' the registered tab.
        Dim tab = CType(Activator.CreateInstance(loader.Tabs(0).ControlType), SecDocTab)
        Dim rows = Function() tab.ListView.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray
        loader.Tabs(0).ChangeSelection(TestHost.FileSel(100, "Frame.iam"), tab)
        Assert.That(rows(), [Is].EqualTo({"Frame.pdf"}))
        ' Main.Settings is shared, so the change reaches the tab already created. With all
        ' versions shown, each version's visualization is listed, hence Frame.pdf twice.
        Main.Settings.SDTab.ShowAllVersions = True
        loader.Tabs(0).ChangeSelection(TestHost.FileSel(100, "Frame.iam"), tab)
        Assert.That(rows(), [Is].EqualTo({"Frame.pdf", "Frame.pdf"}))
        ' Tabs(1) is the item tab, since tabs are registered in the order File, Item.
        loader.Tabs(1).ChangeSelection(New Selection(1002, SelectionTypeId.Item, "BR-200"), tab)
        Assert.That(rows(), [Is].EqualTo({"Bracket.pdf"}))
    End Sub

    <Test>
    Public Sub ListViewMenus_FilePagesOfferAllItemPagesItemCollectors()
        Dim loader = Started(Settings(TestHost.Collector("All"), TestHost.Collector("Files", VaultEntityType.File)))
        Dim docs = loader.VaultUtils.Connection.WebServiceManager.DocumentService
        Dim efFiles = NewList(loader, docs.GetLatestFilesByMasterIds({100}))
        Dim miscFiles = NewList(loader, docs.GetLatestFilesByMasterIds({110}))
        Dim miscItems = NewList(loader, loader.VaultUtils.Connection.WebServiceManager.ItemService.GetItemsByIds({1001}))
        Dim ef As New TabControl(TestHost.PlugInFolder, loader.PlugInConfigFileCentralPath, New TabPage("Files", efFiles))
        Dim misc As New Misc.TabControl(TestHost.PlugInFolder, loader.PlugInConfigFileCentralPath,
                                        New Misc.TabPage("Files", VaultEntityType.File, miscFiles), New Misc.TabPage("Items", VaultEntityType.Item, miscItems))
        ' File lists offer both collectors on both tab controls, while the item list offers only
        ' the untyped one.
        Assert.That(MenuNames(efFiles.MainMenu), [Is].EqualTo({"All", "Files"}))
        Assert.That(MenuNames(miscFiles.MainMenu), [Is].EqualTo({"All", "Files"}))
        Assert.That(MenuNames(miscItems.MainMenu), [Is].EqualTo({"All"}))
        ' The controls are placed on a shown form before items are selected and commands are
        ' clicked.
        Dim host As New Form
        host.Controls.AddRange({ef, misc})
        host.Show()
        efFiles.Items(0).Selected = True
        miscFiles.Items(0).Selected = True
        Assert.That(Click(efFiles.MainMenu, "Files"), [Is].EqualTo({"Frame.pdf"}))
        Assert.That(Click(miscFiles.MainMenu, "All"), [Is].EqualTo({"Bracket.pdf"}))
        ' The Items page has to be the selected page before its list's command is clicked.
        misc.SelectedIndex = 1
        miscItems.Items(0).Selected = True
        Assert.That(Click(miscItems.MainMenu, "All"), [Is].EqualTo({"Frame.pdf"}))
        ' Each version's content is stored under its id, so moving file 132 away makes a download
        ' fail. DropDownItems(1) is the Files command, the second entry as checked above.
        Dim content = Path.Combine(TestHost.PlugInFolder, "SampleVault", "content", "132")
        IO.File.Move(content, content & ".moved")
        Try
            Using answers As New Answers
                efFiles.MainMenu.Items.OfType(Of ToolStripMenuItem).Single(Function(m) m.Text = "Secondary Documents").DropDownItems(1).PerformClick()
                ' Exactly one message is expected, and it reports the failed download.
                Assert.That(answers.Shown.Single, Does.EndWith(": Some or all files failed download"))
            End Using
        Finally
            ' The content is put back even when an assertion fails, so later tests find the sample
            ' vault whole.
            IO.File.Move(content & ".moved", content)
        End Try
        host.Close()
    End Sub

    <Test>
    Public Sub RelationTreeMenus_CollectForTheSelectedNode()
        Dim loader = Started(Settings(TestHost.Collector("All"), TestHost.Collector("Files", VaultEntityType.File)))
        Dim uses As New TreeView, whereUsed As New TreeView, itemUses As New TreeView, itemWhereUsed As New TreeView
        Dim frame = loader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLatestFileByMasterId(100)
        ' The relation objects fill the given tree views and attach the context menus checked
        ' below.
        Dim relations As New FileRelations(loader.VaultUtils, frame, VersionGatheringOption.Actual, TestHost.PlugInFolder, uses, whereUsed)
        Dim item = loader.VaultUtils.Connection.WebServiceManager.ItemService.GetItemsByIds({1001})(0)
        Dim itemRelations As New ItemRelations(loader.VaultUtils, item, TestHost.PlugInFolder, itemUses, itemWhereUsed)
        Assert.That(MenuNames(uses.ContextMenuStrip), [Is].EqualTo({"All", "Files"}))
        Assert.That(MenuNames(itemUses.ContextMenuStrip), [Is].EqualTo({"All"}))
        ' Each tree needs a selected node, since the commands collect for that node.
        uses.SelectedNode = uses.Nodes(1)
        whereUsed.SelectedNode = whereUsed.Nodes(0)
        itemUses.SelectedNode = itemUses.Nodes(0)
        Assert.That(Click(uses.ContextMenuStrip, "Files"), [Is].EqualTo({"Bracket.pdf"}))
        Assert.That(Click(whereUsed.ContextMenuStrip, "All"), [Is].EqualTo({"Frame-Drawing.pdf"}))
        Assert.That(Click(itemUses.ContextMenuStrip, "All"), [Is].EqualTo({"Bracket.pdf"}))
    End Sub

    <Test>
    Public Sub SubPlugIn_SeesEachStepOfOneCollect()
        Dim loader = Started(Settings(TestHost.Collector("All")))
        RecordingPlugIn.Seen.Clear()
        Using New Answers
            TestHost.Run(loader, "All", TestHost.FileSel(100, "Frame.iam"))
        End Using
        ' One collect shows up in order: Pre with the selected entities' vault paths, Before with
        ' the number of files found, After with the names of the downloaded files, then Post.
        Assert.That(RecordingPlugIn.Seen, [Is].EqualTo({"Pre $/Designs/Frame.iam", "Before 1", "After Frame.pdf", "Post"}))
    End Sub
End Class

''' <summary>A sub plug-in found in the plug-in folder: records the events of the Main it is activated with.</summary>
Public Class RecordingPlugIn
    Implements Main.IiToolsVaultExplorerSecDocManagerPlugIn

    ''' <summary>
    ''' Shared so the test can read what the instance created by the plug-in loader recorded; the
    ''' test clears it before its run.
    ''' </summary>
    Public Shared ReadOnly Seen As New List(Of String)

    Public Sub Activate(_SDMngr As Main) Implements Main.IiToolsVaultExplorerSecDocManagerPlugIn.Activate
        AddHandler _SDMngr.OnSecDocCollectPre, Sub(ByRef sd As SDCollector, ByRef ents As VaultEntity()) Seen.Add("Pre " & String.Join(",", ents.Select(Function(e) e.VaultFullName)))
        ' Before the download phys is Nothing and only the file count is recorded; after it, the
        ' file names of the downloaded paths are recorded.
        AddHandler _SDMngr.OnSecDocCollect, Sub(ByRef sd As SDCollector, ByRef files As List(Of Autodesk.Connectivity.WebServices.File), ByRef phys As List(Of String), beforeOrAfter As dordaTo.Common.Enums.BeforeOrAfter) Seen.Add(beforeOrAfter.ToString & " " & If(phys Is Nothing, files.Count.ToString, String.Join(",", phys.Select(Function(p) Path.GetFileName(p)))))
        AddHandler _SDMngr.OnSecDocCollectPost, Sub(ByRef sd As SDCollector, ByRef ents As VaultEntity()) Seen.Add("Post")
    End Sub

    Public Sub DeActivate() Implements Main.IiToolsVaultExplorerSecDocManagerPlugIn.DeActivate
    End Sub
End Class
