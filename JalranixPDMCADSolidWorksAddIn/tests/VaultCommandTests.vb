Imports Jalranix.PDM.CAD.SolidWorksAddIn

Public Class VaultCommandTests
    ''' <summary>
    ''' The accessor is fetched once for the whole class, while each session points PDM_VAULT at a
    ''' vault inside its own folder.
    ''' </summary>
    Private Shared ReadOnly PDM As PsPdmAccessor = PsPdmAccessor.GetPsPdmAccessor

    Private Shared Function ReadOnlyFile(ByVal S As AddInSession, ByVal Name As String) As Boolean
        ' Checks the read-only attribute of the file on disk, separately from the host's read-only
        ' flag on the open document.
        Return (File.GetAttributes(Path.Combine(S.Folder, Name)) And FileAttributes.ReadOnly) <> 0
    End Function

    ''' <summary>Closes every document, so that the vault's documents are read again from its store.</summary>
    Private Shared Function Stored(ByVal S As AddInSession, ByVal Name As String) As Jalranix.PDM.TypeLibrary.IDocument
        ' ToList takes a copy first, because closing documents changes the collection being
        ' walked.
        For Each Doc In S.Host.App.Documents.ToList()
            S.Run("close " & Doc.Path)
        Next
        ' With every document closed, the accessor hands out a new object rather than one held
        ' from before.
        Return PDM.GetDocument(S.Win(Name))
    End Function

    <Fact>
    Public Sub AddFilesSubmitsTheStructureAndLeavesItCheckedInReadOnly()
        Using S As New AddInSession()
            ' After Add Files the root is checked in. It is read-only in the host and on disk, and
            ' of the three vault commands checked here only Check Out is enabled.
            S.Run("open " & S.WriteAssembly(), "menu Add Files")
            Assert.True(S.Host.App.Active.ReadOnly)
            Assert.True(ReadOnlyFile(S, "a.sldasm"))
            Assert.True(S.Enabled("Check Out"))
            Assert.False(S.Enabled("Add Files"))
            Assert.False(S.Enabled("Check In"))
            Dim A = Stored(S, "a.sldasm")
            Assert.True(PDM.IsCheckedIn(A))
            ' Both parts are sub-documents, but only b is a BOM element, because c was written
            ' with ";excluded".
            Assert.Equal(2, A.SubDocuments.Count)
            Assert.Equal(1, A.BOMElements.Count)
            Assert.Equal("b.sldprt", A.BOMElements.Item(0).FileName)
            ' c is also checked in, so Add Files submitted the whole structure, not only the root.
            Assert.True(PDM.IsCheckedIn(PDM.GetDocument(S.Win("c.sldprt"))))
        End Using
    End Sub

    <Fact>
    Public Sub AddFilesStaysEnabledForPartsTheVaultDoesNotHold()
        Using S As New AddInSession()
            ' Only the assembly is added directly, and its parts are not held by the vault. Add
            ' Files therefore stays enabled on the open assembly, and running it must check b in.
            PDM.AddDocument(PDM.GetDocument(S.WriteAssembly()), False)
            S.Run("open " & S.Win("a.sldasm"))
            Assert.True(S.Enabled("Add Files"))
            S.Run("menu Add Files")
            Assert.True(PDM.IsCheckedIn(PDM.GetDocument(S.Win("b.sldprt"))))
        End Using
    End Sub

    <Fact>
    Public Sub AddFilesFromThePaneOnASuppressedSubAssemblyRaisesNoError()
        Using S As New AddInSession()
            S.WriteAssembly()
            S.WriteDoc("sub.sldasm", "component=$b.sldprt")
            S.WriteDoc("top.sldasm", "component=$sub.sldasm;suppressed", "component=$c.sldprt")
            ' sub.sldasm is suppressed in top. Errors collects log entries at Error level or above
            ' while the commands run, and none may appear.
            Assert.Empty(S.Errors("open " & S.Win("top.sldasm"), "pane-menu sub.sldasm Add Files"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckOutMakesOnlyTheCheckedOutDocumentWritable()
        Using S As New AddInSession()
            ' Check Out on the root makes only a checked out by the tester. Component b stays
            ' read-only in the host.
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "menu Check Out")
            Assert.True(PDM.IsCheckedOutByMe(PDM.GetDocument(S.Win("a.sldasm"))))
            Assert.False(S.Host.App.Active.ReadOnly)
            Assert.False(ReadOnlyFile(S, "a.sldasm"))
            Assert.True(S.Host.App.Find(S.Win("b.sldprt")).ReadOnly)
            Assert.True(S.Enabled("Check In"))
            Assert.True(S.Enabled("Undo Check Out"))
            Assert.False(S.Enabled("Check Out"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckOutSetsTheBasePartOfAComponentReadOnly()
        Using S As New AddInSession()
            S.WriteDoc("s.sldprt", "summary=Title;Stock")
            S.WriteDoc("b.sldprt", "basepart=$s.sldprt")
            S.WriteDoc("a.sldasm", "component=$b.sldprt")
            S.Run("open " & S.Win("a.sldasm"), "menu Add Files")
            ' The base part's read-only attribute is cleared by hand, so s.sldprt being read-only
            ' afterwards shows that checking out a set it again.
            File.SetAttributes(Path.Combine(S.Folder, "s.sldprt"), FileAttributes.Normal)
            S.Run("menu Check Out")
            Assert.True(ReadOnlyFile(S, "s.sldprt"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckOutOfADrawingReopensItWritable()
        Using S As New AddInSession()
            S.WriteAssembly()
            S.WriteDoc("d.slddrw", "sheet=S1;6;landscape", "view=$b.sldprt")
            ' After Check Out the active document is still the drawing at the same path, now
            ' writable, and a save prints "saved".
            S.Run("open " & S.Win("d.slddrw"), "menu Add Files", "menu Check Out")
            Dim Drawing = S.Host.App.Active
            Assert.Equal(S.Win("d.slddrw"), Drawing.Path)
            Assert.False(Drawing.ReadOnly)
            Assert.Contains("saved", S.Run("modify", "save"))
            ' Splitting on "b.sldprt" and subtracting one counts its occurrences. Exactly one
            ' shows that reopening the drawing did not list the viewed part twice in the pane.
            Assert.Equal(1, S.Run("pane").Split({"b.sldprt"}, StringSplitOptions.None).Length - 1)
        End Using
    End Sub

    <Fact>
    Public Sub CheckInOfADirtyDocumentAsksAndStoresItsProperties()
        Using S As New AddInSession()
            ' The property change dirties the assembly, so Check In asks "yes, no, cancel". The
            ' "yes" from console input writes it, and the check-in stores version 2.
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "menu Check Out", "property Project P2")
            Dim Out = S.Answer("yes" & vbLf, "menu Check In")
            Assert.Contains("yes, no, cancel", Out)
            Assert.True(S.Host.App.Active.ReadOnly)
            Assert.True(ReadOnlyFile(S, "a.sldasm"))
            Assert.True(S.Enabled("Check Out"))
            Assert.Contains("version 2", S.Run("pane-menu a.sldasm Show History"))
            ' The properties are read back after every document is closed, so they come from the
            ' vault's store and not from the open document.
            Dim A = Stored(S, "a.sldasm")
            Assert.Contains(A.CustomProperties, Function(p) p.Name = "Project" And p.Value = "P2")
            Assert.Contains(A.SummaryInformations, Function(p) p.Name = "Title")
        End Using
    End Sub

    <Fact>
    Public Sub CheckInLeavesTheRootReadOnlyWhileAPartStaysCheckedOut()
        Using S As New AddInSession()
            ' b is checked out from the pane before the root. Checking in the root leaves the root
            ' read-only with only Check Out enabled, while b stays checked out and writable.
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "pane-menu b.sldprt Check Out", "menu Check Out", "menu Check In")
            Assert.True(S.Host.App.Active.ReadOnly)
            Assert.True(ReadOnlyFile(S, "a.sldasm"))
            Assert.True(S.Enabled("Check Out"))
            Assert.False(S.Enabled("Check In"))
            Assert.False(S.Host.App.Find(S.Win("b.sldprt")).ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheWriteQuestionStoresNothing()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "menu Check Out", "modify")
            ' Answering "cancel" leaves the assembly checked out by the tester and stores no
            ' version 2.
            S.Answer("cancel" & vbLf, "menu Check In")
            Assert.True(PDM.IsCheckedOutByMe(PDM.GetDocument(S.Win("a.sldasm"))))
            Assert.DoesNotContain("version 2", S.Run("pane-menu a.sldasm Show History"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckOutIsRefusedWhileAnotherUserHoldsTheDocument()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files")
            ' The user "other" now holds a. The tester's Check Out must fail, leaving the root
            ' read-only and Check In disabled.
            S.CheckOutAsAnotherUser("a.sldasm")
            S.Run("menu Check Out")
            Assert.False(PDM.IsCheckedOutByMe(PDM.GetDocument(S.Win("a.sldasm"))))
            Assert.True(S.Host.App.Active.ReadOnly)
            Assert.False(S.Enabled("Check In"))
        End Using
    End Sub

    <Fact>
    Public Sub UndoCheckOutRestoresTheVaultVersion()
        Using S As New AddInSession()
            ' Adding e and saving while checked out marks the root in the pane as "Checked out by
            ' you, modified".
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "menu Check Out", "add " & S.Win("e.sldprt"), "save")
            Dim Pane = S.Run("pane")
            Assert.Contains("a.sldasm  (Checked out by you, modified)", Pane)
            Assert.Contains("e.sldprt", Pane)
            ' Undo Check Out rewrites a.sldasm on disk with the vault version that lacks e. It
            ' refreshes the pane and makes the root read-only again in the host and on disk.
            S.Run("menu Undo Check Out")
            Assert.DoesNotContain("e.sldprt", File.ReadAllText(Path.Combine(S.Folder, "a.sldasm")))
            Assert.DoesNotContain("e.sldprt", S.Run("pane"))
            Assert.True(S.Host.App.Active.ReadOnly)
            Assert.True(ReadOnlyFile(S, "a.sldasm"))
        End Using
    End Sub

    <Fact>
    Public Sub PaneCommandsGetLatestRefreshExpandAndCollapse()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files")
            Dim BFile = Path.Combine(S.Folder, "b.sldprt")
            ' The read-only attribute is cleared so the working copy of b can be overwritten with
            ' older content. Refresh then reports that the vault holds something newer.
            File.SetAttributes(BFile, FileAttributes.Normal)
            File.WriteAllText(BFile, "summary=Title;Old" & vbLf)
            Assert.Contains("newer", S.Run("pane-menu a.sldasm Refresh", "pane"))
            ' Get Latest Version restores the vault's "Bracket" title, both on disk and in the
            ' open document's summary.
            S.Run("pane-menu b.sldprt Get Latest Version")
            Assert.Contains("Bracket", File.ReadAllText(BFile))
            Assert.Equal("Bracket", S.Host.App.Find(S.Win("b.sldprt")).Summary(0))
            ' The pane is a WinForms control holding exactly one TreeView, whose first node is the
            ' root assembly.
            Dim Tree = DirectCast(S.Host.App.Active.Pane, Control).Controls.OfType(Of TreeView).Single()
            S.Run("pane-menu a.sldasm Collapse All")
            Assert.False(Tree.Nodes(0).IsExpanded)
            S.Run("pane-menu a.sldasm Expand All")
            Assert.True(Tree.Nodes(0).IsExpanded)
            ' A Check Out followed by an Undo Check Out from the pane on a component must log no
            ' errors.
            Assert.Empty(S.Errors("pane-menu b.sldprt Check Out", "pane-menu b.sldprt Undo Check Out"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenFileOpensReadOnlyUnlessCheckedOutByMe()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "close")
            ' An empty answer to Open File opens nothing. A path opens the document read-only,
            ' because it is not checked out by the tester.
            S.Answer(vbLf, "menu Open File")
            Assert.Empty(S.Host.App.Documents)
            S.Answer(S.Win("b.sldprt") & vbLf, "menu Open File")
            Assert.True(S.Host.App.Find(S.Win("b.sldprt")).ReadOnly)
            ' Check Out applies to the active part b. After closing it, Open File must reopen it
            ' writable.
            S.Run("menu Check Out", "close")
            S.Answer(S.Win("b.sldprt") & vbLf, "menu Open File")
            Assert.False(S.Host.App.Find(S.Win("b.sldprt")).ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub PlaceFileInsertsIntoAssemblyPartAndDrawing()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files")
            ' On an assembly that already holds b and c, Place File adds c again as a third
            ' component.
            S.Answer(S.Win("c.sldprt") & vbLf, "menu Place File")
            Assert.Equal(3, S.Host.App.Active.Components.Count)
            S.WriteDoc("p.sldprt", "summary=Title;Plate")
            ' On a part, the placed file becomes its only base part.
            S.Answer(S.Win("b.sldprt") & vbLf, "open " & S.Win("p.sldprt"), "menu Place File")
            Assert.Equal({S.Win("b.sldprt")}, S.Host.App.Active.BaseParts)
            S.WriteDoc("d.slddrw", "sheet=S1;6;landscape")
            ' On a drawing, the placed part must then appear in the pane.
            S.Answer(S.Win("b.sldprt") & vbLf, "open " & S.Win("d.slddrw"), "menu Place File")
            Assert.Contains("b.sldprt", S.Run("pane"))
        End Using
    End Sub

    <Fact>
    Public Sub GotoWorkingFolderPrintsTheActiveDocumentsFolder()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files")
            ' Win("") yields the working folder's path, which the command must print.
            Assert.Contains(S.Win(""), S.Run("menu Go to Working Folder"))
        End Using
    End Sub

    <Fact>
    Public Sub ActivatingACheckedOutDocumentTakesTheVaultsProperties()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "menu Add Files", "menu Check Out")
            S.Run("close")
            ' The rewritten working copy has neither the Project property nor a title. Opening the
            ' checked-out document must take both from the vault: Project P1 and the title Frame.
            S.WriteDoc("a.sldasm", "component=$b.sldprt")
            S.Run("open " & S.Win("a.sldasm"))
            Dim A = S.Host.App.Active
            Assert.Contains(A.Properties, Function(p) p.Name = "Project" And p.Value = "P1")
            Assert.Equal("Frame", A.Summary(0))
        End Using
    End Sub
End Class
