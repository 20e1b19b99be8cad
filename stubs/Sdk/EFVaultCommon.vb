' Stand-in for the maker's library dordaTo.EF.Vault.Common: property checks over many files,
' file naming by a name schema, the list view of vault entities, the tab controls that host such
' lists, and the uses/where-used relations of a file or an item. Each control activates the
' plug-ins of its nested interface found in the plug-in folder.
Imports System.Text.RegularExpressions
Imports Autodesk.Connectivity.WebServices
Imports Autodesk.DataManagement.Client.Framework.Vault.Settings
Imports dordaTo.Vault.Common
Imports dordaTo.Vault.Common.Entitys
Imports dordaTo.Vault.Common.Enums

Namespace dordaTo.EF.Vault.Common
    Public Class Performance
        ''' <summary>The files keyed by their entity, with whether they pass; with passingOnly, just those that pass.</summary>
        Public Shared Function ValidatePropertyConditions(vaultUtils As VaultUtils, files As File(), lists As List(Of PropertyConditionList), passingOnly As Boolean) As Dictionary(Of VaultEntity, Boolean)
            Dim result As New Dictionary(Of VaultEntity, Boolean)
            For Each f In files
                Dim passes = vaultUtils.ValidatePropertyConditions(f, lists)
                If passes OrElse Not passingOnly Then result.Add(New VaultEntity(vaultUtils, f), passes)
            Next
            Return result
        End Function
    End Class

    Public Class Utils
        ''' <summary>
        ''' The schema with each {Property} filled from the entity, plus the source's extension,
        ''' under targetFolder when one is given. An empty schema keeps the source's name.
        ''' </summary>
        Public Shared Function GetFileNameByNameSchema(vaultUtils As VaultUtils, schema As String, sourcePath As String, ent As VaultEntity, targetFolder As String) As String
            Dim name = IO.Path.GetFileNameWithoutExtension(sourcePath)
            If Not String.IsNullOrEmpty(schema) Then name = Regex.Replace(schema, "\{([^}]+)\}", Function(m) vaultUtils.GetPropertyValue(ent.Ent, m.Groups(1).Value))
            name &= IO.Path.GetExtension(sourcePath)
            Return If(String.IsNullOrEmpty(targetFolder), name, IO.Path.Combine(targetFolder, name))
        End Function

        Public Shared Function GetPrefixSuffix(filePath As String, namer As dordaTo.Vault.Common.Settings.SD.SDNamer) As String
            Return IO.Path.Combine(IO.Path.GetDirectoryName(filePath), namer.Prefix & IO.Path.GetFileNameWithoutExtension(filePath) & namer.Suffix & IO.Path.GetExtension(filePath))
        End Function

        ''' <summary>Keeps the first file of each id.</summary>
        Public Shared Sub RemoveDuplicates(ByRef fls As List(Of File))
            Dim seen As New HashSet(Of Long)
            fls.RemoveAll(Function(f) Not seen.Add(f.Id))
        End Sub
    End Class

    ''' <summary>A list of vault entities, one row each tagged with its VaultEntity, with a context menu.</summary>
    Public Class ListView
        Inherits System.Windows.Forms.ListView

        Private ReadOnly vaultUtils As VaultUtils
        Private ReadOnly propertyColumns As List(Of Column)

        Public Sub New(vaultUtils As VaultUtils, columns As List(Of Column), entityType As VaultEntityType, maxWidth As Integer, defaultExtension As dordaTo.Common.Settings.Extension, separator As String, multiSelect As Boolean)
            Me.vaultUtils = vaultUtils
            propertyColumns = columns
            View = View.Details
            FullRowSelect = True
            Me.MultiSelect = multiSelect
            ContextMenuStrip = MainMenu
            For Each c In columns
                Me.Columns.Add(c.Name, Math.Min(c.Width, maxWidth))
            Next
        End Sub

        Public ReadOnly Property MainMenu As New ContextMenuStrip

        Public ReadOnly Property NothingSelected As Boolean
            Get
                Return SelectedItems.Count = 0
            End Get
        End Property

        Public Sub AddItems(ents As Object())
            For Each e In ents
                Items.Add(New ListViewItem(propertyColumns.Select(Function(c) vaultUtils.GetPropertyValue(e, c.Name)).ToArray) With {.Tag = New VaultEntity(vaultUtils, e)})
            Next
        End Sub
    End Class

    Public Class TabPage
        Inherits System.Windows.Forms.TabPage

        Public Sub New(text As String, listView As ListView)
            MyBase.New(text)
            Name = text
            Me.ListView = listView
            listView.Dock = DockStyle.Fill
            Controls.Add(listView)
        End Sub

        Public ReadOnly Property ListView As ListView
    End Class

    Public Class TabControl
        Inherits System.Windows.Forms.TabControl

        Public Interface IiToolsVaultExplorerTabControlListViewPlugIn
            Sub Activate(ByRef TabCtrl As TabControl)
            Sub DeActivate()
        End Interface

        Public Sub New(plugInDllLocalPath As String, plugInConfigFileCentralPath As String, ParamArray pages As TabPage())
            Me.PlugInConfigFileCentralPath = plugInConfigFileCentralPath
            TabPages.AddRange(pages)
            dordaTo.Common.PlugInManager.ActivatePlugIns(plugInDllLocalPath, GetType(IiToolsVaultExplorerTabControlListViewPlugIn), Me)
        End Sub

        Public ReadOnly Property PlugInConfigFileCentralPath As String
    End Class

    Public Class FileRelations
        Public Interface IiToolsVaultExplorerFileRelationsPlugIn
            Sub Activate(ByRef _FR As FileRelations)
            Sub DeActivate()
        End Interface

        Public Enum UsesWhereUsed
            Uses
            WhereUsed
        End Enum

        Public Event OnUWUViewCreate(ByRef _tv As TreeView, ByVal UseWhereUsed As UsesWhereUsed)

        Private ReadOnly vaultUtils As dordaTo.Vault.Common.VaultUtils
        ''' <summary>The file and the files it uses, recursively.</summary>
        Private ReadOnly dependencies As New List(Of File)
        ''' <summary>The files of other masters that use one of the dependencies.</summary>
        Private ReadOnly relateds As New List(Of File)

        ''' <summary>With tree views given, fills them, activates the plug-ins and raises OnUWUViewCreate for each.</summary>
        Public Sub New(vaultUtils As dordaTo.Vault.Common.VaultUtils, file As File, versionGathering As VersionGatheringOption, plugInDllLocalPath As String, usesView As TreeView, whereUsedView As TreeView)
            Me.vaultUtils = vaultUtils
            AddUses(file)
            For Each parent In dependencies.SelectMany(Function(d) vaultUtils.Data.ParentsOf(d, "Dependency"))
                If Not dependencies.Concat(relateds).Any(Function(f) f.MasterId = parent.MasterId) Then relateds.Add(parent)
            Next
            If usesView Is Nothing Then Exit Sub
            FillTree(vaultUtils, usesView, dependencies)
            FillTree(vaultUtils, whereUsedView, relateds)
            dordaTo.Common.PlugInManager.ActivatePlugIns(plugInDllLocalPath, GetType(IiToolsVaultExplorerFileRelationsPlugIn), Me)
            RaiseEvent OnUWUViewCreate(usesView, UsesWhereUsed.Uses)
            RaiseEvent OnUWUViewCreate(whereUsedView, UsesWhereUsed.WhereUsed)
        End Sub

        Private Sub AddUses(file As File)
            If dependencies.Any(Function(f) f.Id = file.Id) Then Exit Sub
            dependencies.Add(file)
            vaultUtils.Data.AssocsOf({file}, "Dependency", True).ForEach(Sub(a) AddUses(a.CldFile))
        End Sub

        ''' <summary>Shows the entities in the tree, each node tagged with its entity, on a context menu.</summary>
        Friend Shared Sub FillTree(vaultUtils As dordaTo.Vault.Common.VaultUtils, tv As TreeView, ents As IEnumerable(Of Object))
            tv.Nodes.Clear()
            For Each e In ents
                tv.Nodes.Add(New TreeNode(New VaultEntity(vaultUtils, e).VaultFullName) With {.Tag = e})
            Next
            If tv.ContextMenuStrip Is Nothing Then tv.ContextMenuStrip = New ContextMenuStrip
        End Sub

        Public Function DependenciesDesignVizualizations(activeOnly As Boolean) As List(Of FileAssoc)
            Return vaultUtils.Data.AssocsOf(dependencies, "DesignVisualization", activeOnly)
        End Function

        Public Function RelatedsDesignVizualizations(activeOnly As Boolean) As List(Of FileAssoc)
            Return vaultUtils.Data.AssocsOf(relateds, "DesignVisualization", activeOnly)
        End Function

        Public ReadOnly Property DependenciesAttachments As List(Of File)
            Get
                Return vaultUtils.GetAttachements(dependencies.ToArray, True)
            End Get
        End Property

        Public ReadOnly Property RelatedsAttachments As List(Of File)
            Get
                Return vaultUtils.GetAttachements(relateds.ToArray, True)
            End Get
        End Property
    End Class

    Public Class ItemRelations
        Public Interface IiToolsVaultExplorerItemRelationsPlugIn
            Sub Activate(ByRef _IR As ItemRelations)
            Sub DeActivate()
        End Interface

        Public Enum UsesWhereUsed
            Uses
            WhereUsed
        End Enum

        Public Event OnUWUViewCreate(ByRef _tv As TreeView, ByVal UseWhereUsed As UsesWhereUsed)

        ''' <summary>Shows the item's BOM children and BOM parents in the trees, then activates the plug-ins.</summary>
        Public Sub New(vaultUtils As dordaTo.Vault.Common.VaultUtils, item As Item, plugInDllLocalPath As String, usesView As TreeView, whereUsedView As TreeView)
            Dim data = vaultUtils.Data
            Dim items = vaultUtils.Connection.WebServiceManager.ItemService
            FileRelations.FillTree(vaultUtils, usesView, items.GetItemsByIds(data.ItemBoms({item.Id}, False).Select(Function(b) b.CldItemID).ToArray))
            FileRelations.FillTree(vaultUtils, whereUsedView, items.GetItemsByIds(data.Boms.Where(Function(b) b.CldItemID = item.Id).Select(Function(b) b.ParItemID).ToArray))
            dordaTo.Common.PlugInManager.ActivatePlugIns(plugInDllLocalPath, GetType(IiToolsVaultExplorerItemRelationsPlugIn), Me)
            RaiseEvent OnUWUViewCreate(usesView, UsesWhereUsed.Uses)
            RaiseEvent OnUWUViewCreate(whereUsedView, UsesWhereUsed.WhereUsed)
        End Sub
    End Class
