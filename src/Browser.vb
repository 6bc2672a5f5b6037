' Combines the folder combo expCB and the file list expLV into one browsing control, with buttons
' for back, forward, up one level, new folder and view style. Every change of the combo's
' selection passes through expCB_SelectedIndexChanged, which records the folder in a back list,
' updates the buttons and raises SelectedFolderChanged. Back and Foward move entries between the
' back and forward lists and set m_navigate before changing the selection, so the handler can tell
' their moves from a fresh selection. Most properties hand their values straight to expLV or
' expCB. The control's view, column widths, sort and folder chain can be written to an XML DataSet
' and restored from it. The Language setter switches the thread's UI culture and reloads the
' resource strings.
Imports System.ComponentModel

<DefaultEvent("SelectedListIndexChanged"), DefaultProperty("SelectedItems")> _
Partial Public Class Browser

    ''' <summary>
    ''' SetLanguage must run after InitializeComponent because it writes tooltips and menu texts on
    ''' controls created there; at construction it uses whatever UI culture the thread already has.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        SetLanguage()
    End Sub

#Region " Private Member Variables "
    ''' <summary>
    ''' Visited folders as combo items, oldest first; the last entry is the folder currently shown,
    ''' so there is somewhere to go back to only when it holds two or more.
    ''' </summary>
    Private m_backList As New ArrayList
    ''' <summary>
    ''' Used as a stack of folders left by Back: the last entry is where Foward goes, and any
    ''' selection not made by Back or Foward empties it.
    ''' </summary>
    Private m_fowardList As New ArrayList
    ''' <summary>
    ''' Set by Back and Foward just before they change the combo selection so the selection handler
    ''' keeps the forward list; the handler sets it back to False.
    ''' </summary>
    Private m_navigate As Boolean = False
    Private m_showFilesAsHidden As Boolean = True
    Private m_language As Language = Language.OperatingSystem
#End Region

#Region " Events "
    ''' <summary>
    ''' This and the three events below are raised from handlers of the inner controls, which pass
    ''' their own sender along, so subscribers receive expLV or expCB as sender rather than this
    ''' Browser.
    ''' </summary>
    Public Event SelectedListIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event SelectedFolderChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event FileActivate(ByVal sender As Object, ByVal e As ExpListItemEventArgs)
    Public Event FolderActivate(ByVal sender As Object, ByVal e As ExpListItemEventArgs)
#End Region

