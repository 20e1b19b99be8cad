' Stand-in for the maker's plug-in loader that runs inside the explorer host: it hands a plug-in
' its folders and the vault, keeps the command sites and detail tabs the plug-in registers, and
' loads and activates every plug-in of its folder.
Imports Autodesk.Connectivity.Explorer.Extensibility

Namespace dordaTo.Vault.Explorer
    Public Class Loader
        Public Interface IiToolsVaultExplorerPlugIn
            Sub Activate(ByRef _dordaToLoader As Loader)
            Sub DeActivate()
        End Interface

        Public Sub New(vaultUtils As Common.VaultUtils, plugInDllLocalPath As String, plugInConfigFileCentralPath As String, plugInConfigFileLocalPath As String)
            Me.VaultUtils = vaultUtils
            Me.PlugInDllLocalPath = plugInDllLocalPath
            Me.PlugInConfigFileCentralPath = plugInConfigFileCentralPath
            Me.PlugInConfigFileLocalPath = plugInConfigFileLocalPath
        End Sub

        Public ReadOnly Property VaultUtils As Common.VaultUtils
        Public ReadOnly Property PlugInDllLocalPath As String
        Public ReadOnly Property PlugInConfigFileCentralPath As String
        Public ReadOnly Property PlugInConfigFileLocalPath As String
        Public ReadOnly Property Sites As New List(Of CommandSite)
        Public ReadOnly Property Tabs As New List(Of DetailPaneTab)

        Public Sub AddSite(site As CommandSite)
            Sites.Add(site)
        End Sub

        Public Sub AddTab(tab As DetailPaneTab)
            Tabs.Add(tab)
        End Sub

        Public Sub LoadPlugIns()
            dordaTo.Common.PlugInManager.ActivatePlugIns(PlugInDllLocalPath, GetType(IiToolsVaultExplorerPlugIn), Me)
        End Sub
    End Class
End Namespace
