''' <summary>
''' Tests drive a Browser through its public members, its events and its named child controls, and
''' check the results through the visible list, combo, buttons, menus and tooltips. Each test first
''' creates entries below Root with Make, where a trailing slash makes a folder and a number gives a
''' file's size in bytes. ListsTheSelectedFolder checks what one selection shows. BrowserJobTests
''' covers moving back, forward and up through visited folders, activating list items, switching
''' views and language, filtering, sorting by columns, saving and loading a state file, and the
''' list's context menu.
''' </summary>
Public Class BrowserTests
    Inherits TestFolder

    <Fact>
    Public Sub ListsTheSelectedFolder()
        ' One folder and two files are made, so the list should show the folder first and then the
        ' files by name.
        Make("sub/")
        Make("b.txt", 6)
        Make("a.dat", 2000)
        Dim browser As Browser = ShowBrowser()
        Dim changed As Integer = 0
        ' The lambda counts SelectedFolderChanged raises; a single SelectFolder must raise it
        ' exactly once.
        AddHandler browser.SelectedFolderChanged, Sub(sender, e) changed += 1
        Dim list As ListView = Find(browser, "expLV")

        Assert.True(browser.SelectFolder(Root))

        Assert.Equal(Root, browser.SelectedFolder.ShItem.Path)
        ' The combo's closed text is the selected folder's display name, the last part of Root.
        Assert.Equal(Path.GetFileName(Root), Find(browser, "expCB").Text)
        Assert.Equal(1, changed)
        ' New folders are offered only for paths without "/".
        Assert.False(Find(browser, "btnNew").Enabled)
        ' Texts joins the list's item texts with "|". Folders come before files and files are in
        ' name order, so a.dat precedes b.txt although it was made later.
        Assert.Equal("sub|a.dat|b.txt", Texts(list))
        ' Column 1 holds sizes: a folder's is blank, 2000 bytes shows as "2 KB" and 6 bytes as "6
        ' Bytes".
        Assert.Equal("|2 KB|6 Bytes", Texts(list, 1))
        ' Type texts follow CShItem.TypeName: "File Folder" for a folder, and the upper-cased
        ' extension plus " File" for a file.
        Assert.Equal("File Folder|DAT File|TXT File", Texts(list, 2))
        ' Column 3 is the file's last write time in the default DateTime text.
        Assert.Equal(File.GetLastWriteTime(Path.Combine(Root, "b.txt")).ToString, list.Items(2).SubItems(3).Text)
    End Sub
End Class

Public Class BrowserJobTests
    Inherits TestFolder

    <Fact>
    Public Sub NavigatesBackForwardAndUp()
        Dim inner As String = Make("a/")
        Dim browser As Browser = ShowBrowser()
        Dim combo As ComboBox = Find(browser, "expCB")
        Dim back As Button = Find(browser, "btnBack")
        Dim forward As Button = Find(browser, "btnFoward")
        Dim up As Button = Find(browser, "btnUpOne")
        ' Back with no history leaves the combo on its first item, with both Back and Forward
        ' disabled.
        browser.Back()
        Assert.Equal(0, combo.SelectedIndex)
        Assert.False(back.Enabled Or forward.Enabled)

        browser.SelectFolder(Root)
        browser.SelectFolder(inner)
        ' After visiting Root and then inner, one Back returns to Root and enables both
        ' directions.
        back.PerformClick()
        Assert.Equal(Root, browser.SelectedFolder.ShItem.Path)
        Assert.True(back.Enabled And forward.Enabled)
        ' A second Back reaches the first visited item, the combo's index 0, where neither Back
        ' nor Up is enabled.
        back.PerformClick()
        Assert.Equal(0, combo.SelectedIndex)
        Assert.False(back.Enabled Or up.Enabled)
        ' Two Forwards replay the history up to inner, the last entry, so Forward is disabled
        ' again.
        forward.PerformClick()
        forward.PerformClick()
        Assert.Equal(inner, browser.SelectedFolder.ShItem.Path)
        Assert.False(forward.Enabled)
        ' Up from inner goes to its parent Root, and Up stays enabled there because Root lies
        ' below the combo's first item.
        up.PerformClick()
        Assert.Equal(Root, browser.SelectedFolder.ShItem.Path)
        Assert.True(up.Enabled)
    End Sub

    <Fact>
    Public Sub ActivatesFoldersAndFiles()
        Dim folder As String = Make("sub/")
        Make("a.txt", 1)
        Dim browser As Browser = ShowBrowser()
        browser.SelectFolder(Root)
        Dim list As ListView = Find(browser, "expLV")
        Dim folderItem As ListViewItem = Nothing
        Dim fileItem As ListViewItem = Nothing
        AddHandler browser.FolderActivate, Sub(sender, e) folderItem = e.Item
        AddHandler browser.FileActivate, Sub(sender, e) fileItem = e.Item

        ' With both open flags off and no item selected, activation raises no event and keeps the
        ' current folder.
        browser.FolderOpenOnActivate = False
        browser.FileOpenOnActivate = False
        Raise(list, "OnItemActivate", EventArgs.Empty)
        Assert.Null(folderItem)
        Assert.Null(fileItem)
        Assert.Equal(Root, browser.SelectedFolder.ShItem.Path)
        ' The list holds sub at index 0 and a.txt at index 1, so activating item 0 raises
        ' FolderActivate and item 1 raises FileActivate, each carrying the activated ListViewItem.
        list.Items(0).Selected = True
        Raise(list, "OnItemActivate", EventArgs.Empty)
        Assert.Same(list.Items(0), folderItem)
        list.Items(0).Selected = False
        list.Items(1).Selected = True
        Raise(list, "OnItemActivate", EventArgs.Empty)
        Assert.Same(list.Items(1), fileItem)

        ' With FolderOpenOnActivate on, activating the folder item opens that folder in the
        ' browser.
        browser.FolderOpenOnActivate = True
        list.Items(1).Selected = False
        list.Items(0).Selected = True
        Raise(list, "OnItemActivate", EventArgs.Empty)
        Assert.Equal(folder, browser.SelectedFolder.ShItem.Path)
    End Sub

    <Fact>
    Public Sub ViewMenusSetAndCheckTheView()
        Dim browser As Browser = ShowBrowser()
        Dim list As ExpList = Find(browser, "expLV")
        Dim browserMenu As ContextMenu = Part(browser, "viewMenu")
        ' Item 5 of ExpList's standard context menu is its View submenu.
        Dim listMenu As MenuItem = list.StandardContextMenu.MenuItems(5)
        ' Browser's menu holds Icons, List, Details; ExpList's View submenu Details, List, Icons.
        Dim views() As View = {View.LargeIcon, View.List, View.Details}
        ' Each pass sets a view through one menu and checks the list, then opens that menu and
        ' expects exactly one checked entry; index i in Browser's menu matches index 2 - i in
        ' ExpList's submenu.
        For i As Integer = 0 To 2
            browserMenu.MenuItems(i).PerformClick()
            Assert.Equal(views(i), list.View)
            Raise(browserMenu, "OnPopup", EventArgs.Empty)
            Assert.Equal({i}, From m As MenuItem In browserMenu.MenuItems Where m.Checked Select m.Index)

            listMenu.MenuItems(2 - i).PerformClick()
            Assert.Equal(views(i), list.View)
            Raise(listMenu, "OnPopup", EventArgs.Empty)
            Assert.Equal({2 - i}, From m As MenuItem In listMenu.MenuItems Where m.Checked Select m.Index)
        Next
    End Sub

    <Fact>
    Public Sub SwitchesLanguage()
        Dim browser As Browser = ShowBrowser()
        Dim tips As ToolTip = Part(browser, "tTip")
        Dim list As ListView = Find(browser, "expLV")
        Dim menu As ContextMenu = Part(browser, "viewMenu")
        ' German changes tooltips, view menu texts and column headers, and English brings the
        ' English texts back.
        browser.Language = Language.Deutsch
        Assert.Equal("Zurück", tips.GetToolTip(Find(browser, "btnBack")))
        Assert.Equal("&Symbole|&Liste|&Details", String.Join("|", From m As MenuItem In menu.MenuItems Select m.Text))
        Assert.Equal("Name|Größe|Typ|Geändert", String.Join("|", From c As ColumnHeader In list.Columns Select c.Text))
        browser.Language = Language.English
        Assert.Equal("Back", tips.GetToolTip(Find(browser, "btnBack")))
        Assert.Equal("&Icons|&List|&Details", String.Join("|", From m As MenuItem In menu.MenuItems Select m.Text))
        Assert.Equal("Name|Size|Type|Modified", String.Join("|", From c As ColumnHeader In list.Columns Select c.Text))
    End Sub

    <Fact>
    Public Sub FiltersExtensionsAndHiddenItems()
        Make("sub/")
        Make(".hid/")
        Make("a.txt", 1)
        Make("b.dat", 1)
        Make(".c.txt", 1)
        Dim browser As Browser = ShowBrowser()
        Dim list As ListView = Find(browser, "expLV")
        Dim combo As ComboBox = Find(browser, "expCB")
        ' The extension filter applies to files only: both folders stay, while b.dat is dropped.
        browser.Extensions = New String() {"*.txt"}
        browser.SelectFolder(Root)
        Assert.Equal(".hid|sub|.c.txt|a.txt", Texts(list))

        ' With hidden files turned off and the combo rebuilt from Root, the combo lists only sub
        ' below the root, and the list drops .hid and .c.txt.
        browser.ShowHiddenFiles = False
        browser.BuildCombo(New CShItem(Root))
        Assert.Equal(Path.GetFileName(Root) & "|sub", String.Join("|", combo.Items.Cast(Of Object)))
        Assert.Equal("sub|a.txt", Texts(list))
    End Sub

    <Fact>
    Public Sub SortsByColumns()
        ' Sizes and write times are set in different orders: by size b (20) < c (500) < a (3000),
        ' by write time c < a < b.
        File.SetLastWriteTime(Make("a.txt", 3000), #1/2/2020#)
        File.SetLastWriteTime(Make("b.txt", 20), #1/3/2020#)
        File.SetLastWriteTime(Make("c.txt", 500), #1/1/2020#)
        Dim browser As Browser = ShowBrowser()
        browser.SelectFolder(Root)
        Dim list As ListView = Find(browser, "expLV")
        ' A first click on column 1 sorts ascending by size, and a second click on the same column
        ' reverses it; column 3 sorts ascending by write time.
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal("b.txt|c.txt|a.txt", Texts(list))
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal("a.txt|c.txt|b.txt", Texts(list))
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(3))
        Assert.Equal("c.txt|a.txt|b.txt", Texts(list))
        ' SortByColumn(0, Descending) orders by name in reverse.
        browser.SortByColumn(0, SortOrder.Descending)
        Assert.Equal("c.txt|b.txt|a.txt", Texts(list))
    End Sub

    <Fact>
    Public Sub SavesAndLoadsTheState()
        Dim folder As String = Make("sub/")
        Make("sub/a.txt", 1)
        Make("sub/b.txt", 1)
        Dim stateFile As String = Path.Combine(Root, "state.xml")
        Dim first As Browser = ShowBrowser()
        first.SelectFolder(folder)
        ' The saved state should hold the List view, a column 0 width of 77, a descending name
        ' sort and the selected folder sub.
        DirectCast(Part(first, "mnuList"), MenuItem).PerformClick()
        DirectCast(Find(first, "expLV"), ListView).Columns(0).Width = 77
        first.SortByColumn(0, SortOrder.Descending)
        first.SaveState(stateFile)
        ' Saving to a .txt path is expected to throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Sub() first.SaveState(Path.Combine(Root, "state.txt")))

        Dim second As Browser = ShowBrowser()
        Dim list As ListView = Find(second, "expLV")
        ' Loading a file that does not exist leaves the default Details view.
        second.LoadState(Path.Combine(Root, "missing.xml"))
        Assert.Equal(View.Details, list.View)
        second.LoadState(stateFile)
        Assert.Equal(View.List, list.View)
        Assert.Equal(77, list.Columns(0).Width)
        Assert.Equal(folder, second.SelectedFolder.ShItem.Path)
        Assert.Equal("b.txt|a.txt", Texts(list))

        ' A saved folder that no longer exists leaves the combo at its root.
        Directory.Delete(folder, True)
        ' Root is selected first, so index 0 after loading shows the load moved the combo rather
        ' than keeping Root.
        second.SelectFolder(Root)
        second.LoadState(stateFile)
        Assert.Equal(0, DirectCast(Find(second, "expCB"), ComboBox).SelectedIndex)
    End Sub

    <Fact>
    Public Sub ContextMenuSelectsClearsAndEnablesOpen()
        Make("sub/")
        Dim file As String = Make("a.txt", 1)
        Make("b.txt", 1)
        Dim browser As Browser = ShowBrowser()
        browser.SelectFolder(Root)
        Dim list As ExpList = Find(browser, "expLV")
        Dim menu As ContextMenu = list.StandardContextMenu
        Dim open As MenuItem = menu.MenuItems(0)
        ' On popup with nothing selected, Open and item 3 are disabled. Item 2 selects all three
        ' items, and Open stays disabled while the folder is among them. Once the folder is
        ' deselected and only the two files remain, Open is enabled.
        Raise(menu, "OnPopup", EventArgs.Empty)
        Assert.False(open.Enabled Or menu.MenuItems(3).Enabled)
        menu.MenuItems(2).PerformClick()
        Assert.Equal(3, list.SelectedItems.Count)
        Raise(menu, "OnPopup", EventArgs.Empty)
        Assert.False(open.Enabled)
        list.Items(0).Selected = False
        Raise(menu, "OnPopup", EventArgs.Empty)
        Assert.True(open.Enabled)

        ' A standalone ExpList holding one file added by path enables item 3, and clicking it
        ' empties the list.
        Dim standalone As ExpList = Host(New ExpList)
        standalone.AddItem(file)
        Raise(standalone.StandardContextMenu, "OnPopup", EventArgs.Empty)
        Assert.True(standalone.StandardContextMenu.MenuItems(3).Enabled)
        standalone.StandardContextMenu.MenuItems(3).PerformClick()
        Assert.Equal(0, standalone.Items.Count)
    End Sub
End Class
