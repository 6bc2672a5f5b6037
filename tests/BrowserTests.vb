Public Class BrowserTests
    Inherits TestFolder

    <Fact>
    Public Sub ListsTheSelectedFolder()
        Make("sub/")
        Make("b.txt", 6)
        Make("a.dat", 2000)
        Dim browser As Browser = ShowBrowser()
        Dim changed As Integer = 0
        AddHandler browser.SelectedFolderChanged, Sub(sender, e) changed += 1
        Dim list As ListView = Find(browser, "expLV")

        Assert.True(browser.SelectFolder(Root))

        Assert.Equal(Root, browser.SelectedFolder.ShItem.Path)
        Assert.Equal(Path.GetFileName(Root), Find(browser, "expCB").Text)
        Assert.Equal(1, changed)
        Assert.Equal("sub|a.dat|b.txt", Texts(list))
        Assert.Equal("|2 KB|6 Bytes", Texts(list, 1))
        Assert.Equal("File Folder|DAT File|TXT File", Texts(list, 2))
        Assert.Equal(File.GetLastWriteTime(Path.Combine(Root, "b.txt")).ToString, list.Items(2).SubItems(3).Text)
    End Sub
End Class