#Region " Shared Member Properties "
    <Description("Open files in ListView when activated."), Category("Options")> _
    Public Property FileOpenOnActivate() As Boolean
        Get
            Return expLV.FileOpenOnActivate
        End Get
        Set(ByVal Value As Boolean)
            expLV.FileOpenOnActivate = Value
        End Set
    End Property
    <Description("Open folders in ListView when activated."), Category("Options")> _
    Public Property FolderOpenOnActivate() As Boolean
        Get
            Return expLV.FolderOpenOnActivate
        End Get
        Set(ByVal Value As Boolean)
            expLV.FolderOpenOnActivate = Value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property SelectedItems() As ListView.SelectedListViewItemCollection
        Get
            Return expLV.SelectedItems
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property SelectedFolder() As ExpComboItem
        Get
            Return expCB.SelectedFolder
        End Get
    End Property
    <Description("Filter sting for file types to be shown in the ListView."), Category("Options")> _
    Public Property Extensions() As String()
        Get
            Return expLV.Extensions
        End Get
        Set(ByVal Value As String())
            expLV.Extensions = Value
        End Set
    End Property
    <Description("Add hidden files to the list."), Category("Options")> _
    Public Property ShowHiddenFiles() As Boolean
        Get
            Return expLV.ShowHiddenFiles
        End Get
        Set(ByVal Value As Boolean)
            ' Hidden folders in the combo follow the same switch, so the list and the combo agree.
            expLV.ShowHiddenFiles = Value
            expCB.ShowHiddenFolders = Value
        End Set
    End Property
    <Description("Add hidden files to the list."), Category("Options")> _
    Public Property ShowFilesAsHidden() As Boolean
        Get
            Return expLV.ShowFilesAsHidden
        End Get
        Set(ByVal Value As Boolean)
            expLV.ShowFilesAsHidden = Value
        End Set
    End Property
    <Description("Choose Language."), Category("Options")> _
    Public Property Language() As Language
        Get
            Return Me.m_language
        End Get
        Set(ByVal Value As Language)
            ' Assigning the value already held does nothing, so setting OperatingSystem on a new
            ' control, which already holds it, neither changes the culture nor reloads strings.
            If m_language = Value Then
                Return
            End If
            m_language = Value
            Select Case Value
                Case Language.English
                    Me.expLV.Language = Language.English
                    ' The culture is changed for the whole calling thread, not only this control,
                    ' so other resource lookups on that thread follow it; it must be set before
                    ' SetLanguage, whose GetString calls read it.
                    System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en")
                    SetLanguage()
                    Me.Refresh()
                Case Language.Deutsch
                    Me.expLV.Language = Language.Deutsch
                    System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("de")
                    SetLanguage()
                    Me.Refresh()
                Case Language.OperatingSystem
                    Me.expLV.Language = Language.OperatingSystem
                    ' Takes the UI culture of the operating system, not the formatting culture,
                    ' which can differ from it.
                    System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.InstalledUICulture
                    SetLanguage()
                    Me.Refresh()
            End Select
        End Set
    End Property

    <Description("ListView Multiselect."), Category("Options")> _
    Public Property Multiselect() As Boolean
        Get
            Return expLV.MultiSelect
        End Get
        Set(ByVal Value As Boolean)
            expLV.MultiSelect = Value
        End Set
    End Property

    <Description("ListView ContextMenu."), Category("Options")> _
    Public Property ListViewContextMenu() As ContextMenu
        Get
            Return Me.expLV.ContextMenu
        End Get
        Set(ByVal Value As ContextMenu)
            Me.expLV.ContextMenu = Value
        End Set
    End Property

    Public ReadOnly Property StandardContextMenu() As ContextMenu
        Get
            Return Me.expLV.m_standardContextMenu
        End Get

    End Property
    Public Property RootDirectory() As ExpTree.StartDir
        Get
            Return expCB.RootDirectory
        End Get
        Set(ByVal Value As ExpTree.StartDir)
            expCB.RootDirectory = Value
            ' Both lists are replaced after the combo has changed and the back list is seeded with
            ' the combo's new selection, so history restarts there; any entries the selection
            ' handler added while the combo changed are discarded.
            m_backList = New ArrayList
            m_fowardList = New ArrayList
            m_backList.Add(expCB.SelectedItem)
            CheckButtons()
        End Set
    End Property
    Public Property StartUpDirectory() As ExpTree.StartDir
        Get
            Return expCB.StartUpDirectory
        End Get
        Set(ByVal Value As ExpTree.StartDir)
            ' Same history reset as RootDirectory, applied after the startup folder changes.
            expCB.StartUpDirectory = Value
            m_backList = New ArrayList
            m_fowardList = New ArrayList
            m_backList.Add(expCB.SelectedItem)
            CheckButtons()
        End Set
    End Property
    Public Property MaxComboDropDownItems() As Integer
        Get
            Return Me.expCB.MaxDropDownItems
        End Get
        Set(ByVal Value As Integer)
            expCB.MaxDropDownItems = Value
        End Set
    End Property
#End Region

