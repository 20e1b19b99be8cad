Imports Autodesk.Connectivity.Explorer.Extensibility
Imports Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections
Imports dordaTo.Common.Settings
Imports dordaTo.Vault.Common
Imports dordaTo.Vault.Common.Enums
Imports dordaTo.Vault.Explorer

''' <summary>
''' Starts the plug-in the way the host does: a Loader over the sample vault whose central
''' settings folder holds the given settings, and message boxes and dialogs answered in turn.
''' </summary>
Public Module TestHost
    Public ReadOnly Property PlugInFolder As String = TestContext.CurrentContext.TestDirectory
    Public Const ConfigName = "dordaTo.Vault.Explorer.PlugIn.SecDocManager.dll.Config"

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "sdm-tests", Guid.NewGuid.ToString("N"))).FullName
    End Function

    Public Function NewLoader(Optional plugInFolder As String = Nothing, Optional settings As Settings = Nothing) As Loader
        Dim central = NewFolder()
        If settings IsNot Nothing Then
            SettingsBase.SerializeToXML(settings, Path.Combine(central, ConfigName))
            File.Copy(Path.Combine(TestHost.PlugInFolder, "SecDocCollector.png"), Path.Combine(central, "SecDocCollector.png"))
        End If
        Return New Loader(New VaultUtils(New Connection(Path.Combine(TestHost.PlugInFolder, "SampleVault"), "DOMAIN\tester")), If(plugInFolder, TestHost.PlugInFolder), central, NewFolder())
    End Function

    ''' <summary>A loader with the plug-ins of the test folder loaded, over settings holding these collectors.</summary>
    Public Function Start(ParamArray collectors As SDCollector()) As Loader
        Dim settings As New Settings
        settings.SDCollectors.AddRange(collectors)
        Dim loader = NewLoader(settings:=settings)
        loader.LoadPlugIns()
        Return loader
    End Function

    Public Function Collector(name As String, ParamArray types As VaultEntityType()) As SDCollector
        Dim sdc As New SDCollector With {.DisplayName = name, .IconName = "SecDocCollector.png"}
        sdc.EnableCommandForEntitys.AddRange(If(types.Any, types, {VaultEntityType.File, VaultEntityType.Item, VaultEntityType.Folder}))
        Return sdc
    End Function

    Public Function Conditions(ParamArray nameValues As String()) As List(Of PropertyConditionList)
        Dim list As New PropertyConditionList
        For i = 0 To nameValues.Length - 1 Step 2
            list.PropertyConditions.Add(New PropertyCondition With {.Name = nameValues(i), .Value = nameValues(i + 1)})
        Next
        Return New List(Of PropertyConditionList) From {list}
    End Function

    ''' <summary>Runs the named command of the site for the selection's type, as a right-click in the host does.</summary>
    Public Sub Run(loader As Loader, command As String, ParamArray selection As ISelection())
        Dim site = loader.Sites.First(Function(s) s.Location.EntityClassId = selection(0).TypeId.ToString)
        site.CommandItems.First(Function(c) c.Label = command).Run(selection)
    End Sub

    Public Function FileSel(masterId As Long, label As String) As ISelection
        Return New Selection(masterId, SelectionTypeId.File, label)
    End Function

    Public Function ClipboardFiles() As List(Of String)
        Return If(Clipboard.ContainsFileDropList, Clipboard.GetFileDropList.Cast(Of String).ToList, New List(Of String))
    End Function

    Public Function ClipboardNames() As String()
        Return ClipboardFiles.Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray
    End Function
End Module

''' <summary>
''' Answers the message boxes and dialogs that open while it lives, in turn: a DialogResult
''' closes a message box with it, an Action(Of Form) works a dialog. Keeps each box's text.
''' </summary>
Public Class Answers
    Implements IDisposable

    Private ReadOnly timer As New Timer With {.Interval = 50}
    Private ReadOnly replies As Queue(Of Object)
    Public ReadOnly Shown As New List(Of String)

    Public Sub New(ParamArray replies As Object())
        Me.replies = New Queue(Of Object)(replies)
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso x.Modal).ToList
            Dim reply = If(replies.Any, replies.Dequeue, DialogResult.OK)
            If TypeOf reply Is Action(Of Form) Then
                CType(reply, Action(Of Form))(f)
            Else
                Shown.Add(f.Text & ": " & f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f))
                f.DialogResult = reply
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
