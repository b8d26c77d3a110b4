Imports Jalranix.PDM.CAD.SolidWorksAddIn

Public Class VaultTests
    <Fact>
    Public Sub AccessorFollowsTheDocumentsLife()
        Using S As New AddInSession()
            S.WriteDoc("p.sldprt", "summary=Title;Plate")
            Dim PDM = PsPdmAccessor.GetPsPdmAccessor
            ' A file only written to the working folder is unknown to the vault and counts as in
            ' the working folder.
            Dim Doc = PDM.GetDocument(S.Win("p.sldprt"))
            Assert.False(PDM.IsKnown(Doc))
            Assert.True(PDM.IsInWorkingFolder(Doc))

            ' Once added, the document is known, checked in, at the latest version and not checked
            ' out.
            PDM.AddDocument(Doc, False)
            Assert.True(PDM.IsKnown(Doc))
            Assert.True(PDM.IsCheckedIn(Doc))
            Assert.True(PDM.IsLatestVersion(Doc))
            Assert.False(PDM.IsCheckedOutByMe(Doc))

            Doc.CheckOut()
            ' Checked out and changed on disk, it is no longer checked in or counted as in the
            ' working folder, yet it is still the latest version.
            File.AppendAllText(Path.Combine(S.Folder, "p.sldprt"), "summary=Author;me" & vbLf)
            Assert.True(PDM.IsCheckedOutByMe(Doc))
            Assert.False(PDM.IsCheckedIn(Doc))
            Assert.False(PDM.IsInWorkingFolder(Doc))
            Assert.True(PDM.IsLatestVersion(Doc))

            Doc.CheckIn()
            Assert.True(PDM.IsCheckedIn(Doc))
            ' Overwriting the working copy after check-in makes it no longer the latest version.
            File.WriteAllText(Path.Combine(S.Folder, "p.sldprt"), "summary=Title;Old" & vbLf)
            Assert.False(PDM.IsLatestVersion(Doc))

            S.CheckOutAsAnotherUser("p.sldprt")
            ' Fetched again after the user "other" checks it out, the document is known but
            ' neither checked in nor checked out by the tester.
            Doc = PDM.GetDocument(S.Win("p.sldprt"))
            Assert.True(PDM.IsKnown(Doc))
            Assert.False(PDM.IsCheckedOutByMe(Doc))
            Assert.False(PDM.IsCheckedIn(Doc))
        End Using
    End Sub

    <Fact>
    Public Sub LogoutAndLoginFromTheMenuSwitchTheEnabledStates()
        Using S As New AddInSession()
            ' Logout enables Login and disables Logout and Open File, and the following Login
            ' restores Open File.
            S.Run("menu Logout")
            Assert.True(S.Enabled("Login"))
            Assert.False(S.Enabled("Logout"))
            Assert.False(S.Enabled("Open File"))
            S.Run("menu Login")
            Assert.False(S.Enabled("Login"))
            Assert.True(S.Enabled("Open File"))
        End Using
    End Sub

    <Fact>
    Public Sub InfoAndLaunchWithNoDocumentOpenReachTheClient()
        Using S As New AddInSession()
            Dim Out = S.Run("menu Info", "menu Launch PDM Client")
            ' Info prints the vault path, the user taken from PDM_USER and the connection state.
            Assert.Contains(S.Win("vault") & ", user tester, connected", Out)
            Assert.Contains("front", Out)
        End Using
    End Sub
End Class