#Region " Shared Member Functions "
    Private Sub SetLanguage()
        ' GetString without a culture argument resolves against the thread's CurrentUICulture,
        ' which is why the Language setter changes that culture first; a key missing from the
        ' resources yields Nothing.
        Dim rm As New System.Resources.ResourceManager("ExplorerControls.ControlStrings" _
        , GetType(Browser).Assembly)


        Me.tTip.SetToolTip(Me.btnBack, rm.GetString("Back"))
        Me.tTip.SetToolTip(Me.btnFoward, rm.GetString("Foward"))
        Me.tTip.SetToolTip(Me.btnUpOne, rm.GetString("UpOne"))
        Me.tTip.SetToolTip(Me.btnNew, rm.GetString("New"))
        Me.tTip.SetToolTip(Me.btnView, rm.GetString("View"))
        'Menu
        Me.mnuDetails.Text = rm.GetString("Details")
        Me.mnuList.Text = rm.GetString("List")
        Me.mnuIcons.Text = rm.GetString("Icons")
    End Sub

    Private Sub mnuIcons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuIcons.Click
        Me.expLV.View = View.LargeIcon
    End Sub

    Private Sub mnuList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuList.Click
        Me.expLV.View = View.List
    End Sub

    Private Sub mnuDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDetails.Click
        Me.expLV.View = View.Details
    End Sub

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click
        ' With no combo selection there is no folder to create the new one in.
        If Me.expCB.SelectedIndex < 0 Then
            Return
        End If
        ' ParentForm is read for the dialog position, so the control must sit on a form; InputBox
        ' returns an empty string on Cancel, which the check below treats like an empty name.
        Dim folderName As String = InputBox("Enter Folder Name:", "Create New Folder", , Me.ParentForm.Left + 25, Me.ParentForm.Top + 50)
        Dim path As String = Me.expCB.SelectedFolder.ShItem.Path
        If folderName = "" Then
            Return
        End If
        Dim newPath As String
        ' The name is joined with the separator the path already uses; a path containing neither
        ' separator gets no new folder.
        If path.LastIndexOf("/"c) > -1 Then
            newPath = path & "/" & folderName
        ElseIf path.LastIndexOf("\"c) > -1 Then
            'if root directory then
            If path.Length = 3 Then
                ' A three-character path such as C:\ already ends in the separator, so C:\ and
                ' Data give C:\Data, while C:\Temp gives C:\Temp\Data.
                newPath = path & folderName
            Else
                newPath = path & "\" & folderName
            End If
        Else
            Return
        End If
        Try
            If Not System.IO.Directory.Exists(newPath) Then
                System.IO.Directory.CreateDirectory(newPath)
                ' Refreshing the current folder makes the new directory appear in the list, which
                ' is then focused and the entry whose path equals newPath selected; each list
                ' item's Tag must be a CShItem for the cast to succeed.
                Me.expCB.RefreshCombo(Me.expCB.SelectedFolder)
                Me.expLV.Select()
                For Each item As ListViewItem In Me.expLV.Items
                    If CType(item.Tag, CShItem).Path = newPath Then
                        item.Selected = True
                    End If
                Next
            Else
                Dim rm As New System.Resources.ResourceManager("ExplorerControls.ControlStrings" _
            , GetType(Browser).Assembly)

                ' A folder that already exists under that name is reported as an error, not
                ' reused.
                MessageBox.Show(rm.GetString("CouldNotCreateFolder") + ControlChars.NewLine + newPath, rm.GetString("Error"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch exc As Exception
            Dim rm As New System.Resources.ResourceManager("ExplorerControls.ControlStrings" _
            , GetType(Browser).Assembly)

            ' Failures from CreateDirectory or the refresh, such as invalid characters or missing
            ' write rights, land here and are shown with their stack trace.
            MessageBox.Show(exc.Message + ControlChars.NewLine + _
                            exc.StackTrace, rm.GetString("Error"), _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
    End Sub

    Private Sub btnView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnView.Click
        ' The point is given in btnView's coordinates, so the menu opens relative to the button.
        viewMenu.Show(Me.btnView, New System.Drawing.Point(0, Me.btnView.Top + Me.btnView.Height))
    End Sub

    Private Sub viewMenu_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles viewMenu.Popup
        ' All three checks are cleared first so only the current view is ticked; SmallIcon or Tile
        ' leave none ticked.
        Me.mnuDetails.Checked = False
        Me.mnuIcons.Checked = False
        Me.mnuList.Checked = False
        Select Case Me.expLV.View
            Case View.Details
                Me.mnuDetails.Checked = True
            Case View.LargeIcon
                Me.mnuIcons.Checked = True
            Case View.List
                Me.mnuList.Checked = True
        End Select
    End Sub

    Private Sub expCB_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles expCB.SelectedIndexChanged
        ' An index of -1, as set by SelectFolder with an item not in the combo, changes no
        ' history, buttons or events.
        If expCB.SelectedIndex < 0 Then
            Return
        End If

        'Dublicate Entries in back list NO
        If Not m_backList.Count <= 1 Then
            ' Only an item already filling the last two slots is skipped; a single earlier copy is
            ' still appended, which Back relies on, since it expects this handler to push exactly
            ' one entry that it then removes.
            If m_backList(m_backList.Count - 1) Is expCB.SelectedItem And _
            m_backList(m_backList.Count - 2) Is expCB.SelectedItem Then
                Return
            End If
        End If

        m_backList.Add(expCB.SelectedItem)

        'if this is a new item then clear the foward list history
        If Not m_navigate Then
            m_fowardList.Clear()
        End If


        ' Buttons are updated after the add so Back enables once a second folder is recorded;
        ' resetting m_navigate here limits each Back or Foward to the one selection change it
        ' causes.
        CheckButtons()
        m_navigate = False

        'check for rootdirectory
        If expCB.Items.IndexOf(expCB.SelectedItem) > 0 Then
            ' Only index 0 disables Up One, which matters because UpOne moves to the selected
            ' item's Parent.
            Me.btnUpOne.Enabled = True
        Else
            Me.btnUpOne.Enabled = False
        End If

        'check for link or path items
        Dim shItem As CShItem = CType(expCB.SelectedItem, ExpComboItem).ShItem
        ' Paths starting with :: are shell namespace names rather than directories; New is offered
        ' only for folders that are neither links nor such paths nor paths with /.
        If shItem.IsLink Or shItem.Path.StartsWith("::") Or shItem.Path.LastIndexOf("/"c) > -1 Then
            Me.btnNew.Enabled = False
        Else
            Me.btnNew.Enabled = True
        End If

        ' The combo's own sender and arguments are passed on unchanged.
        RaiseEvent SelectedFolderChanged(sender, e)
    End Sub

    Private Sub expLV_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles expLV.SelectedIndexChanged
        RaiseEvent SelectedListIndexChanged(sender, e)
    End Sub

    Private Sub expLV_FileActivate(ByVal sender As Object, ByVal e As ExpListItemEventArgs) Handles expLV.FileActivate
        RaiseEvent FileActivate(sender, e)
    End Sub

    Private Sub expLV_FolderActivate(ByVal sender As Object, ByVal e As ExpListItemEventArgs) Handles expLV.FolderActivate
        RaiseEvent FolderActivate(sender, e)
    End Sub

    Public Sub SortByColumn(ByVal columnIndex As Integer, ByVal sortorder As System.Windows.Forms.SortOrder, _
    Optional ByVal showIcon As Boolean = True)
        ' Delegates entirely to the list view; LoadState calls the same method with showIcon
        ' False.
        Me.expLV.SortByColumn(columnIndex, sortorder, showIcon)
    End Sub

    Public Sub SaveState(ByVal xmlFile As String)
        ' Only the ending of the name is checked, case-insensitively, so a name ending in .XML
        ' passes, and anything else throws before a file is written.
        If Not xmlFile.ToLower.EndsWith(".xml") Then
            Throw New ApplicationException("Setting file must be an XML file.")
        End If
        ' LoadState looks the tables up by the names given here, so they must match between the
        ' two methods.
        Dim dSet As New DataSet("BrowserState")
        Dim selectedFoldersTable As New DataTable("Folders")
        Dim columnWidthTable As DataTable
        Dim sizeTable As DataTable
        Dim sortingTable As DataTable
        Dim viewTable As DataTable

        Dim cItem As ExpComboItem = Me.SelectedFolder
        Dim chain As New ArrayList
        Dim folderColumn As DataColumn
        folderColumn = New DataColumn("Path", System.Type.GetType("System.String"))
        selectedFoldersTable.Columns.Add(folderColumn)
        dSet.Tables.Add(selectedFoldersTable)

        'Build the item chain arraylist
        Do Until IsNothing(cItem)
            ' Inserting at index 0 while walking Parent links up to Nothing stores the chain root
            ' first: a selected C:\Temp\Data under C:\Temp under C:\ gives rows C:\, C:\Temp,
            ' C:\Temp\Data; if SelectedFolder is Nothing the table stays empty.
            chain.Insert(0, cItem)
            cItem = cItem.Parent
        Loop

        For Each cItem In chain
            Dim row = selectedFoldersTable.NewRow()
            row(0) = cItem.ShItem.Path
            selectedFoldersTable.Rows.Add(row)
        Next

        'View Style
        viewTable = New DataTable("View")
        Dim viewStyleColumn As DataColumn
        viewStyleColumn = New DataColumn("ViewStyle")
        dSet.Tables.Add(viewTable)
        viewTable.Columns.Add(viewStyleColumn)
        Dim r = viewTable.NewRow
        ' The enum name is stored as text, which LoadState matches against LargeIcon and List.
        r(0) = Me.expLV.View.ToString
        viewTable.Rows.Add(r)

        'ColumnWidths
        columnWidthTable = New DataTable("Columns")

        Dim widthColumn As DataColumn
        widthColumn = New DataColumn("Width")
        dSet.Tables.Add(columnWidthTable)
        columnWidthTable.Columns.Add(widthColumn)

        ' One row per column in column order; LoadState applies them by position.
        For Each col As ColumnHeader In Me.expLV.Columns
            Dim row = columnWidthTable.NewRow
            row(0) = col.Width
            columnWidthTable.Rows.Add(row)
        Next

        'Size
        sizeTable = New DataTable("Size")
        Dim width As DataColumn
        Dim height As DataColumn
        width = New DataColumn("Width")
        height = New DataColumn("Height")

        dSet.Tables.Add(sizeTable)
        sizeTable.Columns.Add(width)
        sizeTable.Columns.Add(height)
        Dim rs = sizeTable.NewRow
        rs(0) = Me.Width
        rs(1) = Me.Height
        sizeTable.Rows.Add(rs)
        'sortorder
        sortingTable = New DataTable("Sorting")
        Dim colIndex As DataColumn
        Dim order As DataColumn
        colIndex = New DataColumn("ColumnIndex")
        order = New DataColumn("Order")
        dSet.Tables.Add(sortingTable)
        sortingTable.Columns.Add(colIndex)
        sortingTable.Columns.Add(order)
        Dim rso = sortingTable.NewRow
        ' The list view's sort fields are read directly; LoadState treats a saved column index of
        ' -1 as no sorting.
        rso(0) = Me.expLV.m_sortColumn
        rso(1) = Me.expLV.m_SortOrder
        sortingTable.Rows.Add(rso)


        ' WriteXml creates the file or overwrites one already at that path.
        dSet.WriteXml(xmlFile)
    End Sub

    Public Sub LoadState(ByVal xmlFile As String, Optional ByVal loadView As Boolean = True, _
    Optional ByVal loadColumnWidth As Boolean = True, Optional ByVal loadSortOrder As Boolean = True, _
    Optional ByVal loadSelectedFolder As Boolean = True)
        ' A missing file returns silently and leaves the current state unchanged.
        If Not System.IO.File.Exists(xmlFile) Then
            Return
        End If
        Dim dSet As New DataSet
        Try
            Dim readerSettings As New System.Xml.XmlReaderSettings
            ' DTD processing is refused and no resolver is set, so the reader loads no external
            ' DTDs or entities named in the file; a file containing a DTD throws and goes to the
            ' Catch below.
            readerSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            readerSettings.XmlResolver = Nothing
            Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(xmlFile, readerSettings)
                dSet.ReadXml(reader)
            End Using
            'Load view
            If loadView Then
                ' Compared as text; any value other than LargeIcon or List, SmallIcon included,
                ' restores Details.
                Dim viewString As Object = dSet.Tables("View").Rows(0)(0)
                If viewString = "LargeIcon" Then
                    Me.expLV.View = View.LargeIcon
                ElseIf viewString = "List" Then
                    Me.expLV.View = View.List
                Else
                    Me.expLV.View = View.Details
                End If
            End If

            'Load Column Width
            Dim i As Integer
            Dim s As String
            If loadColumnWidth Then
                For i = 0 To dSet.Tables("Columns").Rows.Count - 1
                    ' Widths apply by position, so more saved rows than list columns throws into
                    ' the Catch after the view has already been applied.
                    Me.expLV.Columns(i).Width = CType(dSet.Tables("Columns").Rows(i)(0), Integer)
                Next
            End If

            'Load sort order
            If loadSortOrder Then
                ' The order text is lower-cased, so descending in any case restores a descending
                ' sort and every other value sorts ascending.
                s = dSet.Tables("Sorting").Rows(0)(1).ToString.ToLower
                Dim sorder As SortOrder
                If s = "descending" Then
                    sorder = SortOrder.Descending
                Else
                    sorder = SortOrder.Ascending
                End If
                i = CType(dSet.Tables("Sorting").Rows(0)(0), Integer)
                If i > -1 Then
                    expLV.SortByColumn(i, sorder, False)
                End If
            End If

            'Load selected folder
            Dim foundIndex As Integer
            Dim cItem As ExpComboItem
            Dim lItem As ExpComboItem
            Dim cString As String
            Dim lShItem As CShItem
            If loadSelectedFolder Then
                ' The combo is rebuilt, sorted, from its first item's shell item before the saved
                ' folder is looked up, so it needs at least one item.
                expCB.BuildCombo(CType(expCB.Items(0), ExpComboItem).ShItem, True)
                ' The last Folders row is the deepest saved folder; the chain walk below runs only
                ' when selecting it directly fails.
                cString = dSet.Tables("Folders").Rows(dSet.Tables("Folders").Rows.Count - 1)(0)
                If Not expCB.SelectFolder(cString) Then
                    foundIndex = 0
                    For i = 0 To dSet.Tables("Folders").Rows.Count - 1
                        ' foundIndex is not reset between rows, so each saved row is searched for
                        ' after the previous match; with Desktop at 0 and C:\ at 3 but no C:\Temp,
                        ' rows Desktop, C:\, C:\Temp match 0 and 3, the third runs off the end,
                        ' leaving i at 2 and cItem at C:\.
                        While CType(expCB.Items(foundIndex), ExpComboItem).ShItem.Path <> _
                        CStr(dSet.Tables("Folders").Rows(i)(0))
                            foundIndex += 1
                            If foundIndex >= expCB.Items.Count Then
                                Exit While
                            End If
                        End While
                        If foundIndex < expCB.Items.Count Then
                            cItem = CType(expCB.Items(foundIndex), ExpComboItem)
                        Else
                            Exit For
                        End If
                    Next
                    ' Every saved row was found in the combo, so the deepest match is selected and
                    ' nothing needs adding.
                    If foundIndex < expCB.Items.Count Then
                        expCB.SelectedIndex = expCB.Items.IndexOf(cItem)
                        Return
                    End If
                    ' Continues from the first missing row, adding each saved subfolder under the
                    ' last item found; one that no longer exists ends in the Catch.
                    For i = i To dSet.Tables("Folders").Rows.Count - 1
                        Try
                            ' Continuing the example, C:\Temp is looked up among C:\'s
                            ' subdirectories and added, then each deeper row under it; if no row
                            ' matched at all, cItem is still Nothing and the first access throws
                            ' into this Catch.
                            cString = CType(dSet.Tables("Folders").Rows(i)(0), String)
                            lItem = Nothing
                            For Each lShItem In cItem.ShItem.GetDirectories(False)
                                If lShItem.Path = cString Then
                                    lItem = New ExpComboItem(lShItem, cItem)
                                End If
                            Next
                            ' Each added item becomes the parent for the next row, and the last
                            ' one added is selected after the loop.
                            expCB.AddItem(lItem, True)
                            cItem = lItem
                        Catch
                            ' Assigns through expCB rather than the Browser properties, so this
                            ' reset leaves the back and forward lists as they were.
                            Dim sd As ExpTree.StartDir = expCB.StartUpDirectory
                            expCB.RootDirectory = expCB.RootDirectory
                            expCB.StartUpDirectory = sd
                            Return
                        End Try

                    Next
                    expCB.SelectedIndex = expCB.Items.IndexOf(cItem)
                End If
            End If
        Catch ex As Exception
            'error reverting to default directory when buildcombo fails and then reselect root directory
            Dim sd As ExpTree.StartDir = expCB.StartUpDirectory
            ' Any step of the load already applied before the failure, such as the view or the
            ' column widths, stays applied.
            expCB.RootDirectory = expCB.RootDirectory
            expCB.StartUpDirectory = sd
        End Try
    End Sub

    Public Function SelectFolder(ByVal startDir As ExpTree.StartDir) As Boolean
        Dim shItem As CShItem
        ' Val turns the enum into its number: 0 selects the desktop and any other value is passed
        ' on as a CSIDL number to build the shell item.
        If CInt(Val(startDir)) = 0 Then
            shItem = CShItem.GetDeskTop()
        Else
            shItem = New CShItem(CType(CInt(Val(startDir)), ShellDll.CSIDL))
        End If
        ' The combo's result is returned as is, so False means the folder was not selected.
        Return Me.expCB.SelectFolder(shItem)
    End Function

    Public Function SelectFolder(ByVal item As CShItem) As Boolean
        Return Me.expCB.SelectFolder(item)
    End Function

    Public Function SelectFolder(ByVal path As String) As Boolean
        Return Me.expCB.SelectFolder(path)
    End Function
    Public Sub SelectFolder(ByVal item As ExpComboItem)
        ' An item not in the combo gives index -1, which clears the selection; the selection
        ' handler ignores that case.
        expCB.SelectedIndex = expCB.Items.IndexOf(item)
    End Sub
    Public Sub SelectFolder(ByVal index As Integer)
        ' An index outside the combo's items makes the ComboBox throw ArgumentOutOfRangeException.
        expCB.SelectedIndex = index
    End Sub
    Public Function BuildCombo(ByVal rootItem As CShItem, Optional ByVal sort As Boolean = True) As Boolean
        ' After the rebuild, history restarts at the combo's new selection as in the RootDirectory
        ' setter; True is returned whatever the build did.
        expCB.BuildCombo(rootItem, sort)
        m_backList = New ArrayList
        m_fowardList = New ArrayList
        m_backList.Add(expCB.SelectedItem)
        CheckButtons()
        Return True
    End Function
    Public Sub UpOne()
        ' Requires a selected folder; the Up One button is enabled only when the selection is past
        ' index 0.
        Dim newSelectedItem As ExpComboItem = Me.expCB.SelectedFolder.Parent
        expCB.SelectedIndex = expCB.Items.IndexOf(newSelectedItem)
    End Sub

    Public Sub Foward()
        If m_fowardList.Count <= 0 Then
            Return
        End If
        ' With back list A, B and forward list C, selecting C makes the handler append it, giving
        ' A, B, C, and keep the forward list because m_navigate is set; C is then removed, leaving
        ' the forward list empty.
        m_navigate = True
        expCB.SelectedIndex = expCB.Items.IndexOf(m_fowardList(m_fowardList.Count - 1))
        m_fowardList.RemoveAt(m_fowardList.Count - 1)
        ' Called again because the handler updated the buttons before the forward entry was
        ' removed.
        CheckButtons()
    End Sub

    Public Sub Back()
        ' A selection to leave and at least one earlier folder are both needed, since the last
        ' back entry is the current folder.
        If Not ((expCB.SelectedIndex >= 0) And (m_backList.Count > 1)) Then
            Return
        End If
        Dim currentItem As ExpComboItem = CType(m_backList(m_backList.Count - 1), ExpComboItem)
        m_backList.RemoveAt(m_backList.Count - 1)
        m_fowardList.Add(currentItem)
        m_navigate = True
        ' Setting SelectedIndex runs the selection handler, which appends the previous folder
        ' again: A, B, C with C current becomes A, B after the first removal, A, B, B after the
        ' handler, and A, B after the second removal, with C on the forward list.
        expCB.SelectedIndex = expCB.Items.IndexOf(m_backList(m_backList.Count - 1))
        m_backList.RemoveAt(m_backList.Count - 1)
        CheckButtons()
    End Sub

    Private Sub CheckButtons()
        ' Forward needs any entry; Back needs two because the last back entry is the folder on
        ' screen.
        If m_fowardList.Count < 1 Then
            Me.btnFoward.Enabled = False
        Else
            Me.btnFoward.Enabled = True
        End If
        If m_backList.Count < 2 Then
            Me.btnBack.Enabled = False
        Else
            Me.btnBack.Enabled = True
        End If
    End Sub
#End Region

#Region " Shared Member Event "
    ''' <summary>
    ''' The three button handlers only call the public methods, so code calling Back, Foward or
    ''' UpOne directly gets the same behaviour as a click.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Back()
    End Sub

    Private Sub btnFoward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFoward.Click
        Foward()
    End Sub

    Private Sub btnUpOne_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpOne.Click
        UpOne()
    End Sub

#End Region

End Class
