Imports Autodesk.Connectivity.Explorer.Extensibility
Imports dordaTo.Common.Settings
Imports dordaTo.Vault.Common.Enums

Public Class PublicCallsTests
    <Test>
    Public Sub GetSecDocCollector_MatchesExactNameAndEnabledType()
        ' "Export" is enabled only for Items and "Collect" only for Files.
        Dim settings As New Settings
        settings.SDCollectors.Add(TestHost.Collector("Export", VaultEntityType.Item))
        settings.SDCollectors.Add(TestHost.Collector("Collect", VaultEntityType.File))
        ' The settings are saved and read back, so the lookup runs on deserialized collectors.
        Dim path = IO.Path.Combine(TestHost.NewFolder, TestHost.ConfigName)
        SettingsBase.SerializeToXML(settings, path)
        Dim read = SettingsBase.DeserializeFromXML(Of Settings)(path)

        Dim main As New Main
        Assert.That(main.GetSecDocCollector("Collect", read.SDCollectors, SelectionTypeId.File).DisplayName, [Is].EqualTo("Collect"))
        ' The lower-case "collect" is not found, so name matching is case-sensitive.
        Assert.That(Sub() main.GetSecDocCollector("collect", read.SDCollectors, SelectionTypeId.File), Throws.Exception.With.Message.EqualTo("Sec Doc Collector not found"))
        ' The name matches, but "Collect" is not enabled for Item selections, so the lookup fails.
        Assert.That(Sub() main.GetSecDocCollector("Collect", read.SDCollectors, SelectionTypeId.Item), Throws.Exception.With.Message.EqualTo("Sec Doc Collector not found"))
    End Sub
End Class
