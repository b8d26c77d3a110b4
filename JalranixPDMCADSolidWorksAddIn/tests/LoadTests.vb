''' <summary>
''' Loading the add-in must add a PDM menu with the same items for each of four document types, add
''' one toolbar of eight commands, and log in to the vault, which leaves Login disabled and Logout
''' enabled. When the vault folder cannot be created, the login fails and the two states are
''' reversed.
''' </summary>
Public Class LoadTests
    <Fact>
    Public Sub LoadingAddsLocalizedMenusAndToolbarAndLogsIn()
        Using S As New AddInSession()
            For Each DocType In {0, 1, 2, 3}
                Dim Menu = S.Host.App.Menus.Single(Function(m) m.DocType = DocType)
                Assert.Equal("PDM", Menu.Name)
                Assert.Equal(11, Menu.Items.Where(Function(i) Not i.IsSeparator).Count())
                Assert.Equal(4, Menu.Items.Where(Function(i) i.IsSeparator).Count())
                Assert.Contains(Menu.Items, Function(i) i.Text = "Check In" And i.Callback = "MenuItemCheckIn_callback")
            Next
            Assert.Equal(8, S.Host.App.Toolbars.Single().Commands.Count)
            Assert.False(S.Enabled("Login"))
            Assert.True(S.Enabled("Logout"))
            Assert.True(Directory.Exists(Path.Combine(S.Folder, "vault")))
        End Using
    End Sub

    <Fact>
    Public Sub LoginFailsWhenTheVaultFolderCannotBeCreated()
        ' GetTempFileName creates a file. A vault path placed under that file, as if it were a
        ' folder, makes creating the vault folder fail.
        Dim Blocker = Path.GetTempFileName()
        Using S As New AddInSession(Blocker.Replace("/", "\") & "\vault")
            Assert.True(S.Enabled("Login"))
            Assert.False(S.Enabled("Logout"))
        End Using
        ' The blocker file is deleted only after the session has been disposed.
        File.Delete(Blocker)
    End Sub
End Class
