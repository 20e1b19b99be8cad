' Gathers secondary documents (design visualization files and, when configured, attachments) for
' Vault files, items and folders. It then downloads, watermarks, renames, zips or copies them to
' the clipboard and optionally prints them, or deletes them from Vault. Activate reads the
' collector settings, adds one context-menu command per collector and entity type plus a detail
' tab, and loads sub-plug-ins that receive this instance so they can handle its events. A command
' click runs CopySecDocs, which picks the collector and turns the selection into files through the
' GetSecDocs overloads and GetDesignVizAssoc, then hands the list to DownloadSecDocs or to a
' delete routine. Tab, relation-tree and list-view menus reach the same GetSecDocs and
' DownloadSecDocs path through CollectAndDownload. Each entry point sets currentEnvironment before
' collecting, because the File overload of GetSecDocs reads it to choose between relation
' recursion and a direct visualization lookup.
Imports dordaTo.Common.Enums
Imports dordaTo.PDF.Common
Imports dordaTo.Vault.Common.Entitys
Imports dordaTo.Vault.Common.Enums
Imports dordaTo.Vault.Common.Settings.SD
Imports dordaTo.Vault.Explorer.Loader
Imports Autodesk.Connectivity.Explorer.Extensibility
Imports Autodesk.Connectivity.WebServices
Imports Autodesk.DataManagement.Client.Framework.Vault.Currency
Imports Autodesk.DataManagement.Client.Framework.Vault.Results
Imports Autodesk.DataManagement.Client.Framework.Vault.Settings
Imports dordaTo.Common

