' Holds a serializable settings model: Settings extends SettingsBase and carries one SDTab plus a
' list of SDCollector entries, each of which extends Command. Every list and object property is
' initialized at declaration, so a newly constructed instance has empty collections rather than
' Nothing.
Imports dordaTo.Common.Settings
Imports dordaTo.Vault.Common.Enums
Imports dordaTo.PDF.Common
Imports dordaTo.Vault.Common

#Region "Settings"

<Serializable()>
Public Class Settings
    Inherits SettingsBase

    Public Property SDTab As SDTab = New SDTab
    Public Property SDCollectors As List(Of SDCollector) = New List(Of SDCollector)

End Class

<Serializable()>
Public Class SDTab
    Public Property EnableTabForEntitys As List(Of VaultEntityType) = New List(Of VaultEntityType)
    ''' <summary>
    ''' SDTab and SDCollector each declare their own IncludeAttachments, so setting one does not
    ''' change the other.
    ''' </summary>
    Public Property IncludeAttachments As Boolean = False
    Public Property ShowAllVersions As Boolean = False
    Public Property Columns As List(Of Column) = New List(Of Column)
    Public Property SDPropertyConditionLists As List(Of PropertyConditionList) = New List(Of PropertyConditionList)
End Class

<Serializable()>
Public Class SDCollector
    Inherits Command

    Public Property EnableCommandForEntitys As List(Of VaultEntityType) = New List(Of VaultEntityType)
    Public Property ParentPropertyConditionLists As List(Of PropertyConditionList) = New List(Of PropertyConditionList)
    Public Property SDPropertyConditionLists As List(Of PropertyConditionList) = New List(Of PropertyConditionList)
    ''' <summary>
    ''' MultiSelectEnabled defaults to True, while every other Boolean option in SDCollector
    ''' defaults to False.
    ''' </summary>
    Public Property MultiSelectEnabled As Boolean = True
    Public Property Recurce As Boolean = False
    Public Property ZipIT As Boolean = False
    Public Property PrintIT As Boolean = False
    ''' <summary>
    ''' This is only the default printer name stored with the settings; nothing here checks that
    ''' such a printer exists.
    ''' </summary>
    Public Property PrintITPrinter As String = "Microsoft XPS Document Writer"
    Public Property IncludeLinks As Boolean = False
    Public Property IncludeAttachments As Boolean = False
    Public Property Delete As Boolean = False
    Public Property Tags As List(Of dordaTo.Vault.Common.Settings.SD.Tag) = New List(Of dordaTo.Vault.Common.Settings.SD.Tag)
    Public Property SDNamers As List(Of dordaTo.Vault.Common.Settings.SD.SDNamer) = New List(Of dordaTo.Vault.Common.Settings.SD.SDNamer)
    Public Property SDWatermarkers As List(Of SDWatermarker) = New List(Of SDWatermarker)
    Public Property SDAsk As Boolean = False

End Class


#End Region
