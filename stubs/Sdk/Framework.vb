' Stand-in for the PDM server's client framework: the connection to the in-memory vault, the
' file manager that downloads file versions, the acquisition settings and results, and the
' error box.
Imports Autodesk.Connectivity.WebServices

Namespace Autodesk.DataManagement.Client.Framework.Currency
    Public Class FolderPathAbsolute
        Public Sub New(fullPath As String)
            Me.FullPath = fullPath
        End Sub

        Public ReadOnly Property FullPath As String
    End Class

    Public Class FilePathAbsolute
        Public Sub New(fullPath As String)
            Me.FullPath = fullPath
        End Sub

        Public ReadOnly Property FullPath As String
    End Class
End Namespace

Namespace Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections
    ''' <summary>A session on the vault stored in the given folder.</summary>
    Public Class Connection
        Public Sub New(vaultFolder As String, userName As String)
            Dim data = VaultData.Load(vaultFolder)
            WebServiceManager = New WebServiceManager(data)
            FileManager = New Services.FileManager(data)
            Me.UserName = userName
        End Sub

        Public ReadOnly Property WebServiceManager As WebServiceManager
        Public ReadOnly Property FileManager As Services.FileManager
        Public ReadOnly Property UserName As String
    End Class
End Namespace

Namespace Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities
    Public Class FileIteration
        Public Sub New(connection As Connections.Connection, file As File)
            Me.File = file
        End Sub

        Public ReadOnly Property File As File
    End Class
End Namespace

Namespace Autodesk.DataManagement.Client.Framework.Vault.Settings
    Public Enum VersionGatheringOption
        Actual = 0
        Latest = 1
    End Enum

    Public Class AcquireFilesSettings
        Public Enum SyncWithRemoteSite
            Always = 0
            Prompt = 1
            Never = 2
        End Enum

        Public Enum AcquisitionOption
            None = 0
            Download = 1
        End Enum

        Public Class AcquireFileResolutionOptions
            Public Enum OverwriteOptions
                NoOverwrite = 0
                ForceOverwriteAll = 1
            End Enum

            Public Property SyncWithRemoteSiteSetting As SyncWithRemoteSite
            Public Property OverwriteOption As OverwriteOptions
        End Class

        Public Class FileRelationshipGatheringSettings
            Public Property IncludeChildren As Boolean
            Public Property IncludeLibraryContents As Boolean
            Public Property IncludeParents As Boolean
            Public Property IncludeRelatedDocumentation As Boolean
            Public Property RecurseChildren As Boolean
            Public Property RecurseParents As Boolean
            Public Property ReleaseBiased As Boolean
            Public Property VersionGatheringOption As VersionGatheringOption
        End Class

        Public Class RelationshipGatheringOptions
            Public ReadOnly Property FileRelationshipSettings As New FileRelationshipGatheringSettings
        End Class

        Public Sub New(connection As Currency.Connections.Connection, isSilent As Boolean)
        End Sub

        Public Property LocalPath As Framework.Currency.FolderPathAbsolute
        Public ReadOnly Property OptionsResolution As New AcquireFileResolutionOptions
        Public ReadOnly Property OptionsRelationshipGathering As New RelationshipGatheringOptions
        Public Property DefaultAcquisitionOption As AcquisitionOption
        Public ReadOnly Property Entities As New List(Of Currency.Entities.FileIteration)

        Public Sub AddEntityToAcquire(files As IEnumerable(Of Currency.Entities.FileIteration))
            Entities.AddRange(files)
        End Sub
    End Class
End Namespace

Namespace Autodesk.DataManagement.Client.Framework.Vault.Results
    Public Class FileAcquisitionResult
        Public Enum AcquisitionStatus
            Failed = 0
            Success = 1
        End Enum

        Public Property LocalPath As Framework.Currency.FilePathAbsolute
        Public Property Status As AcquisitionStatus
    End Class

    Public Class AcquireFilesResults
        Public Property IsCancelled As Boolean
        Public Property FileResults As New List(Of FileAcquisitionResult)
    End Class
End Namespace

Namespace Autodesk.DataManagement.Client.Framework.Vault.Services
    Public Class FileManager
        Private ReadOnly Data As VaultData

        Friend Sub New(data As VaultData)
            Me.Data = data
        End Sub

        ''' <summary>Writes each file version's content into the local folder under its name, overwriting.</summary>
        Public Function AcquireFiles(settings As Vault.Settings.AcquireFilesSettings) As Results.AcquireFilesResults
            ' Only Entities and LocalPath are read in this stub, so relationship gathering, the
            ' overwrite and remote-site options and DefaultAcquisitionOption change nothing. The
            ' Vault framework gathers the related files and honours the overwrite choice when it
            ' acquires.
            Dim acquired As New Results.AcquireFilesResults
            For Each fi In settings.Entities
                Dim source = IO.Path.Combine(Data.ContentFolder, fi.File.Id.ToString)
                Dim target = IO.Path.Combine(settings.LocalPath.FullPath, fi.File.Name)
                Dim status = Results.FileAcquisitionResult.AcquisitionStatus.Failed
                If IO.File.Exists(source) Then
                    If IO.File.Exists(target) Then IO.File.SetAttributes(target, IO.FileAttributes.Normal)
                    IO.File.Copy(source, target, True)
                    status = Results.FileAcquisitionResult.AcquisitionStatus.Success
                End If
                acquired.FileResults.Add(New Results.FileAcquisitionResult With {.LocalPath = New Framework.Currency.FilePathAbsolute(target), .Status = status})
            Next
            Return acquired
        End Function
    End Class
End Namespace

Namespace Autodesk.DataManagement.Client.Framework.Forms
    Public Class Library
        Public Shared Sub ShowError(ex As Exception, caption As String)
            MsgBox(ex.Message, MsgBoxStyle.Critical, caption)
        End Sub
    End Class
End Namespace
