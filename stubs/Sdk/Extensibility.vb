' Stand-in for the explorer host's extensibility SDK: the command sites, commands, selections
' and detail tabs that a plug-in hands to the host, with the entry points the host example
' uses to raise a command or a tab's selection change.
Namespace Autodesk.Connectivity.Explorer.Extensibility

    ''' <summary>
    ''' Only None, File, Folder and Item exist in this stub; the Vault SDK's selection types also
    ''' cover other kinds, such as change orders and file versions.
    ''' </summary>
    Public Enum SelectionTypeId
        None = 0
        File = 1
        Folder = 2
        Item = 3
    End Enum

    Public Enum PaintStyle
        Text = 0
        Glyph = 1
        TextAndGlyph = 2
    End Enum

    Public Interface ISelection
        ReadOnly Property Id As Long
        ReadOnly Property TypeId As SelectionTypeId
        ReadOnly Property Label As String
    End Interface

    ''' <summary>A selected row of the host: a file's master id, an item's or a folder's id.</summary>
    Public Class Selection
        Implements ISelection

        Public Sub New(id As Long, typeId As SelectionTypeId, label As String)
            Me.Id = id
            Me.TypeId = typeId
            Me.Label = label
        End Sub

        Public ReadOnly Property Id As Long Implements ISelection.Id
        Public ReadOnly Property TypeId As SelectionTypeId Implements ISelection.TypeId
        Public ReadOnly Property Label As String Implements ISelection.Label
    End Class

    ''' <summary>
    ''' Only three context-menu locations exist here, while the Vault SDK also offers other
    ''' locations, such as the tools menu.
    ''' </summary>
    Public Class CommandSiteLocation
        Public Shared ReadOnly FileContextMenu As New CommandSiteLocation("File")
        Public Shared ReadOnly ItemContextMenu As New CommandSiteLocation("Item")
        Public Shared ReadOnly FolderContextMenu As New CommandSiteLocation("Folder")

        Private Sub New(entityClassId As String)
            Me.EntityClassId = entityClassId
        End Sub

        Public ReadOnly Property EntityClassId As String
    End Class

    Public Class CommandSite
        ''' <summary>
        ''' The id argument is dropped here, whereas the Vault SDK class keeps it as the site's Id.
        ''' </summary>
        Public Sub New(id As String, label As String)
            Me.Label = label
        End Sub

        Public ReadOnly Property Label As String
        Public Property Location As CommandSiteLocation
        Public ReadOnly Property CommandItems As New List(Of CommandItem)

        Public Sub AddCommand(item As CommandItem)
            CommandItems.Add(item)
        End Sub
    End Class

    Public Class CommandContext
        Public Sub New(selection As IEnumerable(Of ISelection))
            CurrentSelectionSet = selection
        End Sub

        Public ReadOnly Property CurrentSelectionSet As IEnumerable(Of ISelection)
    End Class

    Public Class CommandItemEventArgs
        Inherits EventArgs

        Public Sub New(context As CommandContext)
            Me.Context = context
        End Sub

        Public ReadOnly Property Context As CommandContext
    End Class

    Public Class CommandItem
        ''' <summary>
        ''' As with CommandSite, the id argument is dropped, unlike the Vault SDK class, which keeps
        ''' it as the command's Id.
        ''' </summary>
        Public Sub New(id As String, label As String)
            Me.Label = label
        End Sub

        Public ReadOnly Property Label As String
        Public Property Description As String
        Public Property Hint As String
        Public Property Image As Image
        Public Property MultiSelectEnabled As Boolean
        Public Property NavigationTypes As SelectionTypeId()
        Public Property ToolbarPaintStyle As PaintStyle

        Public Event Execute As EventHandler(Of CommandItemEventArgs)

        ''' <summary>Host side: runs the command on the given selection.</summary>
        Public Sub Run(selection As IEnumerable(Of ISelection))
            RaiseEvent Execute(Me, New CommandItemEventArgs(New CommandContext(selection)))
        End Sub
    End Class

    Public Class SelectionChangedContext
        Public Sub New(selectedObject As ISelection, userControl As Control)
            Me.SelectedObject = selectedObject
            Me.UserControl = userControl
        End Sub

        Public ReadOnly Property SelectedObject As ISelection
        Public ReadOnly Property UserControl As Control
    End Class

    Public Class SelectionChangedEventArgs
        Inherits EventArgs

        Public Sub New(context As SelectionChangedContext)
            Me.Context = context
        End Sub

        Public ReadOnly Property Context As SelectionChangedContext
    End Class

    Public Class DetailPaneTab
        Public Sub New(id As String, label As String, selectionType As SelectionTypeId, controlType As Type)
            Me.Label = label
            Me.SelectionType = selectionType
            Me.ControlType = controlType
        End Sub

        Public ReadOnly Property Label As String
        Public ReadOnly Property SelectionType As SelectionTypeId
        Public ReadOnly Property ControlType As Type

        Public Event SelectionChanged As EventHandler(Of SelectionChangedEventArgs)

        ''' <summary>Host side: tells the tab that the host's instance of its control now shows this selection.</summary>
        Public Sub ChangeSelection(selectedObject As ISelection, userControl As Control)
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(New SelectionChangedContext(selectedObject, userControl)))
        End Sub
    End Class

End Namespace
