<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSDNamer
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSDNamer))
        Me.chkOpenTarget = New System.Windows.Forms.CheckBox()
        Me.txtSuffix = New System.Windows.Forms.TextBox()
        Me.txtPrefix = New System.Windows.Forms.TextBox()
        Me.lblNamePreview = New System.Windows.Forms.Label()
        Me.GroupBox = New System.Windows.Forms.GroupBox()
        Me.cboConfigs = New System.Windows.Forms.ComboBox()
        Me.chkSaveToConfig = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdExport = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'chkOpenTarget
        '
        Me.chkOpenTarget.AutoSize = True
        Me.chkOpenTarget.Location = New System.Drawing.Point(197, 161)
        Me.chkOpenTarget.Name = "chkOpenTarget"
        Me.chkOpenTarget.Size = New System.Drawing.Size(113, 17)
        Me.chkOpenTarget.TabIndex = 25
        Me.chkOpenTarget.Text = "Open export folder"
        Me.chkOpenTarget.UseVisualStyleBackColor = True
        '
        'txtSuffix
        '
        Me.txtSuffix.Location = New System.Drawing.Point(197, 82)
        Me.txtSuffix.Name = "txtSuffix"
        Me.txtSuffix.Size = New System.Drawing.Size(149, 20)
        Me.txtSuffix.TabIndex = 24
        '
        'txtPrefix
        '
        Me.txtPrefix.Location = New System.Drawing.Point(197, 55)
        Me.txtPrefix.Name = "txtPrefix"
        Me.txtPrefix.Size = New System.Drawing.Size(149, 20)
        Me.txtPrefix.TabIndex = 23
        '
        'lblNamePreview
        '
        Me.lblNamePreview.AutoSize = True
        Me.lblNamePreview.Location = New System.Drawing.Point(194, 107)
        Me.lblNamePreview.Name = "lblNamePreview"
        Me.lblNamePreview.Size = New System.Drawing.Size(58, 13)
        Me.lblNamePreview.TabIndex = 22
        Me.lblNamePreview.Text = "-----------------"
        '
        'GroupBox
        '
        Me.GroupBox.Location = New System.Drawing.Point(12, 52)
        Me.GroupBox.Name = "GroupBox"
        Me.GroupBox.Size = New System.Drawing.Size(139, 178)
        Me.GroupBox.TabIndex = 21
        Me.GroupBox.TabStop = False
        Me.GroupBox.Text = "Format"
        '
        'cboConfigs
        '
        Me.cboConfigs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboConfigs.FormattingEnabled = True
        Me.cboConfigs.Location = New System.Drawing.Point(12, 12)
        Me.cboConfigs.Name = "cboConfigs"
        Me.cboConfigs.Size = New System.Drawing.Size(334, 21)
        Me.cboConfigs.TabIndex = 20
        '
        'chkSaveToConfig
        '
        Me.chkSaveToConfig.AutoSize = True
        Me.chkSaveToConfig.Location = New System.Drawing.Point(197, 138)
        Me.chkSaveToConfig.Name = "chkSaveToConfig"
        Me.chkSaveToConfig.Size = New System.Drawing.Size(95, 17)
        Me.chkSaveToConfig.TabIndex = 19
        Me.chkSaveToConfig.Text = "Save to config"
        Me.chkSaveToConfig.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(157, 82)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(33, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Suffix"
        '
        'cmdExport
        '
        Me.cmdExport.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdExport.Location = New System.Drawing.Point(190, 207)
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(75, 23)
        Me.cmdExport.TabIndex = 17
        Me.cmdExport.Text = "Export"
        Me.cmdExport.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(271, 207)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 16
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(157, 55)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Prefix"
        '
        'frmSDNamer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 242)
        Me.Controls.Add(Me.chkOpenTarget)
        Me.Controls.Add(Me.txtSuffix)
        Me.Controls.Add(Me.txtPrefix)
        Me.Controls.Add(Me.lblNamePreview)
        Me.Controls.Add(Me.GroupBox)
        Me.Controls.Add(Me.cboConfigs)
        Me.Controls.Add(Me.chkSaveToConfig)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdExport)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSDNamer"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Export Secondary Document"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkOpenTarget As System.Windows.Forms.CheckBox
    Friend WithEvents txtSuffix As System.Windows.Forms.TextBox
    Friend WithEvents txtPrefix As System.Windows.Forms.TextBox
    Friend WithEvents lblNamePreview As System.Windows.Forms.Label
    Friend WithEvents GroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents cboConfigs As System.Windows.Forms.ComboBox
    Friend WithEvents chkSaveToConfig As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdExport As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
