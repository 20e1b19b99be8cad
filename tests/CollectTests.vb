Imports Autodesk.Connectivity.Explorer.Extensibility

Public Class CollectTests
    <Test>
    Public Sub J2_FileCommand_CollectsVisualizationsOfSelectedVersion()
        Dim loader = TestHost.Start(TestHost.Collector("Collect"))
        Using answers As New Answers
            TestHost.Run(loader, "Collect", TestHost.FileSel(100, "Frame.iam"))
            Assert.That(answers.Shown.Last, Does.Contain("Done collecting secondary documents. 1 found."))
        End Using
        Assert.That(TestHost.ClipboardNames, [Is].EqualTo({"Frame.pdf"}))
    End Sub
End Class
