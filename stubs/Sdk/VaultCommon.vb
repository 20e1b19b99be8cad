' Stand-in for the maker's library dordaTo.Vault.Common: entity types, settings classes, property
' conditions and the vault queries the plug-in asks of VaultUtils, answered from the server
' stand-in's store.
Imports System.Xml.Serialization
Imports Autodesk.Connectivity.Explorer.Extensibility
Imports Autodesk.Connectivity.WebServices
Imports Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections

Namespace dordaTo.Vault.Common.Enums
    Public Enum VaultEntityType
        File
        Item
        Folder
    End Enum
End Namespace

Namespace dordaTo.Vault.Common
    <Serializable()>
    Public Class Command
        Public Property DisplayName As String
        Public Property IconName As String
    End Class

    ''' <summary>A list column showing the property of that name.</summary>
    <Serializable()>
    Public Class Column
        <XmlAttribute> Public Property Name As String
        <XmlAttribute> Public Property Width As Integer = 150
    End Class

    <Serializable()>
    Public Class PropertyCondition
        <XmlAttribute> Public Property Name As String
        <XmlAttribute> Public Property Value As String
    End Class

    <Serializable()>
    Public Class PropertyConditionList
        Public Property PropertyConditions As New List(Of PropertyCondition)
    End Class

    Public Class Utils
        Public Shared Function ConvertEntity(entity As Enums.VaultEntityType) As SelectionTypeId
            Return [Enum].Parse(GetType(SelectionTypeId), entity.ToString)
        End Function

        Public Shared Function ConvertEntity(selection As SelectionTypeId) As Enums.VaultEntityType
            Return [Enum].Parse(GetType(Enums.VaultEntityType), selection.ToString)
        End Function
    End Class

    Public Class VaultUtils
        Public Sub New(connection As Connection)
            Me.Connection = connection
        End Sub

        Public ReadOnly Property Connection As Connection

        Friend ReadOnly Property Data As VaultData
            Get
                Return Connection.WebServiceManager.Data
            End Get
        End Property

        ''' <summary>A stored property of a file or item; "File Extension" (no dot) and "Name" for every file.</summary>
        Public Function GetPropertyValue(ent As Object, name As String) As String
            If TypeOf ent Is File AndAlso name = "File Extension" Then Return IO.Path.GetExtension(ent.Name).TrimStart("."c)
            If TypeOf ent Is File AndAlso name = "Name" Then Return ent.Name
            Dim props As List(Of Prop) = If(TypeOf ent Is File OrElse TypeOf ent Is Item, ent.Props, New List(Of Prop))
            Return If(props.FirstOrDefault(Function(p) p.Name = name)?.Val, "")
        End Function

        ''' <summary>True when the lists are empty or all conditions of one list hold, values compared ignoring case.</summary>
        Public Function ValidatePropertyConditions(ent As Object, lists As List(Of PropertyConditionList)) As Boolean
            Return Not lists.Any OrElse lists.Any(Function(l) l.PropertyConditions.All(
                Function(c) String.Equals(GetPropertyValue(ent, c.Name), c.Value, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>The files whose visualization or attachment the secondary document is; with latestOnly, just latest versions.</summary>
        Public Function GetParentsBySecDoc(secDoc As File, latestOnly As Boolean) As List(Of File)
            Return Data.ParentsOf(secDoc, "DesignVisualization", "Attachment").Where(Function(p) Not latestOnly OrElse Data.Latest(p.MasterId) Is p).ToList
        End Function

        Public Function GetItemFileIds(itemId As Long) As List(Of Long)
            Return Data.Items.First(Function(i) i.Id = itemId).FileIds.ToList
        End Function

        ''' <summary>The visualizations of the file version, or of every version of its master when activeOnly is False.</summary>
        Public Function GetDesignVizAssoc(file As File, activeOnly As Boolean, includeAttachments As Boolean) As List(Of File)
            Dim result = Data.AssocsOf({file}, "DesignVisualization", activeOnly).Select(Function(a) a.CldFile).ToList
            If includeAttachments Then result.AddRange(GetAttachements({file}, activeOnly))
            Return result
        End Function

        Public Function GetAttachements(files As File(), activeOnly As Boolean) As List(Of File)
            Return Data.AssocsOf(files, "Attachment", activeOnly).Select(Function(a) a.CldFile).ToList
        End Function
    End Class
End Namespace

Namespace dordaTo.Vault.Common.Entitys
    Public Class VaultEntity
        Public Sub New(vaultUtils As VaultUtils, ent As Object)
            Me.Ent = ent
            ID = ent.Id
            If TypeOf ent Is File Then
                VaultFullName = vaultUtils.Connection.WebServiceManager.DocumentService.GetFolderById(ent.FolderId).FullName & "/" & ent.Name
            ElseIf TypeOf ent Is Folder Then
                VaultFullName = ent.FullName
            Else
                VaultFullName = vaultUtils.GetPropertyValue(ent, "Number")
            End If
        End Sub

        Public ReadOnly Property Ent As Object
        Public ReadOnly Property ID As Long
        Public ReadOnly Property VaultFullName As String
    End Class
End Namespace

Namespace dordaTo.Vault.Common.Settings.SD
    <Serializable()>
    Public Class SDNamer
        Public Property Name As String
        Public Property NSchema As String
        Public Property Target As String
        Public Property Prefix As String
        Public Property Suffix As String
        Public Property DFStruct As Boolean
        Public Property OpenTarget As Boolean
        Public Property SDExtensions As New List(Of dordaTo.Common.Settings.Extension)
        Public Property ParentPropertyConditionLists As New List(Of PropertyConditionList)

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    <Serializable()>
    Public Class Tag
    End Class
End Namespace
