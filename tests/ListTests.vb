''' <summary>
''' Checks the list, tree and combo controls from the outside. Each test fills the temporary Root
''' folder with Make and shows the controls on windows with Host. It then drives them by calling
''' their protected On… handlers through Raise, or by setting properties and calling their public
''' methods. Results are compared as pipe-joined item texts from Texts, where column 1 holds the
''' size, or the full path once ShowPaths is on.
''' </summary>
Public Class ListTests
    Inherits TestFolder

    <Fact>
    Public Sub StandaloneListAddsShowsAndRefreshes()
        Dim file As String = Make("a.txt", 10)
        Dim spaced As String = Make("x%20y.txt", 1)
        Dim percent As String = Make("5%25zz%", 1)
        Dim folder As String = Make("sub/")
        Make("sub/s.txt", 1)
        Make("sub/deep/")
        Make("sub/deep/d.txt", 1)
        Dim list As ExpList = Host(New ExpList)
        list.AddItem(file)
        Assert.Equal("10 Bytes", Texts(list, 1))
        ' Growing the file to 2000 bytes (about 1.95 KB) and pressing F5 must refresh the size
        ' text to the rounded "2 KB".
        IO.File.WriteAllBytes(file, New Byte(1999) {})
        Raise(list, "OnKeyUp", New KeyEventArgs(Keys.F5))
        Assert.Equal("2 KB", Texts(list, 1))

        list.ShowPaths = True
        list.AddItem(spaced)
        list.AddItem(percent)
        ' With ShowPaths on, the %20 and %25 escapes in the names are expected to be shown
        ' decoded, while a lone trailing % stays as it is.
        Assert.Equal(file & "|" & Path.Combine(Root, "x y.txt") & "|" & Path.Combine(Root, "5%zz%"), Texts(list, 1))

        list.Items.Clear()
        list.FilesOnly = True
        list.SubFolders = True
        list.AddItem(folder)
        ' With FilesOnly and SubFolders set, adding a folder lists only the files it holds at
        ' every depth, not the folders themselves.
        Assert.Equal("d.txt|s.txt", Texts(list))
    End Sub

    <Fact>
    Public Sub TakesDroppedFilesOnlyWhenUnlinked()
        Dim files As New DataObject(DataFormats.FileDrop, New String() {Make("a.txt", 1)})
        ' The same DragEventArgs is reused below; it offers Copy and starts with Effect at None.
        Dim drop As New DragEventArgs(files, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
        Dim linked As ExpList = Host(New ExpList)
        linked.ExplorerCombo = Host(New ExpCombo)
        ' A list linked to a combo must refuse the drop by leaving Effect at None.
        Raise(linked, "OnDragEnter", drop)
        Assert.Equal(DragDropEffects.None, drop.Effect)

        Dim list As ExpList = Host(New ExpList)
        Raise(list, "OnDragEnter", drop)
        Assert.Equal(DragDropEffects.Copy, drop.Effect)
        Raise(list, "OnDragDrop", drop)
        Assert.Equal("a.txt", Texts(list))
    End Sub

    <Fact>
    Public Sub TreeDrivesTheList()
        Dim folder As String = Make("sub/")
        Dim inner As String = Make("sub/inner/")
        Make("sub/a.txt", 1)
        Dim tree As ExpTree = Host(New ExpTree)
        Dim list As ExpList = Host(New ExpList)
        list.FolderOpenOnActivate = True
        list.ExplorerTree = tree
        tree.RefreshTree(New CShItem(Root))
        ' Refreshing the linked tree fills the list with the root's contents.
        Assert.Equal("sub", Texts(list))
        tree.SelectedNode = tree.Nodes(0).Nodes(0)
        ' Selecting a tree node relists that folder, with the subfolder ahead of the file.
        Assert.Equal("inner|a.txt", Texts(list))

        list.Items(0).Selected = True
        ' Because FolderOpenOnActivate is set, activating a folder item moves the tree's selection
        ' to that folder.
        Raise(list, "OnItemActivate", EventArgs.Empty)
        Assert.Equal(inner, tree.SelectedItem.Path)
        Make("sub/inner/new.txt", 1)
        ' A refresh with Nothing keeps the current selection and relists it, so the newly made
        ' file appears.
        tree.RefreshTree(Nothing)
        Assert.Equal(inner, tree.SelectedItem.Path)
        Assert.Equal("new.txt", Texts(list))
    End Sub

    <Fact>
    Public Sub ComboBuildsAddsAndSelects()
        Dim combo As ExpCombo = Host(New ExpCombo)
        combo.RootDirectory = ExpTree.StartDir.Desktop
        combo.StartUpDirectory = ExpTree.StartDir.Personal
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), combo.SelectedFolder.ShItem.Path)

        Make("a/")
        Make("c/")
        Make("c/deep/")
        Make("c/deep/er/")
        combo.BuildCombo(New CShItem(Root), True)
        ' The new entry's parent is Items(1), the "a" entry, so "x" is expected right after it.
        combo.AddItem(New ExpComboItem(New CShItem(Make("a/x/")), combo.Items(1)), True)
        Assert.True(combo.SelectFolder(Path.Combine(Root, "c", "deep", "er")))
        Assert.Equal(Path.GetFileName(Root) & "|a|x|c|deep|er", String.Join("|", combo.Items.Cast(Of Object)))
        ' Index 5 is "er", the last of root|a|x|c|deep|er.
        Assert.Equal(5, combo.SelectedIndex)
        ' A path outside the built root cannot be selected.
        Assert.False(combo.SelectFolder(Path.GetTempPath()))
        ' A trailing separator still matches the "c" entry at index 3.
        Assert.True(combo.SelectFolder(Path.Combine(Root, "c") & Path.DirectorySeparatorChar))
        Assert.Equal(3, combo.SelectedIndex)
        Assert.False(combo.SelectFolder(Path.Combine(Root, "a", "x", "none", "deeper")))
        ' The failed select of a missing path must leave the entries unchanged.
        Assert.Equal(Path.GetFileName(Root) & "|a|x|c|deep|er", String.Join("|", combo.Items.Cast(Of Object)))
    End Sub

    <Fact>
    Public Sub ExtensionsAndFilterRules()
        ' This list is not hosted; the extension and filter rules work without a window.
        Dim list As New ExpList
        For Each wildcard As String In {"*", "*.*", Nothing}
            list.Extensions = New String() {wildcard}
            ' A bare wildcard or Nothing normalizes to a single empty entry, and so do a Nothing
            ' array and an empty array.
            Assert.Equal({""}, list.Extensions)
        Next
        list.Extensions = Nothing
        Assert.Equal({""}, list.Extensions)
        list.Extensions = New String() {}
        Assert.Equal({""}, list.Extensions)

        Dim report As New CShItem(Make("Report.PDF", 1))
        Dim readme As New CShItem(Make("README", 1))
        ' All three spellings must match "Report.PDF" regardless of case, and none matches the
        ' extensionless README.
        For Each extension As String In {"*.pdf", ".pdf", "pdf"}
            list.Extensions = New String() {extension}
            Assert.True(list.Filter(report))
            Assert.False(list.Filter(readme))
        Next
        list.Extensions = New String() {"readme"}
        ' An entry without a dot is expected to match the extensionless README by its whole name,
        ' case aside.
        Assert.True(list.Filter(readme))
    End Sub

    <Fact>
    Public Sub SizeTexts()
        Dim list As ExpList = Host(New ExpList)
        list.AddItem(Make("kb.bin", 1024))
        list.AddItem(Make("mb.bin", 3 * 1048576))
        ' Exactly 1024 bytes still shows as Bytes, so KB starts only above 1024, and 3 × 1048576
        ' bytes shows as "3 MB".
        Assert.Equal("1024 Bytes|3 MB", Texts(list, 1))
    End Sub
End Class
