Namespace My.Resources

    ''' <summary>
    ''' The project's resources, read from the embedded Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("dordaTo.Vault.Explorer.PlugIn.SecDocManager.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Shortcuts() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Shortcuts"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