''' <summary>
''' One instance serves the host's explorer plug-in interface and the four EF extension interfaces,
''' so menus added to EF tabs, list views and relation trees share its settings, currentEnvironment
''' and rename map.
''' </summary>
Public Class Main
    Implements IiToolsVaultExplorerPlugIn
    Implements dordaTo.EF.Vault.Common.TabControl.IiToolsVaultExplorerTabControlListViewPlugIn
    Implements dordaTo.EF.Vault.Common.FileRelations.IiToolsVaultExplorerFileRelationsPlugIn
    Implements dordaTo.EF.Vault.Common.Misc.TabControl.IiToolsVaultEFTabControlListViewPlugIn
    Implements dordaTo.EF.Vault.Common.ItemRelations.IiToolsVaultExplorerItemRelationsPlugIn

    ''' <summary>
    ''' Shared loader handed in by Activate; every Vault call, path lookup and tab or site
    ''' registration goes through it, so members that reach Vault need Activate to have run first.
    ''' </summary>
    Public Shared dordaToLoader As Loader
    Private ImageList As New ImageList
    ''' <summary>
    ''' Set to the detail tab control whose selection last changed; its list view is built on first
    ''' use and reused after that.
    ''' </summary>
    Public SecDocTab As SecDocTab = Nothing
    ''' <summary>
    ''' Selection type of the current collect run, set by every entry point before GetSecDocs; the
    ''' File overload only follows file relations when this is File.
    ''' </summary>
    Private currentEnvironment As SelectionTypeId = Nothing
    ''' <summary>
    ''' Keeps every command item that was added to a site.
    ''' </summary>
    Private PlugInCommands As New List(Of CommandItem)
    ''' <summary>
    ''' Sub-plug-ins found by LoadPlugins; each was activated with this instance.
    ''' </summary>
    Private PlugIns As New List(Of Object)
    ' The File each renamed path came from, by upper-case path.
    Private SecDocsRenamed As New Dictionary(Of String, File)
    ''' <summary>
    ''' Default settings until Activate replaces them with the deserialized central config; the
    ''' field is shared, so every reader sees the loaded copy.
    ''' </summary>
    Public Shared Settings As New Settings

    ''' <summary>
    ''' Raised around the lazy creation of the tab list view: Before with Nothing, After with the
    ''' new control so a handler can adjust it.
    ''' </summary>
    Public Event OnListViewCreate(ByRef _lstView As dordaTo.EF.Vault.Common.ListView, ByVal BeforeOrAfter As BeforeOrAfter)

    ''' <summary>
    ''' Registers everything in order: dependency check, settings load, context-menu commands,
    ''' detail tabs, then sub-plug-ins. Any exception skips the remaining steps and is only shown to
    ''' the user, so a missing DLL or a bad config leaves the later registrations undone.
    ''' </summary>
    Public Sub Activate(ByRef _dordaToLoader As Loader) Implements IiToolsVaultExplorerPlugIn.Activate
        Try
            dordaToLoader = _dordaToLoader

            ' Both libraries must sit beside the plug-in DLL; the check runs before anything is
            ' registered, so a missing one stops activation entirely.
            If Not IO.File.Exists(IO.Path.Combine(dordaToLoader.PlugInDllLocalPath, "itextsharp.dll")) Then Throw New Exception("SecDocManager dependency file missing: ""itextsharp.dll"" - please add to PlugIns and restart")
            If Not IO.File.Exists(IO.Path.Combine(dordaToLoader.PlugInDllLocalPath, "dordaTo.PDF.Common.dll")) Then Throw New Exception("SecDocManager dependency file missing: ""  dordaTo.PDF.Common.dll"" - please add to PlugIns and restart")

            ' The config file lives in the central config path, which is also where the collector
            ' icons are read from.
            Settings = Settings.DeserializeFromXML(Of Settings)(IO.Path.Combine(dordaToLoader.PlugInConfigFileCentralPath, "dordaTo.Vault.Explorer.PlugIn.SecDocManager.dll.Config"))

            ' Three sites, one per context menu (file, item, folder), all with the same title;
            ' each gets a fresh GUID id.
            Dim SecDocComm As New CommandSite(Guid.NewGuid.ToString, "Secondary Documents") With {.Location = CommandSiteLocation.FileContextMenu}
            Dim SecDocCommItem As New CommandSite(Guid.NewGuid.ToString, "Secondary Documents") With {.Location = CommandSiteLocation.ItemContextMenu}
            Dim SecDocCommFolder As New CommandSite(Guid.NewGuid.ToString, "Secondary Documents") With {.Location = CommandSiteLocation.FolderContextMenu}
            ' Every collector is offered to all three sites; AddSecDocButton drops it from any
            ' site whose entity type the collector isn't enabled for.
            For Each secDocCollector In Settings.SDCollectors
                AddSecDocButton(secDocCollector, SecDocComm)
                AddSecDocButton(secDocCollector, SecDocCommItem)
                AddSecDocButton(secDocCollector, SecDocCommFolder)
            Next
            ' A site without commands is not registered, so no empty submenu appears.
            If SecDocComm.CommandItems.Count > 0 Then dordaToLoader.AddSite(SecDocComm)
            If SecDocCommItem.CommandItems.Count > 0 Then dordaToLoader.AddSite(SecDocCommItem)
            If SecDocCommFolder.CommandItems.Count > 0 Then dordaToLoader.AddSite(SecDocCommFolder)

            ' One detail tab per configured entity type; all tabs share the SelectionChanged
            ' handler, which only fills the list for files and items.
            For Each entity In Settings.SDTab.EnableTabForEntitys
                Dim sel = dordaTo.Vault.Common.Utils.ConvertEntity(entity)
                ' Only the control type is handed over; the host creates the controls.
                Dim VaultTab As New DetailPaneTab(Guid.NewGuid.ToString, "Secondary Documents", sel, GetType(SecDocTab))
                AddHandler VaultTab.SelectionChanged, AddressOf VaultTab_SelectionChanged
                dordaToLoader.AddTab(VaultTab)
            Next

            ' Runs last, so sub-plug-ins get an instance whose settings and commands are already
            ' in place.
            LoadPlugins()
        Catch ex As Exception
            Autodesk.DataManagement.Client.Framework.Forms.Library.ShowError(ex, ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Finds sub-plug-in types by the interface name and namespace passed in, then activates each
    ''' with this instance so it can subscribe to the collect events; the cast expects every
    ''' returned object to implement the nested interface.
    ''' </summary>
    Private Sub LoadPlugins()
        PlugIns = PlugInManager.GetPlugIns(dordaToLoader.PlugInDllLocalPath, "IiToolsVaultExplorerSecDocManagerPlugIn", "dordaTo.Vault.Explorer.PlugIn.SecDocManager")
        For Each plug In Me.PlugIns
            CType(plug, IiToolsVaultExplorerSecDocManagerPlugIn).Activate(Me)
        Next
    End Sub

    ''' <summary>
    ''' Builds one command item for a collector on one site. Description and Hint carry the display
    ''' name, and CopySecDocs later finds the collector again from Description plus the selection
    ''' type, so two collectors sharing a name and entity type resolve to the first one.
    ''' </summary>
    Private Sub AddSecDocButton(ByVal secDocCollector As SDCollector, ByVal commandSite As CommandSite)
        Dim cmdItem As New CommandItem(Guid.NewGuid().ToString(), secDocCollector.DisplayName)
        cmdItem.Description = secDocCollector.DisplayName
        cmdItem.Hint = secDocCollector.DisplayName
        ' The icon is loaded before the entity check; a missing icon file throws here and ends
        ' Activate.
        cmdItem.Image = Image.FromFile(IO.Path.Combine(dordaToLoader.PlugInConfigFileCentralPath, secDocCollector.IconName))
        cmdItem.MultiSelectEnabled = secDocCollector.MultiSelectEnabled
        Dim sels As New List(Of SelectionTypeId)
        For Each sel In secDocCollector.EnableCommandForEntitys
            ' Compares the site's entity class id with the name of each enabled entity type,
            ' ignoring case; only matching types become navigation types.
            If commandSite.Location.EntityClassId.ToUpper = sel.ToString.ToUpper Then sels.Add(dordaTo.Vault.Common.Utils.ConvertEntity(sel))
        Next
        ' Not enabled for this site: the loaded image is released and nothing is added.
        If sels.Count = 0 Then
            cmdItem.Image.Dispose()
            Exit Sub
        End If
        cmdItem.NavigationTypes = sels.ToArray
        cmdItem.ToolbarPaintStyle = PaintStyle.TextAndGlyph
        ' Every command item shares CopySecDocs as its handler.
        AddHandler cmdItem.Execute, AddressOf CopySecDocs
        PlugInCommands.Add(cmdItem)
        commandSite.AddCommand(cmdItem)
    End Sub

#Region " OnSecDocCollect "

    ''' <summary>
    ''' Raised Before downloading with the file list and Nothing for paths, and After with the
    ''' downloaded paths. The lists are passed ByRef, so a Before handler that edits or replaces the
    ''' file list changes what gets downloaded.
    ''' </summary>
    Public Event OnSecDocCollect(ByRef _sd As SDCollector, ByRef _sdFiles As List(Of File), ByRef _sdPhys As List(Of String), ByVal BeforeOrAfter As BeforeOrAfter)
    ''' <summary>
    ''' Raised after the selection is loaded from Vault and before collecting; OnSecDocCollectPost
    ''' fires at the end of a run that didn't throw, for both copy and delete.
    ''' </summary>
    Public Event OnSecDocCollectPre(ByRef _sd As SDCollector, ByRef _selectedEnts() As VaultEntity)
    Public Event OnSecDocCollectPost(ByRef _sd As SDCollector, ByRef _selectedEnts() As VaultEntity)

    ''' <summary>
    ''' Handler for every context-menu command. It resolves the collector, loads the selected
    ''' entities by type, collects their secondary documents and either downloads them or, for a
    ''' collector with Delete set, deletes them after confirmation. Only the first selected entry's
    ''' type is checked; the whole selection is loaded with that type's service.
    ''' </summary>
    Private Sub CopySecDocs(ByVal sender As Object, ByVal e As CommandItemEventArgs)
        'Check if selection is empty
        If e.Context.CurrentSelectionSet Is Nothing OrElse e.Context.CurrentSelectionSet.Count = 0 Then Exit Sub

        Try
            ' The sender's Description is the collector's display name, set in AddSecDocButton;
            ' together with the selection type it picks the collector, and a miss throws and is
            ' shown as an error.
            Dim sdc As SDCollector = GetSecDocCollector(CType(sender, CommandItem).Description, Settings.SDCollectors, e.Context.CurrentSelectionSet.First().TypeId)

            ' Delete routine: it deduplicates by master id so a file reached through several
            ' versions is deleted once, and asks for confirmation. It then deletes each file from
            ' its folder, writes the deleted paths to a report file in the temp folder and opens
            ' that file with the shell.
            Dim delegSD = Sub(fls As List(Of File))
                              Dim flc As New List(Of File)
                              For Each f In fls
                                  ' Keeps the first File per master id; for example, versions 3
                                  ' and 5 of one file count as a single delete.
                                  If Not flc.Any(Function(viz) viz.MasterId = f.MasterId) Then flc.Add(f)
                              Next
                              If flc.Count > 0 Then
                                  If MsgBox("Continue Delete " & flc.Count & " Sec Doc(s)?", MsgBoxStyle.YesNo, "Sec Doc Delete") = MsgBoxResult.Yes Then
                                      Dim secdocReportDeleted As String = "Deleted Sec Doc's" & Environment.NewLine & Environment.NewLine
                                      For Each sd In flc
                                          ' The folder path is read after each delete, so the
                                          ' report lists the folder full name plus the file name
                                          ' for every deleted file.
                                          dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.DeleteFileFromFolderUnconditional(sd.MasterId, sd.FolderId)
                                          secdocReportDeleted &= dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetFolderById(sd.FolderId).FullName & "/" & sd.Name & Environment.NewLine
                                      Next
                                      MsgBox("Successfully deleted: " & flc.Count & " Sec Doc(s)", MsgBoxStyle.Information, "")
                                      Dim fTempReportPath As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "Deleted_Sec_Docs.txt")
                                      ' An earlier report is removed so that AppendAllText starts
                                      ' a fresh file.
                                      If IO.File.Exists(fTempReportPath) Then dordaTo.Common.Misc.DeleteFile(fTempReportPath)
                                      IO.File.AppendAllText(fTempReportPath, secdocReportDeleted)
                                      ' Opens the report with whatever application the shell
                                      ' associates with .txt.
                                      System.Diagnostics.Process.Start(fTempReportPath)
                                  End If
                              Else
                                  MsgBox("Found No Sec Docs to delete", MsgBoxStyle.Information, "")
                              End If
                          End Sub

            Dim selSecDoc = New List(Of File)

            'Get selection type and Entitys and parse output
            Dim selectedEnts = New List(Of VaultEntity)
            ' Must be set before GetSecDocs, because the File overload reads it. Folder selections
            ' store Folder here, so they never take the file-relation recursion path even when
            ' Recurce is set.
            currentEnvironment = e.Context.CurrentSelectionSet.First().TypeId

            If e.Context.CurrentSelectionSet.First().TypeId = SelectionTypeId.File Then
                ' Ids from a file selection are master ids, so the latest version of each file is
                ' loaded.
                Dim files = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLatestFilesByMasterIds((From i In e.Context.CurrentSelectionSet Select i.Id).ToArray)
                files.ToList.ForEach(Sub(et) selectedEnts.Add(New VaultEntity(dordaToLoader.VaultUtils, et)))
                RaiseEvent OnSecDocCollectPre(sdc, selectedEnts.ToArray)
                ' For a delete collector activeOnly is False, so associations from every version
                ' of each parent are kept, not just those of the loaded version.
                selSecDoc = GetSecDocs(files.ToArray, sdc, Not sdc.Delete)
            ElseIf e.Context.CurrentSelectionSet.First().TypeId = SelectionTypeId.Item Then
                ' Item ids are loaded directly; the Item overload of GetSecDocs expands them to
                ' their files.
                Dim items = dordaToLoader.VaultUtils.Connection.WebServiceManager.ItemService.GetItemsByIds((From s In e.Context.CurrentSelectionSet Select s.Id).ToArray)
                items.ToList.ForEach(Sub(et) selectedEnts.Add(New VaultEntity(dordaToLoader.VaultUtils, et)))
                RaiseEvent OnSecDocCollectPre(sdc, selectedEnts.ToArray)
                selSecDoc = GetSecDocs(items.ToArray, sdc, Not sdc.Delete)
            ElseIf e.Context.CurrentSelectionSet.First().TypeId = SelectionTypeId.Folder Then
                ' The Folder overload gathers the folders' files, then goes through the File
                ' overload.
                Dim folders = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetFoldersByIds((From i In e.Context.CurrentSelectionSet Select i.Id).ToArray)
                folders.ToList.ForEach(Sub(et) selectedEnts.Add(New VaultEntity(dordaToLoader.VaultUtils, et)))
                RaiseEvent OnSecDocCollectPre(sdc, selectedEnts.ToArray)
                selSecDoc = GetSecDocs(folders.ToArray, sdc, Not sdc.Delete)
            End If

            If Not sdc.Delete Then
                Dim secDocsPhysical As List(Of String)
                ' selSecDoc is passed ByRef, so a Before handler can change the list that
                ' DownloadSecDocs receives; After sees the downloaded and renamed paths.
                RaiseEvent OnSecDocCollect(sdc, selSecDoc, Nothing, BeforeOrAfter.Before)
                secDocsPhysical = DownloadSecDocs(selSecDoc.ToArray, sdc, e.Context.CurrentSelectionSet)
                RaiseEvent OnSecDocCollect(sdc, selSecDoc, secDocsPhysical, BeforeOrAfter.After)
            Else
                ' Delete collectors skip the download and the OnSecDocCollect events; only the
                ' delete routine runs.
                delegSD.Invoke(selSecDoc)
            End If
            RaiseEvent OnSecDocCollectPost(sdc, selectedEnts.ToArray)
        Catch ex As Exception
            Autodesk.DataManagement.Client.Framework.Forms.Library.ShowError(ex, ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loops over a copy because secDocsPhysical is changed inside the loop. Each moved path is
    ''' removed from the list, case-insensitively, and its new path is added at the end, so the
    ''' list order changes. Each namer runs over the paths as they were before renaming began,
    ''' skipping those an earlier namer has already moved.
    ''' </summary>
    Public Sub SDRename(ByRef secDocsPhysical As List(Of String), ByVal SDNamers As List(Of SDNamer), ByVal ents() As File)

        ' With no namers, both the path list and the rename map are left untouched.
        If SDNamers.Any Then
            Dim secDocsPhysClone As New List(Of String)
            ' Snapshot of the paths before any namer runs; the inner loop walks it while
            ' secDocsPhysical changes.
            secDocsPhysClone.AddRange(secDocsPhysical.ToArray)

            For Each SDCNamer In SDNamers
                For Each sdp In secDocsPhysClone
                    ' A namer only handles paths whose extension matches its extension list.
                    If Not dordaTo.Common.Misc.ValidateExtentionCondition(SDCNamer.SDExtensions, sdp) Then Continue For
                    ' A path gone from the live list was already moved by an earlier namer. Only
                    ' original paths are walked, so each file is moved by at most one namer per
                    ' call.
                    If Not secDocsPhysical.Contains(sdp) Then Continue For

                    ' Matches a downloaded path to its File by name, ignoring case, and a path
                    ' renamed by an earlier call to the File it was renamed from.
                    Dim viz = ents.FirstOrDefault(Function(f) f.Name.ToUpper = IO.Path.GetFileName(sdp).ToUpper)
                    If viz Is Nothing Then viz = SecDocsRenamed(sdp.ToUpper)

                    ' Only the first parent is used, both for the parent conditions and as the
                    ' entity the name schema reads.
                    Dim SecDocParentsBySecDoc = dordaToLoader.VaultUtils.GetParentsBySecDoc(viz, False)
                    If SecDocParentsBySecDoc.Any Then

                        ' If the parent fails this namer's conditions the file stays where it is,
                        ' and a later namer may still move it.
                        If dordaToLoader.VaultUtils.ValidatePropertyConditions(SecDocParentsBySecDoc.First, SDCNamer.ParentPropertyConditionLists) Then
                            Dim parentEnt As New VaultEntity(dordaToLoader.VaultUtils, SecDocParentsBySecDoc.First)
                            Dim TargetFolder As String = String.Empty
                            ' An empty target keeps the file in its current folder, so only the
                            ' name changes.
                            If String.IsNullOrWhiteSpace(SDCNamer.Target) Then
                                TargetFolder = IO.Path.GetDirectoryName(sdp)
                            Else
                                TargetFolder = SDCNamer.Target
                            End If
                            ' DFStruct mirrors the parent's Vault folder under the target. For
                            ' example, parent "$/Designs/A/part.ipt" becomes
                            ' "/Designs/A/part.ipt", its directory "\Designs\A", and target
                            ' "C:\Out" gives "C:\Out\Designs\A"; the parts are joined by plain
                            ' concatenation.
                            If SDCNamer.DFStruct Then
                                Dim vaultParentFolderPath As String = Replace(parentEnt.VaultFullName, "$", "")
                                vaultParentFolderPath = IO.Path.GetDirectoryName(vaultParentFolderPath)
                                TargetFolder &= vaultParentFolderPath
                            End If
                            ' The name schema builds the full target path from the downloaded
                            ' path, the parent's properties and the chosen folder.
                            Dim targetPath As String = dordaTo.EF.Vault.Common.Utils.GetFileNameByNameSchema(dordaToLoader.VaultUtils, SDCNamer.NSchema, sdp, parentEnt, TargetFolder)

                            dordaTo.Common.Misc.MoveFileToTargetFolder(sdp, targetPath)
                            ' Recorded under the new path so that a later SDRename call, such as
                            ' the SDAsk pass, can map the renamed file back to its File once its
                            ' name no longer matches.
                            SecDocsRenamed(targetPath.ToUpper) = viz

                            ' Removal ignores case, matching how the map is keyed; the new path
                            ' goes to the end of the list.
                            secDocsPhysical.RemoveAll(Function(s) s.ToUpper = sdp.ToUpper)
                            secDocsPhysical.Add(targetPath)
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns collected Files into local files. It downloads them to temp, applies watermarks and
    ''' runs the configured namers, optionally asks the user for one more naming, then zips the
    ''' files or copies them to the clipboard, reports and optionally prints. Returns the final
    ''' local paths, or an empty list when the user cancels the naming dialog.
    ''' </summary>
    Private Function DownloadSecDocs(ByVal ents() As File, ByVal SDC As SDCollector, Optional currentSelectionSet As IEnumerable(Of ISelection) = Nothing) As List(Of String)

        Dim sdpTempList As New List(Of String)
        ' Only the naming dialog's OpenTarget turns this on; without SDAsk the result folder is
        ' never opened.
        Dim ShowResults As Boolean = False

        ' Empty input skips all processing and only reports 0 found.
        If ents.Count <> 0 Then

            'Acquire secondary Documents
            AcquireFiles(ents.ToList).ForEach(Sub(f) sdpTempList.Add(f.LocalPath.FullPath))

            ' Each watermarker runs over every downloaded path with a matching extension, so two
            ' watermarkers on one extension stamp the same file twice, in config order.
            For Each sdw As SDWatermarker In SDC.SDWatermarkers
                For Each sdp In sdpTempList
                    If Not dordaTo.Common.Misc.ValidateExtentionCondition(sdw.SDExtensions, sdp) Then Continue For
                    ' This runs before SDRename, so the downloaded names still equal the Vault
                    ' file names and the lookup by name can find them.
                    Dim SDW_Viz As File = ents.First(Function(x) x.Name.ToUpper = IO.Path.GetFileName(sdp).ToUpper)
                    Dim SecDocParentsBySecDoc = dordaToLoader.VaultUtils.GetParentsBySecDoc(SDW_Viz, False)
                    If SecDocParentsBySecDoc.Any Then
                        If dordaToLoader.VaultUtils.ValidatePropertyConditions(SecDocParentsBySecDoc.First, sdw.ParentPropertyConditionLists) Then
                            Dim parentEnt As New VaultEntity(dordaToLoader.VaultUtils, SecDocParentsBySecDoc.First)

                            ' PDFWaterMarker's settings are shared, so they are set from this
                            ' watermarker right before each write.
                            PDFWaterMarker.FontSize = sdw.FontSize
                            PDFWaterMarker.TextUnderContent = sdw.TextUnderContent
                            PDFWaterMarker.FontColor = sdw.FontColor
                            PDFWaterMarker.Font = sdw.Font
                            PDFWaterMarker.Opacity = sdw.Opacity
                            PDFWaterMarker.Angle = sdw.Angle

                            ' The target path from the watermarker's schema is passed to
                            ' WriteToPdf along with the source file.
                            Dim targetPath As String = dordaTo.EF.Vault.Common.Utils.GetFileNameByNameSchema(dordaToLoader.VaultUtils, sdw.NSchema, sdp, parentEnt, Nothing)
                            ' Clears read-only and other attributes so the downloaded file can be
                            ' overwritten with the stamped bytes.
                            IO.File.SetAttributes(sdp, IO.FileAttributes.Normal)

                            Dim bm = PDFWaterMarker.WriteToPdf(New IO.FileInfo(sdp), targetPath)
                            If bm Is Nothing Then
                                Throw New ApplicationException(String.Format("Unable to watermark PDF file: {0}", sdp))
                            Else
                                ' The returned bytes replace the downloaded file in place, so the
                                ' path in sdpTempList stays valid; a Nothing result from the
                                ' writer ends the whole run with an exception.
                                IO.File.WriteAllBytes(sdp, bm)
                            End If

                        End If
                    End If
                Next

            Next

            ' Renaming comes after watermarking; paths may move, and their order in the list
            ' changes.
            SDRename(sdpTempList, SDC.SDNamers, ents)

            ' The dialog is seeded with the first parent of the first File and with the first path
            ' as a sample; OK applies the user's namer to every path.
            If SDC.SDAsk Then
                Dim SecDocParentsBySecDoc = dordaToLoader.VaultUtils.GetParentsBySecDoc(ents.First, False)
                Dim f As New frmSDNamer(dordaToLoader, SDC, New VaultEntity(dordaToLoader.VaultUtils, SecDocParentsBySecDoc.First), sdpTempList.First)
                f.ShowDialog()

                If f.DialogResult = DialogResult.OK Then
                    ShowResults = f.SDNamer.OpenTarget
                    ' The dialog's namer goes through SDRename like the configured ones, relying
                    ' on SecDocsRenamed for files that were already renamed above.
                    SDRename(sdpTempList, New List(Of SDNamer) From {f.SDNamer}, ents)
                    Dim sdpTempListOut As New List(Of String)
                    ' After renaming, only paths ending in one of the namer's extensions are kept,
                    ' each moved again to a prefix/suffix variant of its name. Other paths drop
                    ' out of the result, although their files stay on disk.
                    For Each sd As String In sdpTempList

                        ' EndsWith is applied to upper-cased text on both sides, so ".PDF" and
                        ' ".pdf" both match.
                        If f.SDNamer.SDExtensions.Any(Function(_sde) sd.ToUpper.EndsWith(_sde.Extension.ToUpper)) Then

                            Dim sdpTempTarget As String = dordaTo.EF.Vault.Common.Utils.GetPrefixSuffix(sd, f.SDNamer)
                            dordaTo.Common.Misc.MoveFileToTargetFolder(sd, sdpTempTarget)
                            sdpTempListOut.Add(sdpTempTarget)

                        End If
                    Next
                    sdpTempList.Clear()
                    sdpTempList.AddRange(sdpTempListOut.ToArray)
                Else
                    ' Cancelling returns an empty list at once: no zip, clipboard, message or
                    ' print.
                    sdpTempList.Clear()
                    Return sdpTempList
                End If
            End If


            ' The zip is named after the first selected entry's label when a selection is given,
            ' otherwise after the first File. It is written to the temp folder, replacing an
            ' earlier zip of the same name.
            If SDC.ZipIT Then
                Dim fNameZip As String = ents(0).Name & ".zip"
                If Not currentSelectionSet Is Nothing Then
                    fNameZip = currentSelectionSet.First.Label & ".zip"
                End If
                Dim fFullTempPathZip As String = IO.Path.Combine(IO.Path.GetTempPath, fNameZip)
                dordaTo.Common.Misc.DeleteFile(fFullTempPathZip)
                dordaTo.Common.Misc.ZipFiles(sdpTempList, fFullTempPathZip, True)
            Else
                ' Without zipping, the local files are placed on the clipboard.
                dordaTo.Common.Misc.AddFilesToClipboard(sdpTempList.ToArray)
            End If

            ' The count is of the final list; for example, 4 downloads with a dialog that keeps
            ' only PDFs might report 2.
            Dim result As String = "Done collecting secondary documents. " & sdpTempList.Count & " found."
            ' The folder is shown only when the first result lies outside the temp folder, that
            ' is, when a namer moved it elsewhere.
            If sdpTempList.Any Then
                If Not sdpTempList.First.ToUpper.StartsWith(My.Computer.FileSystem.SpecialDirectories.Temp.ToUpper) Then
                    result &= Environment.NewLine & "Download folder: " & IO.Path.GetDirectoryName(sdpTempList.First)
                End If
            End If
            MsgBox(result, MsgBoxStyle.Information, "Secondary Document Search Result")
            If ShowResults AndAlso sdpTempList.Any Then
                System.Diagnostics.Process.Start(IO.Path.GetDirectoryName(sdpTempList.First))
            End If
            ' After one confirmation, each final path is sent to the collector's printer.
            If SDC.PrintIT Then
                Dim resPrint = MsgBox("Continue with print?", MsgBoxStyle.OkCancel, "")
                If resPrint = MsgBoxResult.Ok Then
                    sdpTempList.ForEach(Sub(sc) dordaTo.Common.Misc.PrintPDF(sc, SDC.PrintITPrinter))
                End If
            End If
        Else
            MsgBox("Done collecting secondary documents. " & sdpTempList.Count & " found.", MsgBoxStyle.Information, "Secondary Document Search Result")
        End If

        ' Every returned path ends with normal attributes.
        sdpTempList.ForEach(Sub(s) IO.File.SetAttributes(s, IO.FileAttributes.Normal))
        Return sdpTempList
    End Function

    ''' <summary>
    ''' Downloads exactly the given file iterations to the temp folder, overwriting local copies and
    ''' gathering no related files. A cancelled run or any file not acquired successfully throws the
    ''' same message, so callers get either all results or an exception.
    ''' </summary>
    Private Function AcquireFiles(ByVal fls As List(Of File)) As List(Of FileAcquisitionResult)

        Dim errorMsg = "Some or all files failed download"

        Dim fas As New AcquireFilesSettings(dordaToLoader.VaultUtils.Connection, True)
        ' Downloads land in the user's temp folder, which DownloadSecDocs later checks to decide
        ' whether to show a download folder.
        fas.LocalPath = New Autodesk.DataManagement.Client.Framework.Currency.FolderPathAbsolute(My.Computer.FileSystem.SpecialDirectories.Temp)

        ' Never syncs with a remote site first; ForceOverwriteAll replaces earlier downloads of
        ' the same name.
        fas.OptionsResolution.SyncWithRemoteSiteSetting = AcquireFilesSettings.SyncWithRemoteSite.Never
        fas.OptionsResolution.OverwriteOption = AcquireFilesSettings.AcquireFileResolutionOptions.OverwriteOptions.ForceOverwriteAll
        fas.DefaultAcquisitionOption = AcquireFilesSettings.AcquisitionOption.Download

        ' All relationship gathering is off, so children, parents and library files of the
        ' secondary documents are not downloaded with them.
        fas.OptionsRelationshipGathering.FileRelationshipSettings.IncludeChildren = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.IncludeLibraryContents = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.IncludeParents = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.IncludeRelatedDocumentation = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.RecurseChildren = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.RecurseParents = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.ReleaseBiased = False
        fas.OptionsRelationshipGathering.FileRelationshipSettings.VersionGatheringOption = VersionGatheringOption.Actual

        fas.AddEntityToAcquire(From f In fls Select New Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities.FileIteration(dordaToLoader.VaultUtils.Connection, f))
        Dim FileAcquisitionResults = dordaToLoader.VaultUtils.Connection.FileManager.AcquireFiles(fas)

        If FileAcquisitionResults.IsCancelled Then
            Throw New Exception(errorMsg)
        End If

        If FileAcquisitionResults.FileResults.Any(Function(fr) fr.Status <> FileAcquisitionResult.AcquisitionStatus.Success) Then
            Throw New Exception(errorMsg)
        End If
        Return FileAcquisitionResults.FileResults.ToList
    End Function

    ''' <summary>
    ''' Public entry for items. It collects the file ids attached to each item and, when Recurce is
    ''' set, to every BOM child item, then loads those files and returns their secondary documents
    ''' through GetDesignVizAssoc. Items never take the file-relation path of the File overload.
    ''' </summary>
    Public Function GetSecDocs(ByVal ents() As Item, ByVal SDC As SDCollector, Optional ByVal activeOnly As Boolean = True) As List(Of File)
        Dim ids As New List(Of Long)
        ents.ToList.ForEach(Sub(it) dordaToLoader.VaultUtils.GetItemFileIds(it.Id).ForEach(Sub(id) ids.Add(id)))
        If SDC.Recurce Then
            ' True asks the item service for the BOM recursively, so children of children are
            ' included; Nothing is treated as no BOM.
            Dim bomAssocs = dordaToLoader.VaultUtils.Connection.WebServiceManager.ItemService.GetItemBOMAssociationsByItemIds((From ent In ents Select ent.Id).ToArray, True)
            If Not bomAssocs Is Nothing Then
                For Each bomAssoc In bomAssocs
                    For Each fileId In dordaToLoader.VaultUtils.GetItemFileIds(bomAssoc.CldItemID)
                        ids.Add(fileId)
                    Next
                Next
            End If
        End If
        ' Ids may repeat when items share files; GetDesignVizAssoc removes duplicates by id.
        Dim fls = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetFilesByIds(ids.ToArray)
        Return GetDesignVizAssoc(fls.ToList, SDC, activeOnly)
    End Function

    ''' <summary>
    ''' Raised around the relation walk of the File overload: Pre once with the input files, Before
    ''' and After once per file, then Post with all collected documents.
    ''' </summary>
    Public Event OnSecDocCollectFileRecurcePre(ByRef _sd As SDCollector, ByVal _ents() As File)
    Public Event OnSecDocCollectFileRecurcePost(ByRef _sd As SDCollector, ByVal _ents() As File, ByVal _allSDS As List(Of File))
    ''' <summary>
    ''' Before passes Nothing for the list; After passes the files that passed the conditions ByRef,
    ''' so a handler can change what is added for that file.
    ''' </summary>
    Public Event OnSecDocCollectFileRecurce(ByRef _sd As SDCollector, ByRef _sdFiles As List(Of File), ByRef _fr As EF.Vault.Common.FileRelations, ByVal BeforeOrAfter As BeforeOrAfter)

    ''' <summary>
    ''' Two ways to collect for files. With Recurce set in a File run, each file's dependencies and
    ''' related files are walked through FileRelations, and their visualizations are filtered by
    ''' parent and secondary-document conditions. Otherwise the files go to GetDesignVizAssoc, which
    ''' looks only at the files' own visualizations.
    ''' </summary>
    Private Function GetSecDocs(ByVal ents() As File, ByVal SDC As SDCollector, Optional ByVal activeOnly As Boolean = True) As List(Of File)
        Dim secDocs As New List(Of File)

        If SDC.Recurce AndAlso currentEnvironment = SelectionTypeId.File Then
            RaiseEvent OnSecDocCollectFileRecurcePre(SDC, ents)
            For Each x In ents
                ' One FileRelations per input file, always on actual versions.
                Dim FR As New EF.Vault.Common.FileRelations(dordaToLoader.VaultUtils, x, VersionGatheringOption.Actual, dordaToLoader.PlugInDllLocalPath, Nothing, Nothing)
                RaiseEvent OnSecDocCollectFileRecurce(SDC, Nothing, FR, BeforeOrAfter.Before)

                Dim RelAssocs As New List(Of FileAssoc)

                ' Visualization associations of dependencies and related files, limited to active
                ' ones when activeOnly is set.
                RelAssocs.AddRange(FR.DependenciesDesignVizualizations(activeOnly))
                RelAssocs.AddRange(FR.RelatedsDesignVizualizations(activeOnly))

                ' Parents are taken from active associations regardless of activeOnly,
                ' deduplicated by id, and checked once against the parent conditions.
                Dim SecDocParentsBySecDoc = (From d In FR.DependenciesDesignVizualizations(True) Select d.ParFile).ToList
                SecDocParentsBySecDoc.AddRange((From d In FR.RelatedsDesignVizualizations(True) Select d.ParFile).ToArray)
                RemoveDuplicates(SecDocParentsBySecDoc)
                Dim SDParents = EF.Vault.Common.Performance.ValidatePropertyConditions(dordaToLoader.VaultUtils, SecDocParentsBySecDoc.ToArray, SDC.ParentPropertyConditionLists, True)

                Dim secDocCandidates As New List(Of File)

                ' Attachments are added without the parent check; they still have to pass the
                ' secondary-document conditions.
                If SDC.IncludeAttachments Then

                    secDocCandidates.AddRange(FR.DependenciesAttachments)
                    secDocCandidates.AddRange(FR.RelatedsAttachments)

                End If

                ' Keeps only associations whose parent passed the parent conditions, matched
                ' by master id.
                RelAssocs.RemoveAll(Function(d) Not SDParents.Any(Function(p) CType(p.Key.Ent, File).MasterId = d.ParFile.MasterId))
                secDocCandidates.AddRange((From d In RelAssocs Select d.CldFile).ToArray)
                ' Only candidates that pass the secondary-document conditions stay; the keys of
                ' the result carry the Files.
                Dim dVizs = EF.Vault.Common.Performance.ValidatePropertyConditions(dordaToLoader.VaultUtils, secDocCandidates.ToArray, SDC.SDPropertyConditionLists, True)
                Dim dFiles = (From d In dVizs.Keys Select CType(d.Ent, File)).ToList

                RaiseEvent OnSecDocCollectFileRecurce(SDC, dFiles, FR, BeforeOrAfter.After)
                secDocs.AddRange(dFiles)
            Next
            RaiseEvent OnSecDocCollectFileRecurcePost(SDC, ents, secDocs)
        Else
            secDocs.AddRange(GetDesignVizAssoc(ents.ToList, SDC, activeOnly).ToArray)
        End If
        Return secDocs
    End Function

    ''' <summary>
    ''' Removes repeated Files by Id, keeping one of each. An id is recorded whenever the number of
    ''' its other copies in the list differs from how often it is already recorded, so each id ends
    ''' up recorded once per surplus copy. For [A, A, A, B], the first A sees 2 vs 0 and is
    ''' recorded, the second sees 2 vs 1 and is recorded, the third sees 2 vs 2, and B sees 0 vs 0.
    ''' The two removals of the first A leave [A, B].
    ''' </summary>
    Private Sub RemoveDuplicates(ByRef fls As List(Of File))
        Dim dupl As New List(Of Long)
        For Each f As File In fls
            If fls.Where(Function(fl) fl.Id = f.Id).Count - 1 <> dupl.Where(Function(i) i = f.Id).Count Then
                dupl.Add(f.Id)
            End If
        Next
        ' Removal happens after the loop, because changing a list inside a For Each over it
        ' throws.
        For Each d In dupl
            Dim dupFile As File = fls.First(Function(f) f.Id = d)
            fls.Remove(dupFile)
        Next
    End Sub

    ''' <summary>
    ''' With Recurce set, all subfolders at any depth are added. The latest files of every folder
    ''' are gathered, plus, with IncludeLinks, files linked into those folders, and the File
    ''' overload then collects their secondary documents. A run started from a folder selection
    ''' leaves currentEnvironment at Folder, so that overload takes the direct visualization path.
    ''' </summary>
    Private Function GetSecDocs(ByVal ents() As Folder, ByVal SDC As SDCollector, Optional ByVal activeOnly As Boolean = True) As List(Of File)
        Dim folderFiles As New List(Of File)
        Dim ids As New List(Of Long)
        ents.ToList.ForEach(Sub(e) ids.Add(e.Id))
        If SDC.Recurce Then
            ' True requests subfolders recursively; each returned entry carries a Folders array
            ' that may be Nothing.
            Dim subFolders = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetFoldersByParentIds(ids.ToArray, True)
            If Not subFolders Is Nothing Then
                subFolders.ToList.ForEach(Sub(e)
                                              If Not e.Folders Is Nothing Then
                                                  e.Folders.ToList.ForEach(Sub(subFolder)
                                                                               ids.Add(subFolder.Id)
                                                                           End Sub)
                                              End If
                                          End Sub)
            End If
        End If
        ' Each result entry groups files by folder; entries without files are skipped.
        Dim fls = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLatestFilesByFolderIds(ids.ToArray, False)
        If Not fls Is Nothing Then
            fls.ToList.ForEach(Sub(fa)
                                   If Not fa.Files Is Nothing Then
                                       folderFiles.AddRange(fa.Files)
                                   End If
                               End Sub)
        End If
        If SDC.IncludeLinks Then
            ' Only links whose target is a file are requested; their target ids are loaded as
            ' files and appended, so linked files count like folder contents.
            Dim lnks = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLinksByParentIds(ids.ToArray, {VaultEntityType.File.ToString})
            If Not lnks Is Nothing Then
                Dim linkedFiles = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetFilesByIds((From l In lnks Select l.ToEntId).ToArray)
                folderFiles.AddRange(linkedFiles)
            End If
        End If
        Return GetSecDocs(folderFiles.ToArray, SDC, activeOnly)
    End Function

    ''' <summary>
    ''' Finds secondary documents as the visualization attachments of the given files. The files are
    ''' deduplicated and checked against the parent conditions, and only those that pass are looked
    ''' up by master id. Associations are kept only for passing parents and, with activeOnly, only
    ''' for the exact versions given. Returns the children that pass the secondary-document
    ''' conditions, after any parent attachments.
    ''' </summary>
    Private Function GetDesignVizAssoc(ByVal fls As List(Of File), ByVal SDC As SDCollector, Optional ByVal activeOnly As Boolean = True) As List(Of File)

        ' Duplicates by id are dropped before the parent check, so each parent is validated once.
        RemoveDuplicates(fls)

        'Check parents for matching property conditions
        Dim SecDocParentsBySecDoc = EF.Vault.Common.Performance.ValidatePropertyConditions(dordaToLoader.VaultUtils, fls.ToArray(), SDC.ParentPropertyConditionLists, True)

        ' Get secondary documents via design visualizations
        Dim RelationshipAssocs As New List(Of FileAssoc)
        ' With no passing parent, no visualizations are looked up.
        If SecDocParentsBySecDoc.Count <> 0 Then
            ' The lookup is by master id, so visualizations attached to any version of a parent
            ' come back; entries and their association lists may be Nothing and are skipped.
            Dim dViz = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetDesignVisualizationAttachmentsByFileMasterIds((From kvp In SecDocParentsBySecDoc Select CType(kvp.Key.Ent, File).MasterId).ToArray)
            If Not dViz Is Nothing Then
                For Each Viz In dViz
                    If Not Viz Is Nothing Then
                        If Not Viz.FileAssocs Is Nothing Then
                            For Each x In Viz.FileAssocs
                                RelationshipAssocs.Add(x)
                            Next
                        End If
                    End If
                Next
            End If
        End If

        'Get Attachments via parent
        Dim secdocs As New List(Of File)

        If SDC.IncludeAttachments Then
            ' Attachments of passing parents are added directly, without the secondary-document
            ' conditions.
            Dim secDocsAtt = dordaToLoader.VaultUtils.GetAttachements((From p In SecDocParentsBySecDoc Select CType(p.Key.Ent, File)).ToArray, True)
            If secDocsAtt.Any Then
                secdocs.AddRange(secDocsAtt.ToArray)
            End If
        End If

        ' Drops associations whose parent master id is not among the passing parents.
        RelationshipAssocs.RemoveAll(Function(d) Not SecDocParentsBySecDoc.Any(Function(p) CType(p.Key.Ent, File).MasterId = d.ParFile.MasterId))

        ' Result
        If activeOnly Then RelationshipAssocs.RemoveAll(Function(dvz) Not fls.Any(Function(fl) fl.Id = dvz.ParFile.Id))
        ' With activeOnly, the step above kept only associations whose parent Id equals one of the
        ' given file Ids; given version 5 of a file, a visualization attached to version 3 is
        ' dropped. The remaining children are then checked against the secondary-document
        ' conditions.
        Dim secDocsO = EF.Vault.Common.Performance.ValidatePropertyConditions(dordaToLoader.VaultUtils, (From d In RelationshipAssocs Select d.CldFile).ToArray, SDC.SDPropertyConditionLists, True)
        secdocs.AddRange(From d In secDocsO Select CType(d.Key.Ent, File))

        Return secdocs
    End Function
#End Region

    Public Sub DeActivate() Implements IiToolsVaultExplorerPlugIn.DeActivate
    End Sub

    ''' <summary>
    ''' Fills the detail tab for a single selected file or item; other selection types leave the tab
    ''' untouched. Results are filtered by the tab's own secondary-document conditions only, without
    ''' parent conditions, and errors are shown instead of being passed to the host.
    ''' </summary>
    Private Sub VaultTab_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        Try
            If Not e.Context.SelectedObject Is Nothing Then
                If e.Context.SelectedObject.TypeId = SelectionTypeId.File OrElse e.Context.SelectedObject.TypeId = SelectionTypeId.Item Then
                    ' Also updates currentEnvironment, which is shared with the collect commands.
                    currentEnvironment = e.Context.SelectedObject.TypeId
                    SecDocTab = CType(e.Context.UserControl, SecDocTab)
                    ' The list view is built once per tab control and reused on later selections.
                    If SecDocTab.ListView Is Nothing Then
                        RaiseEvent OnListViewCreate(Nothing, BeforeOrAfter.Before)
                        ' Columns come from the tab settings, and rows are File entities.
                        SecDocTab.ListView = New EF.Vault.Common.ListView(dordaToLoader.VaultUtils, Settings.SDTab.Columns, VaultEntityType.File, 500, New dordaTo.Common.Settings.Extension With {.Extension = "dwf"}, ";", True)
                        SecDocTab.ListView.Dock = DockStyle.Fill
                        SecDocTab.Controls.Add(SecDocTab.ListView)
                        RaiseEvent OnListViewCreate(SecDocTab.ListView, BeforeOrAfter.After)
                    End If
                    ' Old rows are cleared before each fill, so an empty result shows an empty
                    ' list.
                    SecDocTab.ListView.Items.Clear()
                    If (e.Context.SelectedObject.TypeId = SelectionTypeId.File) Then
                        ' The selected id is a master id, so the latest version is shown.
                        Dim result As File = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLatestFileByMasterId(e.Context.SelectedObject.Id)
                        Dim secDocs As List(Of File)
                        ' ShowAllVersions includes visualizations from every version, which can
                        ' repeat Files, so they are deduplicated; otherwise only active ones are
                        ' listed.
                        If Settings.SDTab.ShowAllVersions Then
                            secDocs = dordaToLoader.VaultUtils.GetDesignVizAssoc(result, False, Settings.SDTab.IncludeAttachments).ToList
                            EF.Vault.Common.Utils.RemoveDuplicates(secDocs)
                        Else
                            secDocs = dordaToLoader.VaultUtils.GetDesignVizAssoc(result, True, Settings.SDTab.IncludeAttachments).ToList
                        End If
                        Dim secDocsPassing = EF.Vault.Common.Performance.ValidatePropertyConditions(dordaToLoader.VaultUtils, secDocs.ToArray, Settings.SDTab.SDPropertyConditionLists, True)

                        SecDocTab.ListView.AddItems((From kvp In secDocsPassing Select CType(kvp.Key.Ent, File)).ToArray)
                    End If
                    If (e.Context.SelectedObject.TypeId = SelectionTypeId.Item) Then

                        Dim itemFiles As New List(Of File)
                        ' The item's file ids may be empty; then nothing is loaded and the list
                        ' stays empty.
                        Dim ids = dordaToLoader.VaultUtils.GetItemFileIds(e.Context.SelectedObject.Id)
                        If ids.Any Then
                            Dim result As File() = dordaToLoader.VaultUtils.Connection.WebServiceManager.DocumentService.GetLatestFilesByIds(ids.ToArray)
                            itemFiles.AddRange(result)
                        End If

                        Dim secDocs As New List(Of File)
                        ' For items, only active visualizations are ever shown, whatever
                        ' ShowAllVersions says.
                        itemFiles.ForEach(Sub(f) secDocs.AddRange(dordaToLoader.VaultUtils.GetDesignVizAssoc(f, True, Settings.SDTab.IncludeAttachments).ToArray))
                        Dim secDocsPassing = EF.Vault.Common.Performance.ValidatePropertyConditions(dordaToLoader.VaultUtils, secDocs.ToArray, Settings.SDTab.SDPropertyConditionLists, True)

                        SecDocTab.ListView.AddItems((From kvp In secDocsPassing Select CType(kvp.Key.Ent, File)).ToArray)
                    End If
                End If
            End If
        Catch ex As Exception
            Autodesk.DataManagement.Client.Framework.Forms.Library.ShowError(ex, ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Collects and downloads for a menu click of the EF views, showing an error as the
    ''' host's commands do. No selection is passed, so a zip is named after the first file.
    ''' </summary>
    Private Sub CollectAndDownload(ByVal collect As Func(Of List(Of File)), ByVal sdc As SDCollector)
        Try
            ' Collecting runs inside the delegate here, so collection errors are caught and shown
            ' just like download errors.
            DownloadSecDocs(collect().ToArray, sdc, Nothing)
        Catch ex As Exception
            Autodesk.DataManagement.Client.Framework.Forms.Library.ShowError(ex, ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a "Secondary Documents" menu to a list-view tab, with one entry per collector
    ''' regardless of the entity types that collector is enabled for. A click reads the selected
    ''' rows' VaultEntity tags as Files, sets currentEnvironment to File, then collects and
    ''' downloads through CollectAndDownload.
    ''' </summary>
    Private Sub AddSDCollect(ByVal _tab As TabPage, ByVal _PlugInConfigFileCentralPath As String)
        Dim mainMenuItem As New ToolStripMenuItem("Secondary Documents", My.Resources.Resources.Shortcuts.ToBitmap)
        For Each sdc In Settings.SDCollectors
            ' The entry name joins the tab name and the display name, so each tab gets distinct
            ' menu item names.
            Dim subMenuItem As New ToolStripMenuItem(sdc.DisplayName) With {.Image = Image.FromFile(IO.Path.Combine(_PlugInConfigFileCentralPath, sdc.IconName)), .Name = _tab.Name & "." & sdc.DisplayName}
            AddHandler subMenuItem.Click, Sub()
                                              Dim selectedEnts As New List(Of VaultEntity)
                                              ' Both TabPage kinds are handled; a tab of any other
                                              ' kind yields an empty selection.
                                              If TypeOf _tab Is EF.Vault.Common.TabPage Then
                                                  ' With no selected rows, the click does nothing.
                                                  If CType(_tab, EF.Vault.Common.TabPage).ListView.NothingSelected Then Exit Sub
                                                  For Each rel As ListViewItem In CType(_tab, EF.Vault.Common.TabPage).ListView.SelectedItems
                                                      selectedEnts.Add(CType(rel.Tag, VaultEntity))
                                                  Next
                                              End If
                                              If TypeOf _tab Is dordaTo.EF.Vault.Common.Misc.TabPage Then
                                                  If CType(_tab, dordaTo.EF.Vault.Common.Misc.TabPage).ListView.NothingSelected Then Exit Sub
                                                  For Each rel As ListViewItem In CType(_tab, dordaTo.EF.Vault.Common.Misc.TabPage).ListView.SelectedItems
                                                      selectedEnts.Add(CType(rel.Tag, VaultEntity))
                                                  Next
                                              End If

                                              ' File puts the File overload on the
                                              ' relation-recursion path when the collector has
                                              ' Recurce set.
                                              currentEnvironment = SelectionTypeId.File
                                              CollectAndDownload(Function() GetSecDocs((From ent In selectedEnts Select CType(ent.Ent, File)).ToArray, sdc, True), sdc)
                                          End Sub

            mainMenuItem.DropDownItems.Add(subMenuItem)
            ' The parent menu is attached when its first entry is added, so a tab with no
            ' collectors gets no menu.
            If mainMenuItem.DropDownItems.Count = 1 Then
                If TypeOf _tab Is EF.Vault.Common.TabPage Then CType(_tab, EF.Vault.Common.TabPage).ListView.MainMenu.Items.Add(mainMenuItem)
                If TypeOf _tab Is dordaTo.EF.Vault.Common.Misc.TabPage Then CType(_tab, dordaTo.EF.Vault.Common.Misc.TabPage).ListView.MainMenu.Items.Add(mainMenuItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as AddSDCollect but for item tabs: only collectors enabled for items are offered, rows
    ''' are read as Items, and collecting goes through the Item overload.
    ''' </summary>
    Private Sub AddSDCollectItem(ByVal _tab As TabPage, ByVal _PlugInConfigFileCentralPath As String)
        Dim mainMenuItem As New ToolStripMenuItem("Secondary Documents", My.Resources.Resources.Shortcuts.ToBitmap)
        For Each sdc In Settings.SDCollectors
            If sdc.EnableCommandForEntitys.Any(Function(e) e = VaultEntityType.Item) Then
                Dim subMenuItem As New ToolStripMenuItem(sdc.DisplayName) With {.Image = Image.FromFile(IO.Path.Combine(_PlugInConfigFileCentralPath, sdc.IconName)), .Name = _tab.Name & "." & sdc.DisplayName}
                AddHandler subMenuItem.Click, Sub()
                                                  Dim selectedEnts As New List(Of VaultEntity)
                                                  If TypeOf _tab Is EF.Vault.Common.TabPage Then
                                                      If CType(_tab, EF.Vault.Common.TabPage).ListView.NothingSelected Then Exit Sub
                                                      For Each rel As ListViewItem In CType(_tab, EF.Vault.Common.TabPage).ListView.SelectedItems
                                                          selectedEnts.Add(CType(rel.Tag, VaultEntity))
                                                      Next
                                                  End If
                                                  If TypeOf _tab Is dordaTo.EF.Vault.Common.Misc.TabPage Then
                                                      If CType(_tab, dordaTo.EF.Vault.Common.Misc.TabPage).ListView.NothingSelected Then Exit Sub
                                                      For Each rel As ListViewItem In CType(_tab, dordaTo.EF.Vault.Common.Misc.TabPage).ListView.SelectedItems
                                                          selectedEnts.Add(CType(rel.Tag, VaultEntity))
                                                      Next
                                                  End If

                                                  ' Item runs never reach the File overload's check,
                                                  ' but the value still records the run type for the
                                                  ' tab handler and later runs.
                                                  currentEnvironment = SelectionTypeId.Item
                                                  CollectAndDownload(Function() GetSecDocs((From ent In selectedEnts Select CType(ent.Ent, Item)).ToArray, sdc, True), sdc)
                                              End Sub

                mainMenuItem.DropDownItems.Add(subMenuItem)
                ' Attached with the first matching collector; with none, the tab gets no menu.
                If mainMenuItem.DropDownItems.Count = 1 Then
                    If TypeOf _tab Is EF.Vault.Common.TabPage Then CType(_tab, EF.Vault.Common.TabPage).ListView.MainMenu.Items.Add(mainMenuItem)
                    If TypeOf _tab Is dordaTo.EF.Vault.Common.Misc.TabPage Then CType(_tab, dordaTo.EF.Vault.Common.Misc.TabPage).ListView.MainMenu.Items.Add(mainMenuItem)
                End If
            End If
        Next
    End Sub

#Region " IiToolsVaultExplorerTabControlListViewPlugIn "

    ''' <summary>
    ''' Every page of an EF tab control gets the file collector menu; errors are shown, not thrown.
    ''' </summary>
    Private Sub Activate(ByRef TabCtrl As EF.Vault.Common.TabControl) Implements dordaTo.EF.Vault.Common.TabControl.IiToolsVaultExplorerTabControlListViewPlugIn.Activate
        Try
            For Each _tab As EF.Vault.Common.TabPage In TabCtrl.TabPages
                AddSDCollect(_tab, TabCtrl.PlugInConfigFileCentralPath)
            Next
        Catch ex As Exception
            Autodesk.DataManagement.Client.Framework.Forms.Library.ShowError(ex, ToString)
        End Try
    End Sub

    Public Sub DeActivate_ListView()
    End Sub

    Private Sub DeActivateTabControlListView() Implements dordaTo.EF.Vault.Common.TabControl.IiToolsVaultExplorerTabControlListViewPlugIn.DeActivate
        DeActivate_ListView()
    End Sub

#End Region

#Region " IiToolsVaultExplorerFileRelationsPlugIn "

    ''' <summary>
    ''' Subscribes so that each uses/where-used tree created by a FileRelations view gets the
    ''' collector menu.
    ''' </summary>
    Private Sub Activate(ByRef _FR As EF.Vault.Common.FileRelations) Implements dordaTo.EF.Vault.Common.FileRelations.IiToolsVaultExplorerFileRelationsPlugIn.Activate
        AddHandler _FR.OnUWUViewCreate, AddressOf UseWhereUs_OnUWUViewCreate
    End Sub

    ''' <summary>
    ''' Adds a "Secondary Documents" menu to a file relation tree's context menu, with one entry per
    ''' collector enabled for files. A click collects for the node selected at click time, read from
    ''' its Tag as a File, and downloads through CollectAndDownload.
    ''' </summary>
    Private Sub UseWhereUs_OnUWUViewCreate(ByRef _tv As TreeView, ByVal UseWhereUsed As EF.Vault.Common.FileRelations.UsesWhereUsed)
        Dim tv As TreeView = _tv
        'Add Subitem's to the MainMenu
        Dim mainMenuItem As New ToolStripMenuItem("Secondary Documents", My.Resources.Resources.Shortcuts.ToBitmap)
        For Each sdc In Settings.SDCollectors
            If sdc.EnableCommandForEntitys.Any(Function(e) e = VaultEntityType.File) Then
                Dim subMenuItem As New ToolStripMenuItem(sdc.DisplayName) With {.Image = Image.FromFile(IO.Path.Combine(dordaToLoader.PlugInConfigFileCentralPath, sdc.IconName))}
                AddHandler subMenuItem.Click, Sub(sender As Object, e As EventArgs)
                                                  currentEnvironment = SelectionTypeId.File
                                                  ' tv is captured, so the handler reads whichever
                                                  ' node is selected when clicked, not when the menu
                                                  ' was built.
                                                  CollectAndDownload(Function() GetSecDocs({CType(tv.SelectedNode.Tag, File)}, sdc, True), sdc)
                                              End Sub

                mainMenuItem.DropDownItems.Add(subMenuItem)
            End If
        Next
        ' The menu is added only when at least one collector qualifies; this overload expects the
        ' tree to have a context menu already.
        If Not mainMenuItem.DropDownItems.Count < 1 Then tv.ContextMenuStrip.Items.Add(mainMenuItem)
    End Sub

    Public Sub DeActivate_FR()
    End Sub

    Private Sub DeActivateFileRelations() Implements dordaTo.EF.Vault.Common.FileRelations.IiToolsVaultExplorerFileRelationsPlugIn.DeActivate
        DeActivate_FR()
    End Sub

#End Region

    ''' <summary>
    ''' Misc tab pages get the file menu or the item menu according to their EntityType; pages of
    ''' other types get neither.
    ''' </summary>
    Public Sub Activate(ByRef TabCtrl As EF.Vault.Common.Misc.TabControl) Implements dordaTo.EF.Vault.Common.Misc.TabControl.IiToolsVaultEFTabControlListViewPlugIn.Activate
        Try
            For Each _tab As EF.Vault.Common.Misc.TabPage In TabCtrl.TabPages
                If _tab.EntityType = VaultEntityType.File Then AddSDCollect(_tab, TabCtrl.PlugInConfigFileCentralPath)
                If _tab.EntityType = VaultEntityType.Item Then AddSDCollectItem(_tab, TabCtrl.PlugInConfigFileCentralPath)
            Next
        Catch ex As Exception
            Autodesk.DataManagement.Client.Framework.Forms.Library.ShowError(ex, ToString)
        End Try
    End Sub

    Private Sub DeActivateEFTabControlListView() Implements dordaTo.EF.Vault.Common.Misc.TabControl.IiToolsVaultEFTabControlListViewPlugIn.DeActivate
    End Sub

    ''' <summary>
    ''' The same subscription, for item relation trees.
    ''' </summary>
    Private Sub Activate(ByRef _IR As EF.Vault.Common.ItemRelations) Implements dordaTo.EF.Vault.Common.ItemRelations.IiToolsVaultExplorerItemRelationsPlugIn.Activate
        AddHandler _IR.OnUWUViewCreate, AddressOf UseWhereUs_OnUWUViewCreate
    End Sub

    ''' <summary>
    ''' Item counterpart of the file tree menu: entries for collectors enabled for items, with the
    ''' selected node's Tag read as an Item.
    ''' </summary>
    Private Sub UseWhereUs_OnUWUViewCreate(ByRef _tv As TreeView, ByVal UseWhereUsed As EF.Vault.Common.ItemRelations.UsesWhereUsed)
        Dim tv As TreeView = _tv
        'Add Subitem's to the MainMenu
        Dim mainMenuItem As New ToolStripMenuItem("Secondary Documents", My.Resources.Resources.Shortcuts.ToBitmap)
        For Each sdc In Settings.SDCollectors
            If sdc.EnableCommandForEntitys.Any(Function(e) e = VaultEntityType.Item) Then
                Dim subMenuItem As New ToolStripMenuItem(sdc.DisplayName) With {.Image = Image.FromFile(IO.Path.Combine(dordaToLoader.PlugInConfigFileCentralPath, sdc.IconName))}
                AddHandler subMenuItem.Click, Sub(sender As Object, e As EventArgs)
                                                  currentEnvironment = SelectionTypeId.Item
                                                  CollectAndDownload(Function() GetSecDocs({CType(tv.SelectedNode.Tag, Item)}, sdc, True), sdc)
                                              End Sub

                mainMenuItem.DropDownItems.Add(subMenuItem)
            End If
        Next
        If Not mainMenuItem.DropDownItems.Count < 1 Then
            ' Creates a context menu when the tree has none, so the entries always have a place.
            If tv.ContextMenuStrip Is Nothing Then
                tv.ContextMenuStrip = New ContextMenuStrip With {.Name = "MainMenu"}
            End If
            tv.ContextMenuStrip.Items.Add(mainMenuItem)
        End If
    End Sub

    Private Sub DeActivateItemRelations() Implements dordaTo.EF.Vault.Common.ItemRelations.IiToolsVaultExplorerItemRelationsPlugIn.DeActivate
    End Sub

    ''' <summary>
    ''' Returns the first collector whose display name matches exactly, case-sensitive, and that is
    ''' enabled for the selection's entity type. Throws when none matches, and CopySecDocs shows
    ''' that as an error.
    ''' </summary>
    Public Function GetSecDocCollector(ByVal dispName As String, ByVal secDocCollectors As List(Of SDCollector), ByVal selType As SelectionTypeId) As SDCollector
        For Each secDocCollector In secDocCollectors
            Dim selc = dordaTo.Vault.Common.Utils.ConvertEntity(selType)
            If dispName = secDocCollector.DisplayName AndAlso secDocCollector.EnableCommandForEntitys.Any(Function(e) e = selc) Then
                Return secDocCollector
            End If
        Next
        Throw New Exception("Sec Doc Collector not found")
    End Function

    ''' <summary>
    ''' Contract for sub-plug-ins loaded by LoadPlugins: Activate receives this instance, through
    ''' which they can handle its public events and call its public methods such as SDRename and the
    ''' Item overload of GetSecDocs.
    ''' </summary>
    Public Interface IiToolsVaultExplorerSecDocManagerPlugIn
        Sub Activate(ByVal _SDMngr As Main)
        Sub DeActivate()
    End Interface

End Class
