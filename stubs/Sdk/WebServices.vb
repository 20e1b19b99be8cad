' Stand-in for the PDM server's web services: an in-memory vault loaded from a folder that holds
' vault.xml (folders, file versions, items, associations, BOM rows, folder links) and, under
' content/, the content of each file version named by its id.
Imports System.IO
Imports System.Xml.Serialization

Namespace Autodesk.Connectivity.WebServices

    Public Class Prop
        <XmlAttribute> Public Property Name As String
        <XmlAttribute> Public Property Val As String
    End Class

    Public Class File
        <XmlAttribute> Public Property Id As Long
        <XmlAttribute> Public Property MasterId As Long
        <XmlAttribute> Public Property VerNum As Integer
        <XmlAttribute> Public Property Name As String
        <XmlAttribute> Public Property FolderId As Long
        <XmlElement("Prop")> Public Property Props As New List(Of Prop)
    End Class

    Public Class Folder
        <XmlAttribute> Public Property Id As Long
        <XmlAttribute> Public Property ParId As Long
        <XmlAttribute> Public Property FullName As String
    End Class

    Public Class Item
        <XmlAttribute> Public Property Id As Long
        <XmlElement("Prop")> Public Property Props As New List(Of Prop)
        <XmlElement("FileId")> Public Property FileIds As New List(Of Long)
    End Class

    ''' <summary>A stored association between two file versions: Dependency, Attachment or DesignVisualization.</summary>
    Public Class Assoc
        <XmlAttribute> Public Property Typ As String
        <XmlAttribute> Public Property ParId As Long
        <XmlAttribute> Public Property CldId As Long
    End Class

    Public Class FileAssoc
        Public Property ParFile As File
        Public Property CldFile As File
    End Class

    Public Class FileAssocArray
        Public Property FileAssocs As FileAssoc()
    End Class

    Public Class FileArray
        Public Property Files As File()
    End Class

    Public Class FolderArray
        Public Property Folders As Folder()
    End Class

    Public Class ItemAssoc
        <XmlAttribute> Public Property ParItemID As Long
        <XmlAttribute> Public Property CldItemID As Long
    End Class

    Public Class Link
        <XmlAttribute> Public Property ParentId As Long
        <XmlAttribute> Public Property ToEntId As Long
        <XmlAttribute> Public Property ToEntClassId As String
    End Class

    <XmlRoot("Vault")>
    Public Class VaultData
        <XmlElement("Folder")> Public Property Folders As New List(Of Folder)
        <XmlElement("File")> Public Property Files As New List(Of File)
        <XmlElement("Item")> Public Property Items As New List(Of Item)
        <XmlElement("Assoc")> Public Property Assocs As New List(Of Assoc)
        <XmlElement("Bom")> Public Property Boms As New List(Of ItemAssoc)
        <XmlElement("Link")> Public Property Links As New List(Of Link)
        <XmlIgnore> Public Property ContentFolder As String

        Public Shared Function Load(vaultFolder As String) As VaultData
            Using r As New StreamReader(Path.Combine(vaultFolder, "vault.xml"))
                Dim data = CType(New XmlSerializer(GetType(VaultData)).Deserialize(r), VaultData)
                data.ContentFolder = Path.Combine(vaultFolder, "content")
                Return data
            End Using
        End Function

        Friend Function FileById(id As Long) As File
            Return Files.FirstOrDefault(Function(f) f.Id = id)
        End Function

        Friend Function Latest(masterId As Long) As File
            Return Files.Where(Function(f) f.MasterId = masterId).OrderByDescending(Function(f) f.VerNum).FirstOrDefault
        End Function

        ''' <summary>
        ''' The associations of the given type whose parent is one of the files, or with
        ''' activeOnly False, any version of their masters.
        ''' </summary>
        Friend Function AssocsOf(parents As IEnumerable(Of File), typ As String, activeOnly As Boolean) As List(Of FileAssoc)
            Dim parIds = If(activeOnly, parents.Select(Function(p) p.Id),
                            Files.Where(Function(f) parents.Any(Function(p) p.MasterId = f.MasterId)).Select(Function(f) f.Id)).ToList
            Return Assocs.Where(Function(a) a.Typ = typ AndAlso parIds.Contains(a.ParId)).
                Select(Function(a) New FileAssoc With {.ParFile = FileById(a.ParId), .CldFile = FileById(a.CldId)}).
                Where(Function(fa) fa.ParFile IsNot Nothing AndAlso fa.CldFile IsNot Nothing).ToList
        End Function

        ''' <summary>The parents of a file through associations of the given types.</summary>
        Friend Function ParentsOf(child As File, ParamArray types As String()) As List(Of File)
            Return Assocs.Where(Function(a) a.CldId = child.Id AndAlso types.Contains(a.Typ)).
                Select(Function(a) FileById(a.ParId)).Where(Function(f) f IsNot Nothing).ToList
        End Function

        Friend Function ItemBoms(itemIds As IEnumerable(Of Long), recurse As Boolean) As List(Of ItemAssoc)
            Dim rows = Boms.Where(Function(b) itemIds.Contains(b.ParItemID)).ToList
            If recurse AndAlso rows.Any Then rows.AddRange(ItemBoms(rows.Select(Function(b) b.CldItemID).ToList, True))
            Return rows
        End Function
    End Class

    Public Class DocumentService
        Friend ReadOnly Data As VaultData

        Friend Sub New(data As VaultData)
            Me.Data = data
        End Sub

        Public Function GetFilesByIds(fileIds As Long()) As File()
            Return fileIds.Select(Function(id) Data.FileById(id)).Where(Function(f) f IsNot Nothing).ToArray
        End Function

        Public Function GetLatestFileByMasterId(masterId As Long) As File
            Return Data.Latest(masterId)
        End Function

        Public Function GetLatestFilesByMasterIds(masterIds As Long()) As File()
            Return masterIds.Select(Function(id) Data.Latest(id)).Where(Function(f) f IsNot Nothing).ToArray
        End Function

        Public Function GetLatestFilesByIds(fileIds As Long()) As File()
            Return GetLatestFilesByMasterIds(GetFilesByIds(fileIds).Select(Function(f) f.MasterId).ToArray)
        End Function

        Public Function GetFolderRoot() As Folder
            Return Data.Folders.First(Function(f) f.ParId = 0)
        End Function

        Public Function GetFolderById(folderId As Long) As Folder
            Return Data.Folders.First(Function(f) f.Id = folderId)
        End Function

        Public Function GetFoldersByIds(folderIds As Long()) As Folder()
            Return folderIds.Select(Function(id) GetFolderById(id)).ToArray
        End Function

        Public Function GetFoldersByParentIds(parentIds As Long(), recurse As Boolean) As FolderArray()
            Return parentIds.Select(Function(id) New FolderArray With {.Folders = SubFolders(id, recurse).ToArray}).ToArray
        End Function

        Private Function SubFolders(parentId As Long, recurse As Boolean) As List(Of Folder)
            Dim result As New List(Of Folder)
            For Each f In Data.Folders.Where(Function(x) x.ParId = parentId)
                result.Add(f)
                If recurse Then result.AddRange(SubFolders(f.Id, True))
            Next
            Return result
        End Function

        ''' <summary>
        ''' includeHidden is ignored here, so hidden files are returned too, whereas the Vault
        ''' document service leaves them out when it is False.
        ''' </summary>
        Public Function GetLatestFilesByFolderIds(folderIds As Long(), includeHidden As Boolean) As FileArray()
            Return folderIds.Select(Function(id) New FileArray With {
                .Files = Data.Files.Where(Function(f) f.FolderId = id).Select(Function(f) f.MasterId).Distinct.Select(Function(m) Data.Latest(m)).ToArray}).ToArray
        End Function

        Public Function GetLinksByParentIds(parentIds As Long(), entClassIds As String()) As Link()
            Return Data.Links.Where(Function(l) parentIds.Contains(l.ParentId) AndAlso entClassIds.Contains(l.ToEntClassId)).ToArray
        End Function

        ''' <summary>One entry per master id, holding the visualization associations of all its versions.</summary>
        Public Function GetDesignVisualizationAttachmentsByFileMasterIds(masterIds As Long()) As FileAssocArray()
            Return masterIds.Select(Function(m) New FileAssocArray With {
                .FileAssocs = Data.AssocsOf(Data.Files.Where(Function(f) f.MasterId = m).ToList, "DesignVisualization", True).ToArray}).ToArray
        End Function

        Public Sub DeleteFileFromFolderUnconditional(masterId As Long, folderId As Long)
            Data.Files.RemoveAll(Function(f) f.MasterId = masterId AndAlso f.FolderId = folderId)
        End Sub
    End Class

    Public Class ItemService
        Private ReadOnly Data As VaultData

        Friend Sub New(data As VaultData)
            Me.Data = data
        End Sub

        Public Function GetItemsByIds(itemIds As Long()) As Item()
            Return itemIds.Select(Function(id) Data.Items.First(Function(i) i.Id = id)).ToArray
        End Function

        Public Function GetAllItems() As Item()
            Return Data.Items.ToArray
        End Function

        Public Function GetItemBOMAssociationsByItemIds(itemIds As Long(), recurse As Boolean) As ItemAssoc()
            Return Data.ItemBoms(itemIds, recurse).ToArray
        End Function
    End Class

    Public Class WebServiceManager
        Public ReadOnly Property DocumentService As DocumentService
        Public ReadOnly Property ItemService As ItemService

        Friend Sub New(data As VaultData)
            DocumentService = New DocumentService(data)
            ItemService = New ItemService(data)
        End Sub

        Friend ReadOnly Property Data As VaultData
            Get
                Return DocumentService.Data
            End Get
        End Property
    End Class

End Namespace
