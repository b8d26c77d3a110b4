Imports Jalranix.PDM.CAD.SolidWorksAddIn

Public Class DocumentEventTests
    <Fact>
    Public Sub OpeningAnAssemblyShowsItsStructureWithVaultStates()
        Using S As New AddInSession()
            Dim Pane = S.Run("open " & S.WriteAssembly(), "pane")
            ' Carriage returns are stripped because the expected text joins lines with line feeds
            ' only. Each component sits two spaces under the root, and every line carries its
            ' vault state.
            Assert.Contains("a.sldasm  (Not in the vault)" & vbLf & "  b.sldprt  (Not in the vault)" & vbLf & "  c.sldprt  (Not in the vault)", Pane.Replace(vbCr, ""))
            ' Opening the assembly must attach at least one event handler to its document.
            Assert.True(S.Host.App.Find(S.Win("a.sldasm")).HandlerCount > 0)
            ' A part created with "new" instead of opened must also get a handler. It is activated
            ' after the assembly, so the pane must switch to it.
            S.Run("new part " & S.Win("n.sldprt"), "activate " & S.Win("a.sldasm"), "activate " & S.Win("n.sldprt"))
            Assert.True(S.Host.App.Find(S.Win("n.sldprt")).HandlerCount > 0)
            Assert.Contains("n.sldprt", S.Run("pane"))
        End Using
    End Sub

    <Fact>
    Public Sub SavingAsAnotherNameRebindsTheHandler()
        Using S As New AddInSession()
            ' The "*" after z.sldasm shows that the modify after the save-as reached a handler
            ' bound under the new name. a.sldasm must no longer appear in the pane.
            S.Run("open " & S.WriteAssembly(), "saveas " & S.Win("z.sldasm"), "modify")
            Dim Pane = S.Run("pane")
            Assert.Contains("z.sldasm *", Pane)
            Assert.DoesNotContain("a.sldasm", Pane)
        End Using
    End Sub

    <Fact>
    Public Sub EditsMarkTheRootDirtyAndRefreshThePane()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly())
            ' Adding e dirties the root and lists e as a component under it. The following save
            ' clears the mark.
            Dim Pane = S.Run("add " & S.Win("e.sldprt"), "pane")
            Assert.Contains("a.sldasm *", Pane)
            Assert.Contains("  e.sldprt", Pane)
            Assert.Contains("a.sldasm  (Not in the vault)", S.Run("save", "pane"))
            ' Deleting the component e-1 dirties the root again and removes e from the tree.
            Pane = S.Run("delete e-1", "pane")
            Assert.Contains("a.sldasm *", Pane)
            Assert.DoesNotContain("e.sldprt", Pane)
            ' Suppressing c-1 after a save must mark the root dirty as well.
            S.Run("save", "suppress c-1")
            Assert.Contains("a.sldasm *", S.Run("pane"))
            ' A part opened on its own is its own root, so its modify marks the part itself.
            S.Run("open " & S.Win("e.sldprt"), "modify")
            Assert.Contains("e.sldprt *", S.Run("pane"))
        End Using
    End Sub

    <Fact>
    Public Sub TheParentsPaneShowsTheSubAssemblysNewStructure()
        Using S As New AddInSession()
            S.WriteAssembly()
            S.WriteDoc("sub.sldasm", "component=$b.sldprt", "component=$c.sldprt")
            S.WriteDoc("top.sldasm", "component=$sub.sldasm", "component=$e.sldprt")
            ' The deletion happens while sub is active. The pane of top, activated afterwards,
            ' must show sub dirty with only c under it, four spaces in at the second level.
            S.Run("open " & S.Win("top.sldasm"), "activate " & S.Win("sub.sldasm"), "delete b-1", "activate " & S.Win("top.sldasm"))
            Dim Pane = S.Run("pane").Replace(vbCr, "")
            Assert.Contains("  sub.sldasm *  (Not in the vault)" & vbLf & "    c.sldprt  (Not in the vault)" & vbLf & "  e.sldprt", Pane)
            Assert.DoesNotContain("b.sldprt", Pane)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheLastDocumentClosesEveryVaultDocument()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly())
            Dim PDM = PsPdmAccessor.GetPsPdmAccessor
            ' Two lookups return the same object while documents are open. A different object
            ' after the last close shows that the accessor's held documents were dropped.
            Dim Before = PDM.GetDocument(S.Win("b.sldprt"))
            Assert.Same(Before, PDM.GetDocument(S.Win("b.sldprt")))
            S.Run("close")
            Assert.NotSame(Before, PDM.GetDocument(S.Win("b.sldprt")))
        End Using
    End Sub

    <Fact>
    Public Sub TheVaultClosingADocumentClosesItOnlyWhenClean()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly(), "modify")
            Dim PDM = PsPdmAccessor.GetPsPdmAccessor
            ' A close request from the vault on the modified assembly leaves it open in the host.
            ' The same request after a save closes it.
            PDM.CloseDocument(PDM.GetDocument(S.Win("a.sldasm")))
            Assert.NotNull(S.Host.App.Find(S.Win("a.sldasm")))
            S.Run("save")
            PDM.CloseDocument(PDM.GetDocument(S.Win("a.sldasm")))
            Assert.Null(S.Host.App.Find(S.Win("a.sldasm")))
        End Using
    End Sub

    <Fact>
    Public Sub UnloadingRemovesMenusToolbarAndEveryHandler()
        Using S As New AddInSession()
            S.Run("open " & S.WriteAssembly())
            ' The document is captured before unloading so that its handler count can still be
            ' read afterwards.
            Dim Doc = S.Host.App.Find(S.Win("a.sldasm"))
            S.Host.Unload()
            Assert.Empty(S.Host.App.Menus)
            Assert.Empty(S.Host.App.Toolbars)
            Assert.Equal(0, S.Host.App.HandlerCount)
            Assert.Equal(0, Doc.HandlerCount)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingFileGetsNoHandler()
        Using S As New AddInSession()
            S.Run("open " & S.Win("missing.sldprt"))
            Assert.Empty(S.Host.App.Documents)
            ' With no document open, three handlers remain on the application itself; the failed
            ' open adds none.
            Assert.Equal(3, S.Host.App.HandlerCount)
        End Using
    End Sub
End Class