End Namespace

Namespace dordaTo.EF.Vault.Common.Misc
    Public Class TabPage
        Inherits System.Windows.Forms.TabPage

        Public Sub New(text As String, entityType As VaultEntityType, listView As Common.ListView)
            MyBase.New(text)
            Name = text
            Me.EntityType = entityType
            Me.ListView = listView
            listView.Dock = DockStyle.Fill
            Controls.Add(listView)
        End Sub

        Public ReadOnly Property EntityType As VaultEntityType
        Public ReadOnly Property ListView As Common.ListView
    End Class

    Public Class TabControl
        Inherits System.Windows.Forms.TabControl

        Public Interface IiToolsVaultEFTabControlListViewPlugIn
            Sub Activate(ByRef TabCtrl As TabControl)
            Sub DeActivate()
        End Interface

        Public Sub New(plugInDllLocalPath As String, plugInConfigFileCentralPath As String, ParamArray pages As TabPage())
            Me.PlugInConfigFileCentralPath = plugInConfigFileCentralPath
            TabPages.AddRange(pages)
            dordaTo.Common.PlugInManager.ActivatePlugIns(plugInDllLocalPath, GetType(IiToolsVaultEFTabControlListViewPlugIn), Me)
        End Sub

        Public ReadOnly Property PlugInConfigFileCentralPath As String
    End Class
End Namespace
