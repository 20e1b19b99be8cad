Imports Autodesk.Connectivity.Explorer.Extensibility
Imports Autodesk.Connectivity.WebServices
Imports dordaTo.Vault.Common.Enums

''' <summary>A collector's command run on files, items and folders of the sample vault.</summary>
Public Class CollectTests
    ''' <summary>
    ''' Starts a host with only this collector and runs its command by display name on the
    ''' selection. It checks that the completion message counts exactly the files left on the
    ''' clipboard and that each of them exists under the user's temp folder, then returns their
    ''' names.
    ''' </summary>
    Private Function Collect(sdc As SDCollector, ParamArray selection As ISelection()) As String()
        Dim loader = TestHost.Start(sdc)
        ' Cleared first so that files an earlier run put on the clipboard cannot be taken for this
        ' run's result.
        Clipboard.Clear()
        Using answers As New Answers
            TestHost.Run(loader, sdc.DisplayName, selection)
            Dim found = TestHost.ClipboardFiles
            ' The count in the message must equal the number of clipboard files, e.g. two files on
            ' the clipboard need "... 2 found.".
            Assert.That(answers.Shown, Has.Some.Contains($"Done collecting secondary documents. {found.Count} found."))
            Assert.That(found, Has.All.StartsWith(My.Computer.FileSystem.SpecialDirectories.Temp))
            Assert.That(found.All(Function(f) IO.File.Exists(f)))
        End Using
        Return TestHost.ClipboardNames
    End Function

    <Test>
    Public Sub Files_VisualizationsOfTheSelectedVersionOnly()
        ' Frame.iam is selected as file 100 and only one visualization is expected. The text check
        ' on the copy in the temp folder shows which version's content was downloaded.
        Assert.That(Collect(TestHost.Collector("Collect"), TestHost.FileSel(100, "Frame.iam")), [Is].EqualTo({"Frame.pdf"}))
        Assert.That(IO.File.ReadAllText(Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "Frame.pdf")), Does.Contain("Rev B"))
    End Sub

    <Test>
    Public Sub Files_IncludeAttachments()
        Dim sdc = TestHost.Collector("Collect")
        ' With attachments included, the attachment is expected after the visualization, in that
        ' order.
        sdc.IncludeAttachments = True
        Assert.That(Collect(sdc, TestHost.FileSel(100, "Frame.iam")), [Is].EqualTo({"Frame.pdf", "Frame-Notes.txt"}))
    End Sub

    <Test>
    Public Sub Files_RecurceFollowsUsesAndWhereUsed()
        Dim sdc = TestHost.Collector("Collect")
        ' Recurce widens the search to related files, which adds Bracket.pdf and Frame-Drawing.pdf
        ' to the plain result.
        sdc.Recurce = True
        Assert.That(Collect(sdc, TestHost.FileSel(100, "Frame.iam")), [Is].EqualTo({"Bracket.pdf", "Frame.pdf", "Frame-Drawing.pdf"}))
    End Sub

    <Test>
    Public Sub Files_ParentConditionsFilterTheParents()
        Dim sdc = TestHost.Collector("Collect")
        sdc.Recurce = True
        ' The lowercase "b" still has to match, so values are compared without regard to case.
        ' Bracket.pdf drops out of the recursive result because the file it hangs on fails the
        ' parent condition.
        sdc.ParentPropertyConditionLists = TestHost.Conditions("Revision", "b")
        Assert.That(Collect(sdc, TestHost.FileSel(100, "Frame.iam")), [Is].EqualTo({"Frame.pdf", "Frame-Drawing.pdf"}))
    End Sub

    <Test>
    Public Sub Files_ConditionListsNeedAllOfOneList()
        Dim sdc = TestHost.Collector("Collect")
        sdc.Recurce = True
        ' The two name/value pairs form one list that needs both, and the second list is added
        ' beside it. A document passes when any one list holds in full: Bracket.pdf meets the
        ' first, Frame-Drawing.pdf the second, and Frame.pdf, though a pdf, matches neither name.
        sdc.SDPropertyConditionLists = TestHost.Conditions("File Extension", "pdf", "Name", "Bracket.pdf")
        sdc.SDPropertyConditionLists.AddRange(TestHost.Conditions("Name", "Frame-Drawing.pdf"))
        Assert.That(Collect(sdc, TestHost.FileSel(100, "Frame.iam")), [Is].EqualTo({"Bracket.pdf", "Frame-Drawing.pdf"}))
    End Sub

    <Test>
    Public Sub Items_LinkedFilesAndWithRecurceTheBomChildren()
        Dim sdc = TestHost.Collector("Collect")
        ' The same collector object is run twice, and turning on Recurce for the second run adds
        ' the documents of the item's BOM children to those of its linked files.
        Dim frame = New Selection(1001, SelectionTypeId.Item, "FR-100")
        Assert.That(Collect(sdc, frame), [Is].EqualTo({"Frame.pdf"}))
        sdc.Recurce = True
        Assert.That(Collect(sdc, frame), [Is].EqualTo({"Bracket.pdf", "Frame.pdf"}))
    End Sub

    <Test>
    Public Sub Folders_LatestFilesSubfoldersAndLinks()
        Dim sdc = TestHost.Collector("Collect")
        Dim designs = New Selection(2, SelectionTypeId.Folder, "$/Designs")
        Dim projects = New Selection(4, SelectionTypeId.Folder, "$/Projects")
        Assert.That(Collect(sdc, designs), [Is].EqualTo({"Frame.pdf", "Frame-Drawing.pdf"}))
        ' Projects yields nothing until IncludeLinks is on, when the document reached through its
        ' link appears.
        Assert.That(Collect(sdc, projects), [Is].Empty)
        sdc.IncludeLinks = True
        Assert.That(Collect(sdc, projects), [Is].EqualTo({"Frame-Drawing.pdf"}))
        ' The settings accumulate, so this run on Designs also follows links while it recurses
        ' into subfolders.
        sdc.Recurce = True
        Assert.That(Collect(sdc, designs), [Is].EqualTo({"Bracket.pdf", "Frame.pdf", "Frame-Drawing.pdf"}))
    End Sub

    <Test>
    Public Sub RemoveDuplicates_KeepsTheLastOfEachId()
        Dim a1 As New Autodesk.Connectivity.WebServices.File With {.Id = 1}, b As New Autodesk.Connectivity.WebServices.File With {.Id = 2}
        Dim a2 As New Autodesk.Connectivity.WebServices.File With {.Id = 1}, a3 As New Autodesk.Connectivity.WebServices.File With {.Id = 1}
        Dim args = {CObj(New List(Of Autodesk.Connectivity.WebServices.File) From {a1, b, a2, a3})}
        ' RemoveDuplicates is private, so it is called by reflection, and it changes the passed
        ' list in place. Ids 1,2,1,1 become 2,1: the earlier id-1 entries go and a3, the last one,
        ' stays after b. File does not override Equals, so the assertion checks these exact
        ' instances.
        GetType(Main).GetMethod("RemoveDuplicates", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New Main, args)
        Assert.That(args(0), [Is].EqualTo({b, a3}))
    End Sub
End Class
