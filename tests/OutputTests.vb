Imports System.IO.Compression
Imports dordaTo.Common.Settings
Imports dordaTo.PDF.Common
Imports dordaTo.Vault.Common.Settings.SD

''' <summary>The output steps of a collector run on the assembly Frame.iam of the sample vault.</summary>
Public Class OutputTests
    ''' <summary>
    ''' The plug-in writes its log, stamped PDFs and attachments into this folder, and the tests
    ''' read them back from here.
    ''' </summary>
    Private ReadOnly Temp As String = My.Computer.FileSystem.SpecialDirectories.Temp

    ''' <summary>
    ''' Starts a loader whose settings hold only this collector and runs it on Frame.iam (master id
    ''' 100). Replies answer the message boxes in the order they open, and any box beyond them gets
    ''' OK. Returns the texts of the boxes that were shown. The clipboard is cleared first so
    ''' clipboard assertions see only this run.
    ''' </summary>
    Private Function Run(sdc As SDCollector, ParamArray replies As Object()) As List(Of String)
        Dim loader = TestHost.Start(sdc)
        Clipboard.Clear()
        Using answers As New Answers(replies)
            TestHost.Run(loader, sdc.DisplayName, TestHost.FileSel(100, "Frame.iam"))
            Return answers.Shown
        End Using
    End Function

    <Test>
    Public Sub Delete_EachMasterOnceThenNothingLeft()
        Dim sdc = TestHost.Collector("Delete")
        sdc.Delete = True
        Dim loader = TestHost.Start(sdc)
        ' The single Yes confirms the delete. The success box that follows gets the default OK
        ' because the queue is then empty.
        Using answers As New Answers(DialogResult.Yes)
            TestHost.Run(loader, "Delete", TestHost.FileSel(100, "Frame.iam"))
            Assert.That(answers.Shown(0), Does.EndWith("Continue Delete 2 Sec Doc(s)?"))
            Assert.That(answers.Shown(1), Does.EndWith("Successfully deleted: 2 Sec Doc(s)"))
            Assert.That(IO.File.ReadAllLines(Path.Combine(Temp, "Deleted_Sec_Docs.txt")), [Is].EqualTo({"Deleted Sec Doc's", "", "$/Designs/Frame.pdf", "$/Designs/Frame.dwf"}))
            ' Of the three master ids, only the parent still yields a file, so neither deleted
            ' document can be fetched any more.
            Assert.That(loader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLatestFilesByMasterIds({130, 140, 100}).Select(Function(f) f.Name), [Is].EqualTo({"Frame.iam"}))
            ' Clears the recorded texts so the second run's assertion sees only its own boxes.
            answers.Shown.Clear()
            TestHost.Run(loader, "Delete", TestHost.FileSel(100, "Frame.iam"))
            ' The box has an empty title, so the recorded text starts with ": ", following the
            ' title-then-text format used by Answers.
            Assert.That(answers.Shown, [Is].EqualTo({": Found No Sec Docs to delete"}))
        End Using
    End Sub

    <Test>
    Public Sub Watermark_StampsPdfsWithTheParentsSchemaText()
        Dim sdc = TestHost.Collector("Stamp")
        ' Includes attachments, so Frame-Notes.txt is collected next to Frame.pdf and can be
        ' checked for being left alone.
        sdc.IncludeAttachments = True
        Dim sdw As New SDWatermarker With {.NSchema = "{Part Number} Rev {Revision}"}
        ' Limits stamping to pdf, so the txt attachment must come out byte for byte unchanged.
        sdw.SDExtensions.Add(New Extension With {.Extension = "pdf"})
        sdc.SDWatermarkers.Add(sdw)
        Run(sdc)
        Dim pdf As New iTextSharp.text.pdf.PdfReader(Path.Combine(Temp, "Frame.pdf"))
        ' The schema resolves to "FR-100 Rev B" and appears in a text-showing operator on page 1.
        Assert.That(Text.Encoding.ASCII.GetString(pdf.GetPageContent(1)), Does.Contain("(FR-100 Rev B.pdf)Tj"))
        Assert.That(IO.File.ReadAllText(Path.Combine(Temp, "Frame-Notes.txt")), [Is].EqualTo("Assembly notes for the Frame" & vbLf))
    End Sub

    <Test>
    Public Sub Rename_UnderTargetWithSchemaNameAndVaultFolders()
        ' A unique folder per run, so the existence checks cannot pass on files left by an earlier
        ' run.
        Dim target = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "sdm-tests", Guid.NewGuid.ToString("N"))
        Dim sdc = TestHost.Collector("Rename")
        ' Recursion brings in the child part's document, giving the BR-200-A file under Parts.
        sdc.Recurce = True
        ' With DFStruct the vault folders Designs and Designs/Parts are recreated under the
        ' target.
        sdc.SDNamers.Add(New SDNamer With {.NSchema = "{Part Number}-{Revision}", .Target = target, .DFStruct = True})
        sdc.SDNamers.Add(New SDNamer With {.Target = Path.Combine(target, "second")})
        Dim shown = Run(sdc)
        Dim expected = {"Designs/FR-100-B.pdf", "Designs/FR-100-D-B.pdf", "Designs/Parts/BR-200-A.pdf"}.Select(Function(p) Path.Combine(target, p))
        ' The clipboard holds exactly the three paths under the first namer's target. No path from
        ' the "second" target is on it.
        Assert.That(TestHost.ClipboardFiles, [Is].EquivalentTo(expected))
        Assert.That(expected.All(Function(p) IO.File.Exists(p)))
        Assert.That(shown(0), Does.Contain("3 found." & Environment.NewLine & "Download folder: " & target))
        Directory.Delete(target, True)
    End Sub

    <Test>
    Public Sub Ask_UserSetupWinsAndOnlyCheckedFormatsAreExported()
        Dim sdc = TestHost.Collector("Ask")
        sdc.SDAsk = True
        sdc.IncludeAttachments = True
        sdc.SDPropertyConditionLists = TestHost.Conditions("File Extension", "pdf")
        sdc.SDPropertyConditionLists.AddRange(TestHost.Conditions("File Extension", "txt"))
        sdc.SDNamers.Add(New SDNamer With {.NSchema = "{Part Number}"})
        sdc.SDNamers(0).SDExtensions.Add(New Extension With {.Extension = "pdf"})
        Dim loader = TestHost.Start(sdc)
        ' Central and per-user namer setups, written to the central and local config folders
        ' before the run.
        Dim central As New LSettings, local As New LSettings
        central.SDNamers.Add(New SDNamer With {.Name = "EXPORT", .Prefix = "central-"})
        central.SDNamers.Add(New SDNamer With {.Name = "Other"})
        local.SDNamers.Add(New SDNamer With {.Name = "Export", .Prefix = "user-"})
        local.SDNamers(0).SDExtensions.Add(New Extension With {.Extension = "pdf"})
        ' The local file name starts with the connection user "DOMAIN\tester" with its backslash
        ' dropped.
        Dim localFile = Path.Combine(loader.PlugInConfigFileLocalPath, "DOMAINtester.dordaTo.Vault.Explorer.PlugIn.SecDocManager.dll.SDNamers.Config")
        SettingsBase.SerializeToXML(central, Path.Combine(loader.PlugInConfigFileCentralPath, "dordaTo.Vault.Explorer.PlugIn.SecDocManager.dll.SDNamers.Config"))
        SettingsBase.SerializeToXML(local, localFile)

        Dim setups As String = Nothing, formats As String = Nothing, preview As String = Nothing
        Dim export As Action(Of Form) = Sub(f As Form)
                         ' Searches nested controls by name and takes the first match.
                         Dim find = Function(name As String) f.Controls.Find(name, True)(0)
                         setups = String.Join(",", CType(find("cboConfigs"), ComboBox).Items.Cast(Of Object))
                         formats = String.Join(",", find("GroupBox").Controls.Cast(Of CheckBox).Select(Function(c) c.Text & "=" & c.Checked))
                         ' The suffix is set before the preview is read, so the preview shows
                         ' prefix, name and suffix together.
                         find("txtSuffix").Text = "_x"
                         preview = find("lblNamePreview").Text
                         ' Saving to config writes the suffix back to the user file, which is
                         ' checked after the run.
                         CType(find("chkSaveToConfig"), CheckBox).Checked = True
                         CType(find("chkOpenTarget"), CheckBox).Checked = True
                         CType(find("cmdExport"), Button).PerformClick()
                     End Sub
        Clipboard.Clear()
        Using answers As New Answers(export)
            TestHost.Run(loader, "Ask", TestHost.FileSel(100, "Frame.iam"))
            Assert.That(answers.Shown(0), Does.EndWith("Done collecting secondary documents. 1 found."))
        End Using
        ' "EXPORT" from central and "Export" from the user count as one setup, the user's wins,
        ' and "Other" is kept.
        Assert.That(setups, [Is].EqualTo("Export,Other"))
        Assert.That(formats, [Is].EqualTo("pdf=True,txt=False"))
        Assert.That(preview, [Is].EqualTo("user-Frame-Notes_x"))
        ' Built from the user prefix "user-", the {Part Number} value "FR-100", the suffix "_x"
        ' and the extension.
        Assert.That(TestHost.ClipboardNames, [Is].EqualTo({"user-FR-100_x.pdf"}))
        Assert.That(SettingsBase.DeserializeFromXML(Of LSettings)(localFile).SDNamers.Single.Suffix, [Is].EqualTo("_x"))

        ' This run uses TestHost.Run directly, so the clipboard is not cleared. If it is unchanged
        ' afterwards, Cancel exported nothing.
        Using answers As New Answers(New Action(Of Form)(Sub(f) CType(f.Controls.Find("cmdCancel", True)(0), Button).PerformClick()))
            TestHost.Run(loader, "Ask", TestHost.FileSel(100, "Frame.iam"))
            Assert.That(answers.Shown, [Is].Empty)
        End Using
        Assert.That(TestHost.ClipboardNames, [Is].EqualTo({"user-FR-100_x.pdf"}))
    End Sub

    <Test>
    Public Sub Zip_NamedAfterTheSelection()
        Dim sdc = TestHost.Collector("Zip")
        sdc.ZipIT = True
        Run(sdc)
        ' The archive is named after the selection's label plus ".zip" and lands in the temp path.
        Using zip As New ZipArchive(IO.File.OpenRead(Path.Combine(Path.GetTempPath, "Frame.iam.zip")))
            Assert.That(zip.Entries.Select(Function(e) e.Name), [Is].EqualTo({"Frame.pdf"}))
        End Using
    End Sub

    <Test>
    Public Sub Print_EveryFileAfterOkNoneAfterCancel()
        Dim sdc = TestHost.Collector("Print")
        sdc.PrintIT = True
        ' A unique printer name, so its output folder cannot exist before the test.
        sdc.PrintITPrinter = "Printer " & Guid.NewGuid.ToString
        Dim printed = Path.Combine(Path.GetTempPath, "Printers", sdc.PrintITPrinter)
        ' The first OK answers the first box. The second box asks to continue, and Cancel there
        ' must leave the printer folder uncreated.
        Assert.That(Run(sdc, DialogResult.OK, DialogResult.Cancel)(1), Does.EndWith("Continue with print?"))
        Assert.That(Directory.Exists(printed), [Is].False)
        Run(sdc, DialogResult.OK, DialogResult.OK)
        ' Confirming both boxes prints the collected file into the printer's folder.
        Assert.That(Directory.GetFiles(printed).Select(Function(f) Path.GetFileName(f)), [Is].EqualTo({"Frame.pdf"}))
    End Sub
End Class
