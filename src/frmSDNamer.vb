' Lets the user choose and adjust a secondary-document naming configuration before export. The
' constructor loads a central and a per-user settings file and merges their namer lists into the
' combo box. It adds one extension checkbox per "File Extension" condition and wires handlers that
' write every edit into the shared SDNamer field and refresh a name preview. On export, the namer
' can be saved to the per-user file before the dialog closes with OK.
Imports System.IO
Imports dordaTo.Common.Settings
Imports dordaTo.Vault.Common.Settings.SD
Imports dordaTo.Vault.Common.Entitys
Imports dordaTo.EF.Vault.Common
Imports Autodesk.Connectivity.Explorer.Extensibility
Public Class frmSDNamer

    Sub New(ByVal _loader As Loader, ByVal _sdc As SDCollector, ByVal _firstParent As VaultEntity, ByVal _firstSecDoc As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Dim SettingsFile As String = _loader.PlugInConfigFileCentralPath & "\dordaTo.Vault.Explorer.PlugIn.SecDocManager.dll.SDNamers.Config"
        ' The per-user copy is named after the user with backslashes removed, so DOMAIN\jdoe gives
        ' "DOMAINjdoe." followed by the central file's name.
        Dim SettingsFileLocal As String = Path.Combine(_loader.PlugInConfigFileLocalPath, _loader.VaultUtils.Connection.UserName.Replace("\", "") & "." & Path.GetFileName(SettingsFile))
        ' A missing file is written from the empty default settings, so later runs can load it.
        If File.Exists(SettingsFile) Then
            Settings = Settings.DeserializeFromXML(Of LSettings)(SettingsFile)
        Else
            Settings.SerializeToXML(Of LSettings)(Settings, SettingsFile)
        End If

        If File.Exists(SettingsFileLocal) Then
            SettingsLocal = SettingsLocal.DeserializeFromXML(Of LSettings)(SettingsFileLocal)
        Else
            SettingsLocal.SerializeToXML(Of LSettings)(SettingsLocal, SettingsFileLocal)
        End If

        ' Local namers come first, and a central namer is added only if no local one has the same
        ' name ignoring case. For example, local Std with central STD and Pdf gives Std (the local
        ' one) and Pdf.
        Dim SDNamersMerged As New List(Of SDNamer)
        For Each sdn As SDNamer In SettingsLocal.SDNamers
            SDNamersMerged.Add(sdn)
        Next
        For Each sdn As SDNamer In Settings.SDNamers
            If Not SDNamersMerged.Any(Function(s) s.Name.ToUpper = sdn.Name.ToUpper) Then
                SDNamersMerged.Add(sdn)
            End If
        Next
        For Each c As SDNamer In SDNamersMerged.OrderBy(Function(a) a.Name)
            cboConfigs.Items.Add(c)
        Next

        ' Applies the current SDNamer's schema and target to the first secondary document and its
        ' parent, adds the prefix and suffix, then drops the extension. SDNamer must be set before
        ' each call.
        Dim updateNamePreview As New SignalCallback(Sub()
            Dim FileName As String = dordaTo.EF.Vault.Common.Utils.GetFileNameByNameSchema(_loader.VaultUtils, SDNamer.NSchema, _firstSecDoc, _firstParent, SDNamer.Target)
            FileName = dordaTo.EF.Vault.Common.Utils.GetPrefixSuffix(FileName, SDNamer)
            lblNamePreview.Text = Path.GetFileNameWithoutExtension(FileName)
        End Sub)

        AddHandler cboConfigs.SelectedValueChanged,
            Sub()
                SDNamer = cboConfigs.SelectedItem
                txtSuffix.Text = SDNamer.Suffix
                txtPrefix.Text = SDNamer.Prefix
                ' Iterates over a copy because setting Checked below fires the checkbox handlers,
                ' which remove and add entries in SDNamer.SDExtensions.
                Dim namerExtensions As New List(Of Extension)
                namerExtensions.AddRange(SDNamer.SDExtensions)
                ' Every control in GroupBox is cast to CheckBox, so the box must hold only these
                ' checkboxes.
                For Each cntrl In GroupBox.Controls
                    If namerExtensions.Any(Function(e) e.Extension = cntrl.Text) Then
                        CType(cntrl, CheckBox).Checked = True
                    Else
                        CType(cntrl, CheckBox).Checked = False
                    End If
                Next

                updateNamePreview.Invoke()
            End Sub

        Dim p As New Point
        p.X = 20
        p.Y = 20
        ' Each condition named File Extension, in any case, becomes a checkbox labelled with its
        ' value, stacked from 20,20 at 20-pixel steps.
        For Each c In _sdc.SDPropertyConditionLists
            For Each e In c.PropertyConditions
                If e.Name.ToUpper = "File Extension".ToUpper Then
                    Dim chkExt As New CheckBox With {.Name = e.Value}
                    chkExt.Text = e.Value
                    chkExt.Location = p
                    AddHandler chkExt.CheckedChanged,
                        Sub()
                            With SDNamer.SDExtensions
                                ' Removing before adding keeps at most one entry per extension.
                                .RemoveAll(Function(x) x.Extension = chkExt.Text)
                                If chkExt.Checked Then
                                    .Add(New Extension With {.Extension = chkExt.Text})
                                End If
                            End With
                        End Sub

                    Me.GroupBox.Controls.Add(chkExt)
                    p.Y = p.Y + 20
                End If
            Next
        Next

        ' Selecting index 0 fires the handler above, which sets SDNamer; with no namers, a blank
        ' one gives the preview below an object to use.
        If Not SDNamersMerged.Any Then
            SDNamer = New SDNamer
        Else
            cboConfigs.SelectedIndex = 0
        End If


        updateNamePreview.Invoke()


        ' These text handlers are attached only now, so filling the boxes during the first
        ' selection does not fire them.
        AddHandler txtSuffix.TextChanged,
            Sub()
                SDNamer.Suffix = txtSuffix.Text
                updateNamePreview.Invoke()
            End Sub

        AddHandler txtPrefix.TextChanged,
            Sub()
                SDNamer.Prefix = txtPrefix.Text
                updateNamePreview.Invoke()
            End Sub

        AddHandler cmdCancel.Click,
            Sub()
                Me.DialogResult = Global.System.Windows.Forms.DialogResult.Cancel
                Me.Close()
            End Sub

        AddHandler cmdExport.Click,
            Sub()
                SDNamer.OpenTarget = chkOpenTarget.Checked
                If chkSaveToConfig.Checked Then
                    ' The combo text may be a newly typed name. Any local namer with exactly that
                    ' name is replaced by one built from the current values.
                    SettingsLocal.SDNamers.RemoveAll(Function(sdn As SDNamer) sdn.Name = cboConfigs.Text)
                    Dim s As New SDNamer
                    s.Name = cboConfigs.Text
                    s.Prefix = txtPrefix.Text
                    s.Suffix = txtSuffix.Text
                    s.Target = SDNamer.Target
                    s.NSchema = SDNamer.NSchema
                    s.DFStruct = SDNamer.DFStruct
                    s.SDExtensions = SDNamer.SDExtensions
                    s.ParentPropertyConditionLists = SDNamer.ParentPropertyConditionLists
                    s.OpenTarget = SDNamer.OpenTarget

                    For Each ctl In GroupBox.Controls
                        If CType(ctl, CheckBox).Checked AndAlso Not s.SDExtensions.Any(Function(x) x.Extension = ctl.Text) Then
                            s.SDExtensions.Add(New Extension With {.Extension = ctl.Text})
                        End If
                    Next
                    SettingsLocal.SDNamers.Add(s)
                    ' Only the per-user file is written here.
                    SettingsLocal.SerializeToXML(Of LSettings)(SettingsLocal, SettingsFileLocal)
                End If
                Me.DialogResult = Global.System.Windows.Forms.DialogResult.OK
                Me.Close()
            End Sub

    End Sub

    ''' <summary>
    ''' Namer being edited, which every handler reads or writes.
    ''' </summary>
    Public SDNamer As SDNamer
    Public Settings As New LSettings
    Public SettingsLocal As New LSettings
End Class

''' <summary>
''' XML-serialized settings that hold the list of namers.
''' </summary>
<Serializable()>
Public Class LSettings
    Inherits SettingsBase
    Public Property SDNamers As New List(Of SDNamer)

End Class
