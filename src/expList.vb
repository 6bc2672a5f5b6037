' A ListView that lists shell items, folders first and then files, taken from a bound tree or
' combo box, from dropped files, or from direct AddItem calls. Fill gathers a folder's children
' and hands them to AddItems. AddItems filters them by extension and builds one ListViewItem per
' item, with either a path column or size, type and date columns, plus a system icon index. Each
' CShItem is kept in Tag, where activation, refresh, sorting and painting read it back. At most
' one of tree or combo is bound; while one is, navigation and F5 go through it and drops and Clear
' All are disabled. Column clicks sort through ExpListComparer and draw arrow icons in the header
' with native messages, and after each paint hidden items' icons are redrawn dimmed.
#Region " Imports "

Imports System.IO
Imports System.ComponentModel
Imports System.Globalization
Imports System.Resources
Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' Every ListViewItem added here carries its CShItem in Tag, and most handlers below cast Tag
''' straight back to CShItem.
''' </summary>
Public Class ExpList
  Inherits System.Windows.Forms.ListView

#Region " Imports "
  ''' <summary>
  ''' The Int32 overload carries LVM_GETHEADER and HDM_SETIMAGELIST; the LVCOLUMN overload passes
  ''' the structure by reference so LVM_SETCOLUMN can read its fields.
  ''' </summary>
  Private Declare Auto Function SendMessage Lib "User32.dll" (ByVal hWnd As IntPtr, _
    ByVal msg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As IntPtr
  Private Declare Auto Function SendMessage Lib "User32.dll" (ByVal hWnd As IntPtr, _
    ByVal Msg As Int32, ByVal wParam As Int32, ByRef lParam As LVCOLUMN) As IntPtr
  ''' <summary>
  ''' Draws one image of a native image list onto a device context; ShowHidden calls it with the
  ''' system image list handles and the item's ImageIndex.
  ''' </summary>
  Private Declare Ansi Function ImageList_DrawEx Lib "comctl32" (ByVal hIml As IntPtr, _
    ByVal i As Int32, ByVal hdcDst As IntPtr, ByVal x As Int32, ByVal y As Int32, _
    ByVal dx As Int32, ByVal dy As Int32, ByVal rgbBk As Int32, ByVal rgbFg As Int32, _
    ByVal fStyle As Int32) As Int32
#End Region

#Region " Structures "
  ''' <summary>
  ''' Sequential layout keeps the fields in the native LVCOLUMN order so the list view reads them at
  ''' the right offsets; SortByColumn's mask names only the format and image fields.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=8)> _
  Structure LVCOLUMN
    Dim mask As Integer
    Dim fmt As Integer
    Dim cx As Integer
    Dim pszText As IntPtr
    Dim cchTextMax As Integer
    Dim iSubItem As Integer
    Dim iImage As Integer
    Dim iOrder As Integer
  End Structure
#End Region

#Region " Constants "
  ''' <summary>
  ''' Each message number is the list view or header message base plus an offset; all three are sent
  ''' by SortByColumn.
  ''' </summary>
  Private Const LVM_GETHEADER = &H1000 + 31
  Private Const HDM_SETIMAGELIST As Integer = &H1200 + 8
  Private Const LVM_SETCOLUMN As Integer = &H1000 + 26

  Private Const LVCF_FMT = &H1
  Private Const LVCF_IMAGE = &H10
  Private Const LVCFMT_IMAGE As Integer = &H800
  Private Const LVCF_BITMAP_ON_RIGHT As Integer = &H1000
  Private Const LVCF_STRING As Integer = &H4000
  Private Const WM_PAINT As Integer = 15

  ''' <summary>
  ''' ShowHidden combines ILD_TRANSPARENT with ILD_SELECTED so hidden items' icons are drawn blended
  ''' with the selection colour.
  ''' </summary>
  Private Const ILD_NORMAL As Integer = &H0
  Private Const ILD_TRANSPARENT As Integer = &H1
  Private Const ILD_BLEND25 As Integer = &H2
  Private Const ILD_SELECTED As Integer = &H4
  Private Const ILD_MASK As Integer = &H10
  Private Const ILD_IMAGE As Integer = &H20

#End Region

#Region " Declaration "


  ''' <summary>
  ''' Raised from ItemActivate instead of opening the item, when the matching OpenOnActivate
  ''' property is False; the arguments wrap the first selected ListViewItem.
  ''' </summary>
  Public Event FileActivate(ByVal sender As Object, ByVal e As ExplorerControls.ExpListItemEventArgs)
  Public Event FolderActivate(ByVal sender As Object, ByVal e As ExplorerControls.ExpListItemEventArgs)


  Friend WithEvents m_standardContextMenu As ContextMenu
  Friend WithEvents viewMenu As System.Windows.Forms.MenuItem
  Friend WithEvents details As System.Windows.Forms.MenuItem
  Friend WithEvents list As System.Windows.Forms.MenuItem
  Friend WithEvents icons As System.Windows.Forms.MenuItem
  Friend WithEvents selectAll As System.Windows.Forms.MenuItem
  Friend WithEvents clearAll As System.Windows.Forms.MenuItem
  Friend WithEvents open As System.Windows.Forms.MenuItem
  Friend WithEvents spacer1 As System.Windows.Forms.MenuItem
  Friend WithEvents spacer2 As System.Windows.Forms.MenuItem
  ''' <summary>
  ''' The two possible content sources; the ExplorerTree and ExplorerCombo setters clear one when
  ''' the other is set, and the handlers below refill the list from their events.
  ''' </summary>
  Private WithEvents m_expTree As ExplorerControls.ExpTree
  Private WithEvents m_expCombo As ExplorerControls.ExpCombo

  ''' <summary>
  ''' Holds the header sort arrows loaded in SetupImageList; SortByColumn uses index 0 for ascending
  ''' and 1 for descending.
  ''' </summary>
  Friend WithEvents images As System.Windows.Forms.ImageList

#End Region

  Friend WithEvents ColumnHeaderName As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeaderPath As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeaderSize As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeaderType As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeaderModifyDate As System.Windows.Forms.ColumnHeader

  ''' <summary>
  ''' Nothing in this class assigns it, so GetDetails compares write times against DateTime's
  ''' default value.
  ''' </summary>
  Private testTime As DateTime

#Region " Column Data "
  ''' <summary>
  ''' State of the last column click: ColumnClick toggles the order when the same column is clicked
  ''' again, and m_sortColumn is -1 until a first sort.
  ''' </summary>
  Friend m_SortOrder As System.Windows.Forms.SortOrder
  Friend m_sortColumn As Integer
#End Region

  Private components As System.ComponentModel.IContainer

  ''' <summary>
  ''' After the Extensions setter this always has at least one element, and {""} means no filtering;
  ''' both Filter overloads index element 0 without a length check.
  ''' </summary>
  Private m_filter() As String
  Private m_showPaths As Boolean
  Private m_sortable As Boolean
  Private m_subFolders As Boolean
  Private m_filesOnly As Boolean
  Private m_showHiddenFiles As Boolean
  Private m_showFilesAsHidden As Boolean
  Private m_language As Language

  Private m_fileOpenOnActivate As Boolean
  Private m_folderOpenOnActivate As Boolean


#Region " Properties "

  <Category("Controls"), _
    Description("Combo Box to determine the contents of the list.")> _
  Public Property ExplorerCombo() As ExplorerControls.ExpCombo
    Set(ByVal Value As ExplorerControls.ExpCombo)
      ' Nothing is ignored and the current binding stays. Otherwise the list is filled at once
      ' from the combo's selection, and the tree is detached so F5, folder opening, drops and
      ' Clear All follow the combo.
      If Not IsNothing(Value) Then
        m_expCombo = Value
        If m_expCombo.SelectedIndex > -1 Then
          Fill(DirectCast(m_expCombo.SelectedItem, ExplorerControls.ExpComboItem).ShItem)
        End If
        m_expTree = Nothing
      End If
    End Set
    Get
      Return m_expCombo
    End Get
  End Property

  <Category("Controls"), _
    Description("Tree view to determine the contents of the list.")> _
  Public Property ExplorerTree() As ExpTree
    Set(ByVal Value As ExpTree)
      ' Same as the combo setter: fill from the current tree node, then detach the combo so only
      ' one source drives the list.
      If Not IsNothing(Value) Then
        m_expTree = Value
        If Not IsNothing(m_expTree.SelectedItem) Then
          Fill(m_expTree.SelectedItem)
        End If
        m_expCombo = Nothing
      End If
    End Set
    Get
      Return m_expTree
    End Get
  End Property


  <Category("Options"), _
    Description("Filter file types.")> _
  Public Property Extensions() As String()
    Set(ByVal Value As String())
      ' Nothing, an empty array, a Nothing first element, or a first element of "*" or "*.*"
      ' all become {""}, which Filter reads as "accept everything". Only the first element is
      ' checked for these wildcards.
      If IsNothing(Value) Then
        m_filter = New String() {""}
      ElseIf Value.Length = 0 OrElse IsNothing(Value(0)) Then
        m_filter = New String() {""}
      ElseIf Value(0).Trim = "*" Or Value(0).Trim = "*.*" Then
        m_filter = New String() {""}
      Else
        ' Stored as given; entries such as "*.txt", ".TXT" or "txt" all work because Filter
        ' compares only the lowercased text after the last dot.
        m_filter = Value
      End If
    End Set
    Get
      Return m_filter
    End Get
  End Property

  <Category("Options"), _
    Description("Show file paths (file details are shown when set to False).")> _
  Public Property ShowPaths() As Boolean
    Set(ByVal Value As Boolean)
      ' SetColumns rebuilds the headers and re-adds every item, because path mode and detail mode
      ' give items different subitems.
      m_showPaths = Value
      SetColumns()
    End Set
    Get
      Return m_showPaths
    End Get
  End Property

  <Category("Options"), _
    Description("Determines if the list can be sorted by clicking the column headers.")> _
  Public Property Sortable() As Boolean
    Set(ByVal Value As Boolean)
      ' Only SortByColumn reads this and returns at once when it is False; ColumnClick still
      ' updates m_SortOrder.
      m_sortable = Value
    End Set
    Get
      Return m_sortable
    End Get
  End Property

  <Category("Options"), _
    Description("Include sub-folders in GetFiles() method.")> _
  Public Property SubFolders() As Boolean
    Set(ByVal Value As Boolean)
      ' Read only by AddFilesFromFolder, which runs only when FilesOnly is True, so without
      ' FilesOnly this has no effect.
      m_subFolders = Value
    End Set
    Get
      Return m_subFolders
    End Get
  End Property

  <Category("Options"), _
    Description("Only add files to the list.")> _
  Public Property FilesOnly() As Boolean
    Set(ByVal Value As Boolean)
      ' With FilesOnly, folders are not listed but replaced by their files; the list is not
      ' refreshed here, so the change applies to items added afterwards.
      m_filesOnly = Value
    End Set
    Get
      Return m_filesOnly
    End Get
  End Property

  <Category("Options"), _
    Description("Add hidden files to the list.")> _
  Public Property ShowHiddenFiles() As Boolean
    Set(ByVal Value As Boolean)
      ' Also gates the hidden-icon repaint in WndProc; changing it does not refresh the list.
      m_showHiddenFiles = Value
    End Set
    Get
      Return m_showHiddenFiles
    End Get
  End Property

  <Category("Options"), _
    Description("Add hidden files to the list.")> _
  Public Property ShowFilesAsHidden As Boolean
    Set(ByVal value As Boolean)
      ' Only when this and ShowHiddenFiles are both True does WndProc redraw hidden items' icons
      ' dimmed.
      m_showFilesAsHidden = value
    End Set
    Get
      Return m_showFilesAsHidden
    End Get
  End Property

  <Category("Options"), _
   Description("Choose Language.")> _
  Public Property Language() As ExplorerControls.Language
    Set(ByVal Value As ExplorerControls.Language)
      ' Returning on an unchanged value skips relabeling. The other branches change the UI culture
      ' of the whole calling thread, so other resource lookups on that thread follow it too.
      If m_language = Value Then
        Exit Property
      End If
      m_language = Value
      Select Case Value
        Case ExplorerControls.Language.English
          System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en")
          SetLanguage()
          Me.Refresh()
        Case ExplorerControls.Language.Deutsch
          System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("de")
          SetLanguage()
          Me.Refresh()
        Case ExplorerControls.Language.OperatingSystem
          ' OperatingSystem uses the operating system's UI culture, not the formatting culture.
          System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.InstalledUICulture
          SetLanguage()
          Me.Refresh()
      End Select
    End Set
    Get
      Return m_language
    End Get
  End Property


  <Category("Options"), _
    Description("Open files when activated.")> _
  Public Property FileOpenOnActivate() As Boolean
    Set(ByVal value As Boolean)
      ' When False, activating a file raises FileActivate; when True, OpenListItems starts the
      ' file.
      m_fileOpenOnActivate = value
    End Set
    Get
      Return m_fileOpenOnActivate
    End Get
  End Property

  <Category("Options"), _
    Description("Open folders when activated.")> _
  Public Property FolderOpenOnActivate() As Boolean
    Set(ByVal value As Boolean)
      m_folderOpenOnActivate = value
    End Set
    Get
      Return m_folderOpenOnActivate
    End Get
  End Property

#End Region

#Region " StandardContextMenu "

  ''' <summary>
  ''' The same menu SetupContextMenu assigns to ContextMenu, exposed so a host can reach its items.
  ''' </summary>
  Public ReadOnly Property StandardContextMenu() As ContextMenu
    Get
      Return m_standardContextMenu
    End Get
  End Property

#End Region

#Region " Constructor "

  ''' <summary>
  ''' The steps run in dependency order: the container before the image list placed in it, the
  ''' filter before any item is added, and the column setup last, since it labels the headers
  ''' created here.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    Me.components = New System.ComponentModel.Container
    Me.ColumnHeaderName = New System.Windows.Forms.ColumnHeader
    Me.ColumnHeaderName.Width = 150
    Me.ColumnHeaderPath = New System.Windows.Forms.ColumnHeader
    Me.ColumnHeaderSize = New System.Windows.Forms.ColumnHeader
    Me.ColumnHeaderSize.TextAlign = HorizontalAlignment.Right
    Me.ColumnHeaderType = New System.Windows.Forms.ColumnHeader
    Me.ColumnHeaderModifyDate = New System.Windows.Forms.ColumnHeader
    Me.ColumnHeaderModifyDate.Width = 140
    SetupImageList()
    SetupContextMenu()
    ' Both Filter overloads read m_filter(0), so the filter must exist before SetColumns and any
    ' AddItem call.
    Extensions = New String() {""}
    ' No column is sorted yet.
    m_sortColumn = -1
    AllowDrop = True
    SetColumns()
  End Sub

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      ' The sort-arrow ImageList was created inside this container, so it is disposed here with
      ' it.
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

#End Region

#Region " Setup List "
  Private Sub SetupContextMenu()
    Dim resources As ResourceManager
    ' Same resource base name as SetLanguage; menu captions are read once at construction, and
    ' SetLanguage relabels only the column headers.
    resources = New ResourceManager("ExplorerControls.ControlStrings", GetType(ExpList).Assembly)

    Me.m_standardContextMenu = New System.Windows.Forms.ContextMenu
    Me.open = New System.Windows.Forms.MenuItem
    Me.spacer1 = New System.Windows.Forms.MenuItem
    Me.selectAll = New System.Windows.Forms.MenuItem
    Me.clearAll = New System.Windows.Forms.MenuItem
    Me.spacer2 = New System.Windows.Forms.MenuItem
    Me.viewMenu = New System.Windows.Forms.MenuItem
    Me.details = New System.Windows.Forms.MenuItem
    Me.list = New System.Windows.Forms.MenuItem
    Me.icons = New System.Windows.Forms.MenuItem

    Me.m_standardContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.open, Me.spacer1, Me.selectAll, Me.clearAll, spacer2, Me.viewMenu})
    '
    'Open
    '
    Me.open.Text = resources.GetString("Open")

    Me.selectAll.Text = resources.GetString("Select_All")
    Me.clearAll.Text = resources.GetString("Clear_All")
    Me.viewMenu.Text = resources.GetString("View")
    Me.details.Text = resources.GetString("Details")
    Me.list.Text = resources.GetString("List")
    Me.icons.Text = resources.GetString("Icons")

    ' A MenuItem whose text is "-" renders as a separator line.
    Me.spacer1.Text = "-"
    Me.spacer2.Text = "-"

    ' Indices match the order given to AddRange above.
    Me.open.Index = 0
    Me.spacer1.Index = 1
    Me.selectAll.Index = 2
    Me.clearAll.Index = 3
    Me.spacer2.Index = 4
    Me.viewMenu.Index = 5

    Me.viewMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.details, Me.list, Me.icons})

    ' 
    ' details
    ' 
    Me.details.Index = 0
    ' 
    'list
    ' 
    Me.list.Index = 1
    ' 
    ' icons
    ' 
    Me.icons.Index = 2

    ' RadioCheck shows the check as a dot; viewMenu_Popup sets which of the three is checked.
    Me.details.RadioCheck = True
    Me.list.RadioCheck = True
    Me.icons.RadioCheck = True

    Me.ContextMenu = m_standardContextMenu
  End Sub

  Private Sub SetupImageList()
    Dim resources As ResourceManager
    ' This ResourceManager reads the resources named after the ExpList type, which hold the image
    ' stream.
    resources = New ResourceManager(GetType(ExpList))

    Me.images = New System.Windows.Forms.ImageList(Me.components)
    Me.images.ImageSize = New System.Drawing.Size(16, 16)
    Me.images.ImageStream = CType(resources.GetObject("images.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.images.TransparentColor = System.Drawing.Color.Transparent
  End Sub

  Private Sub SetColumns()
    ' The header objects are reused, so clearing first keeps them from being added twice.
    Me.Columns.Clear()


    Select Case m_showPaths
      Case False
        Me.Columns.Clear()
        Me.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeaderName, _
                                                      Me.ColumnHeaderSize, _
                                                      Me.ColumnHeaderType, _
                                                      Me.ColumnHeaderModifyDate})

        ' Both branches force Details, as column headers only appear in that view.
        View = View.Details
      Case True
        Me.Columns.Clear()
        Me.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeaderName, _
                                                      Me.ColumnHeaderPath})

        View = View.Details
    End Select
    ' Headers are relabeled, then RefreshList rebuilds every item so its subitems match the new
    ' column set.
    SetLanguage()
    RefreshList()


  End Sub
  Private Sub SetLanguage()
    Dim resources As ResourceManager
    resources = New ResourceManager("ExplorerControls.ControlStrings", GetType(ExpList).Assembly)

    ColumnHeaderName.Text = resources.GetString("Name")
    ColumnHeaderPath.Text = resources.GetString("Path")
    ColumnHeaderType.Text = resources.GetString("Type")
    ColumnHeaderSize.Text = resources.GetString("Size")
    ColumnHeaderModifyDate.Text = resources.GetString("Modified")
  End Sub
#End Region

#Region " Shared "
  ''' <summary>
  ''' Replaces each %XX escape with the ISO-8859-1 character of that byte value. For example,
  ''' "a%20b%2541" becomes "a b%41": "%20" turns into a space, "%25" into "%", and the search
  ''' resumes after the inserted "%".
  ''' </summary>
  Public Shared Function DecodeURL(ByVal url As String) As String
    ' Strings without any "%" are returned unchanged without entering the loop.
    If url.LastIndexOf("%"c) = -1 Then
      Return url
    End If
    Dim pos As Integer = -1
    While True
      pos = url.IndexOf("%"c, pos + 1)
      If pos = -1 Then
        Return url
      End If
      ' A "%" without two hex digits after it is not an escape and stays as it is.
      If pos + 2 >= url.Length OrElse Not (Uri.IsHexDigit(url(pos + 1)) And Uri.IsHexDigit(url(pos + 2))) Then
        Continue While
      End If
      Dim strCode As String = "&H" & url.Substring(pos + 1, 2)
      ' The string "&H" plus two hex digits converts with CByte as a hex literal. ISO-8859-1 maps
      ' each byte to the code point of the same value, so "%C3%A9" yields two characters, not one.
      strCode = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(New Byte() {CByte(strCode)})
      ' Only this escape is replaced and the search goes on after it, so a decoded "%" is not
      ' decoded again.
      url = url.Remove(pos, 3).Insert(pos, strCode)
    End While
  End Function
#End Region

#Region " Add Items To List "
  ''' <summary>
  ''' Lists a shell folder's children, folders first and then files, replacing the current contents.
  ''' The item whose display name equals CShItem.strMyComputer contributes only folders.
  ''' </summary>
  Private Sub Fill(ByVal CSI As CShItem)
    Dim folders As New ArrayList
    Dim files As New ArrayList
    If CSI.DisplayName.Equals(CShItem.strMyComputer) Then
      folders = CSI.GetDirectories(False)
    Else
      folders = CSI.GetDirectories(False)
      files = CSI.GetFiles
    End If

    Dim total As Integer = folders.Count + files.Count

    ' Each list is sorted separately before concatenation, so folders always precede files
    ' whatever the sort key.
    If total > 0 Then
      'sort folders and files separately
      folders.Sort()
      files.Sort()

      ' create temp list
      Dim tempList As New ArrayList(total)
      tempList.AddRange(folders)
      tempList.AddRange(files)

      Items.Clear()
      AddItems(tempList)
    Else
      ' Clearing also on an empty folder keeps the previous folder's items from staying visible.
      Items.Clear()
    End If
  End Sub

  ''' <summary>
  ''' Tree selection drives the list directly; the path argument is unused because the CShItem
  ''' carries everything Fill needs.
  ''' </summary>
  Private Sub AfterNodeSelect(ByVal pathName As String, ByVal CSI As CShItem) Handles m_expTree.ExpTreeNodeSelected
    Fill(CSI)
  End Sub

  Private Sub m_expCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_expCombo.SelectedIndexChanged
    Dim CSI As CShItem
    If m_expCombo.SelectedIndex < 0 Then Exit Sub
    CSI = DirectCast(m_expCombo.SelectedItem, ExplorerControls.ExpComboItem).ShItem
    Fill(CSI)
  End Sub

  ''' <summary>
  ''' The combo asks for its current folder to be reread; a negative index means there is nothing to
  ''' show.
  ''' </summary>
  Private Sub m_expCombo_ItemRefresh(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_expCombo.ItemRefresh
    Dim CSI As CShItem
    If m_expCombo.SelectedIndex < 0 Then Exit Sub
    CSI = DirectCast(m_expCombo.SelectedItem, ExplorerControls.ExpComboItem).ShItem
    Fill(CSI)
  End Sub

  ''' <summary>
  ''' Adds one item with the same rules as AddItems: hidden items are skipped unless ShowHiddenFiles
  ''' is set, files are checked one by one with Filter, and folders with FilesOnly are expanded into
  ''' their files. Unlike AddItems, it does not suspend repainting.
  ''' </summary>
  Public Sub AddItem(ByVal item As CShItem)
    'ignore hidden files if false
    If item.IsHidden And (Not m_showHiddenFiles) Then Exit Sub

    ' add only files with given extension(s)
    If item.IsFolder Then
      If m_filesOnly Then
        AddFilesFromFolder(item)
        Exit Sub
      End If
    Else
      If m_filter.Length > 0 Then
        If Filter(item) = False Then Exit Sub
      End If
    End If
    Dim listItem As New ListViewItem(item.DisplayName)
    If ShowPaths Then
      Dim path As String
      ' Paths containing "/" are treated as URLs and decoded for display; ordinary backslash paths
      ' are shown as they are.
      If item.Path.IndexOf("/"c) > -1 Then
        path = DecodeURL(item.Path)
      Else
        path = item.Path
      End If
      listItem.SubItems.Add(path)
    Else
      listItem = GetDetails(listItem, item)
    End If

    ' The index points into the system image lists attached in ExpList_VisibleChanged, not into
    ' the sort-arrow images.
    listItem.ImageIndex = SystemImageListManager.GetIconIndex(item, False, False)

    listItem.Tag = item
    Items.Add(listItem)
  End Sub

  ''' <summary>
  ''' Filters the whole list first, letting every folder through, then adds items in the given order
  ''' inside BeginUpdate/EndUpdate so the control repaints once for the batch.
  ''' </summary>
  Public Sub AddItems(ByVal items As ArrayList)
    items = Filter(items)
    Me.BeginUpdate()
    For Each item As CShItem In items
      'ignore hidden files if false
      If item.IsHidden And (Not (m_showHiddenFiles)) Then Continue For

      If item.IsFolder And m_filesOnly Then
        AddFilesFromFolder(item)
        Continue For
      End If

      Dim listItem As New ListViewItem(item.DisplayName)
      If ShowPaths Then
        Dim path As String
        If item.Path.IndexOf("/"c) > -1 Then
          path = DecodeURL(item.Path)
        Else
          path = item.Path
        End If
        listItem.SubItems.Add(path)
      Else
        listItem = GetDetails(listItem, item)
      End If

      listItem.ImageIndex = SystemImageListManager.GetIconIndex(item, False, False)

      listItem.Tag = item
      Me.Items.Add(listItem)
    Next
    Me.EndUpdate()

  End Sub

  ''' <summary>
  ''' Convenience overload: the path is wrapped in a new CShItem and goes through the same rules.
  ''' </summary>
  Public Sub AddItem(ByVal path As String)
    Dim item As New CShItem(path)
    AddItem(item)
  End Sub

  ''' <summary>
  ''' Compares the lowercased text after the last dot of the display name with the same part of each
  ''' filter entry. "Report.PDF" against "*.pdf" compares "pdf" with "pdf" and passes; a name
  ''' without a dot gives LastIndexOf -1, so the whole name is compared.
  ''' </summary>
  Public Function Filter(ByVal item As CShItem) As Boolean
    ' A blank first entry accepts everything, whatever entries follow it.
    If m_filter(0).Trim = "" Then Return True
    Dim i As Integer
    For i = 0 To m_filter.Length - 1
      If StrComp(item.DisplayName.ToLower.Substring(item.DisplayName.LastIndexOf("."c) + 1), m_filter(i).ToLower.Substring(m_filter(i).LastIndexOf("."c) + 1).Trim) = 0 Then
        Return True
      End If
    Next
    Return False

  End Function

  ''' <summary>
  ''' Keeps every folder and only files matching an entry; with no filter it returns the same list
  ''' instance rather than a copy.
  ''' </summary>
  Public Function Filter(ByVal items As ArrayList) As ArrayList
    Dim fltItems As New ArrayList
    If m_filter(0).Trim = "" Then Return items
    For Each item As CShItem In items
      Dim i As Integer
      If item.IsFolder Then
        fltItems.Add(item)
      Else

        ' A file is added once, at the first filter entry it matches, so repeated extensions
        ' list it once.
        For i = 0 To m_filter.Length - 1
          If StrComp(item.DisplayName.ToLower.Substring(item.DisplayName.LastIndexOf("."c) + 1), m_filter(i).ToLower.Substring(m_filter(i).LastIndexOf("."c) + 1).Trim) = 0 Then
            fltItems.Add(item)
            Exit For
          End If
        Next
      End If
    Next
    Return fltItems
  End Function

  ''' <summary>
  ''' Adds a folder's files in place of the folder itself. With SubFolders, subfolders are processed
  ''' before this folder's own files; for folder A with subfolder B, B's files (after those of B's
  ''' own subfolders) come before A's.
  ''' </summary>
  Private Sub AddFilesFromFolder(ByVal folder As CShItem)
    Dim folders As New ArrayList

    folders = folder.GetDirectories(False)
    folders.Sort()

    ' Callers reach this only with FilesOnly True, so on those paths the subfolder entries are
    ' never listed themselves.
    If Not m_filesOnly Then
      AddItems(folders)
    End If

    ' recurse into sub-folders (default = false)
    If m_subFolders Then
      For Each subfolder As CShItem In folders
        AddFilesFromFolder(subfolder)
      Next
    End If

    Dim files As New ArrayList
    files = folder.GetFiles
    files.Sort()
    ' AddItems applies the extension filter and the hidden rule to these files.
    AddItems(files)
  End Sub
#End Region

#Region " Media " 'size etc.

  ''' <summary>
  ''' Appends the Size, Type and Modified subitems in the column order SetColumns uses when paths
  ''' are hidden. Size is shown only for file-system items that are not folders.
  ''' </summary>
  Private Function GetDetails(ByVal listItem As ListViewItem, ByVal shellItem As CShItem) As ListViewItem
    'show size
    If Not (shellItem.IsFolder) And shellItem.IsFileSystem Then
      'display size (KB or MB if necessary)
      If shellItem.Length > 1048576 Then
        listItem.SubItems.Add(Format(shellItem.Length / 1048576.0, "#,### MB"))

      ElseIf shellItem.Length > 1024 Then
        listItem.SubItems.Add(Format(shellItem.Length / 1024.0, "#,### KB"))
      Else
        listItem.SubItems.Add(Format(shellItem.Length, "##0 Bytes"))
      End If
    Else
      listItem.SubItems.Add("")
    End If
    'type
    listItem.SubItems.Add(shellItem.TypeName)
    'last modified 
    If shellItem.IsDisk Then
      listItem.SubItems.Add("")
    Else
      ' A write time equal to testTime's default value is shown as blank instead of as a date.
      If shellItem.LastWriteTime = testTime Then
        listItem.SubItems.Add("")
      Else
        listItem.SubItems.Add(shellItem.LastWriteTime)
      End If
    End If
    Return listItem
  End Function


#End Region

#Region " Navigation "
  ' activate the selected item
  Private Sub expList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ItemActivate
    ' Without a selection, activation does nothing; only the first selected item decides between
    ' raising an event and opening.
    If SelectedItems.Count = 0 Then Exit Sub
    Dim item As CShItem = DirectCast(SelectedItems(0).Tag, CShItem)


    If item.IsFolder Then

      If Not m_folderOpenOnActivate Then
        RaiseEvent FolderActivate(sender, New ExpListItemEventArgs(Me.SelectedItems(0)))
        Exit Sub
      End If
    Else
      If Not m_fileOpenOnActivate Then
        RaiseEvent FileActivate(sender, New ExpListItemEventArgs(Me.SelectedItems(0)))
        Exit Sub
      End If
    End If
    ' OpenListItems acts on every selected item, not only the first one checked above.
    OpenListItems()

  End Sub

  ''' <summary>
  ''' Folders navigate through the bound tree or combo, or, with neither bound, replace the list
  ''' with the folder's contents; files are started with the shell's default handler.
  ''' </summary>
  Public Sub OpenListItems()
    For Each item As ListViewItem In SelectedItems

      Dim curItem As CShItem = DirectCast(item.Tag, CShItem)

      If curItem.IsFolder Then
        If Not IsNothing(ExplorerTree) Then
          ExplorerTree.ExpandANode(curItem)
        ElseIf Not IsNothing(m_expCombo) Then
          m_expCombo.SelectFolder(curItem)
        Else
          Items.Clear()
          For Each subItem As CShItem In curItem.GetItems
            AddItem(subItem)
          Next
        End If
        ' The first folder reached ends the whole loop, so selected files after it are not
        ' started; the context menu disables Open when several items include a folder.
        Exit Sub
      End If

      Try
        ' A file that cannot be started is skipped without any message.
        System.Diagnostics.Process.Start(curItem.Path)
      Catch

      End Try
    Next
  End Sub

  ''' <summary>
  ''' Rebuilds every item from a fresh CShItem made from its path, so sizes, dates and types are
  ''' reread and current filter, hidden and column settings apply. Items without a Tag are dropped.
  ''' </summary>
  Public Sub RefreshList()
    Dim tempArray As New ArrayList
    For Each item As ListViewItem In Items
      If Not IsNothing(item.Tag) Then
        Dim shItem As CShItem = DirectCast(item.Tag, CShItem)
        tempArray.Add(shItem)
      End If
    Next
    ' Items are collected before clearing because the collection cannot be changed while it is
    ' being enumerated.
    Items.Clear()
    For Each item In tempArray
      AddItem(New CShItem(DirectCast(item, CShItem).Path))
    Next
  End Sub

  Private Sub expList_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
    Select Case e.KeyCode
      ' F5 refreshes whichever source is bound; with neither bound, only the list itself is
      ' rebuilt.
      Case Keys.F5
        If Not IsNothing(Me.ExplorerTree) Then
          Me.ExplorerTree.RefreshTree(Nothing)
        ElseIf Not IsNothing(Me.ExplorerCombo) Then
          Me.ExplorerCombo.RefreshCombo()
        Else
          RefreshList()
        End If
    End Select
  End Sub
#End Region

#Region " Sort "
  ''' <summary>
  ''' Clicking the last sorted column toggles between ascending and descending, and any other column
  ''' starts ascending: column 2 twice gives ascending then descending, then column 0 gives
  ''' ascending.
  ''' </summary>
  Private Sub expList_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
    If e.Column = m_sortColumn Then
      Select Case m_SortOrder
        Case System.Windows.Forms.SortOrder.Ascending
          m_SortOrder = System.Windows.Forms.SortOrder.Descending
        Case System.Windows.Forms.SortOrder.Descending
          m_SortOrder = System.Windows.Forms.SortOrder.Ascending
      End Select
    Else
      'It's a new column. Change the sort order to 'Ascending'.
      m_SortOrder = System.Windows.Forms.SortOrder.Ascending
    End If

    SortByColumn(e.Column, m_SortOrder)
  End Sub
  ''' <summary>
  ''' Installs an ExpListComparer for the column, sorts, records the column, and then, unless
  ''' showIcon is False, marks the header with an arrow.
  ''' </summary>
  Public Sub SortByColumn(ByVal columnIndex As Integer, ByVal sortorder As System.Windows.Forms.SortOrder, Optional ByVal showIcon As Boolean = True)
    Dim columnInfo As LVCOLUMN
    Dim hHeader As IntPtr
    Dim iTextRight As Boolean
    Dim i As Integer
    Dim iIconIndex As Integer
    Dim RetNum As IntPtr

    If Not m_sortable Then Exit Sub


    Dim selectedColumnHeader As ColumnHeader = Columns(columnIndex)

    ' SortOrder.None matches neither case and leaves the ascending arrow index 0.
    Select Case sortorder
      Case System.Windows.Forms.SortOrder.Ascending 'UpArrow
        iIconIndex = 0
      Case System.Windows.Forms.SortOrder.Descending
        iIconIndex = 1
    End Select

    'Set correct extension

    Dim strView As String = Columns(columnIndex).Text
    Dim extender As String
    ' Matching by header text works in either language, because SetLanguage sets these headers'
    ' texts from the same resources.
    If strView = ColumnHeaderModifyDate.Text Then
      extender = "LastModified"

    ElseIf strView = ColumnHeaderSize.Text Then
      extender = "FileSize"
    Else
      extender = ""
    End If

    'Set Item Sorter
    m_SortOrder = sortorder
    Me.ListViewItemSorter = New ExpListComparer(columnIndex, Me.m_SortOrder, extender)

    ' Call the sort method to manually sort.
    Me.Sort()
    Me.Refresh()

    ' Recorded only after a successful sort, so ColumnClick toggles only for a column that was
    ' actually sorted.
    m_sortColumn = columnIndex

    If showIcon = False Then Exit Sub

    hHeader = SendMessage(Me.Handle, LVM_GETHEADER, 0, 0)
    ' The header gets the sort-arrow list so that the iImage values set below refer to the arrow
    ' icons.
    RetNum = SendMessage(hHeader, HDM_SETIMAGELIST, 0, Me.images.Handle.ToInt32)

    ' Every column is rewritten, which removes the arrow from the previously sorted one.
    For i = 0 To Columns.Count - 1
      If Columns(i).TextAlign = HorizontalAlignment.Right Then
        iTextRight = True
      Else
        iTextRight = False
      End If
      columnInfo.mask = LVCF_FMT Or LVCF_IMAGE
      ' CInt(True) is -1, so "And 1" gives 1, the right-aligned format bit, and False gives 0; the
      ' Size column, aligned right in the constructor, keeps its alignment.
      columnInfo.fmt = LVCF_STRING Or (CInt(iTextRight) And 1)
      columnInfo.iImage = iIconIndex
      columnInfo.cchTextMax = 0
      columnInfo.cx = 0
      columnInfo.iSubItem = 0
      columnInfo.pszText = 0
      columnInfo.iOrder = 0

      'Add Bitmap to selected column and sort 

      If i = columnIndex Then

        ' Only the sorted column gets an image in its format, drawn to the right of the caption.
        columnInfo.fmt = columnInfo.fmt Or LVCFMT_IMAGE Or LVCF_BITMAP_ON_RIGHT
      End If

      RetNum = SendMessage(Me.Handle, LVM_SETCOLUMN, i, columnInfo)
    Next
  End Sub
#End Region

#Region " Drag & Drop "
  ''' <summary>
  ''' Drops are accepted only when no tree or combo is bound; each dropped path goes through
  ''' AddItem, so filters and the hidden rule still apply.
  ''' </summary>
  Private Sub ExplorerListView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
    If Not IsNothing(ExplorerCombo) Or Not IsNothing(ExplorerTree) Then
      Exit Sub
    End If
    ' put files in the concatenated view
    If e.Data.GetDataPresent(DataFormats.FileDrop) Then
      Dim i As Integer
      Dim sFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
      For i = 0 To sFiles.Length - 1
        AddItem(sFiles(i))
      Next
    End If
  End Sub
  ''' <summary>
  ''' Setting Copy is what allows the drop; without it the cursor shows no-drop and DragDrop is not
  ''' raised.
  ''' </summary>
  Private Sub ExplorerListView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
    If Not IsNothing(ExplorerCombo) Or Not IsNothing(ExplorerTree) Then
      Exit Sub
    End If
    ' only allow file drops
    If e.Data.GetDataPresent(DataFormats.FileDrop) Then
      e.Effect = DragDropEffects.Copy
    End If
  End Sub
#End Region

#Region " Contextmenu "

  Private Sub details_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles details.Click
    Me.View = View.Details
  End Sub

  Private Sub list_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles list.Click
    Me.View = View.List
  End Sub

  Private Sub icons_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles icons.Click
    Me.View = View.LargeIcon
  End Sub

  ''' <summary>
  ''' Selects items one by one through their Selected property.
  ''' </summary>
  Private Sub selectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles selectAll.Click
    Dim i As Integer
    For i = 0 To Me.Items.Count - 1
      Me.Items(i).Selected = True
    Next
  End Sub

  Private Sub open_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles open.Click
    OpenListItems()
  End Sub

  ''' <summary>
  ''' Only reachable while no source is bound, as the Popup handler disables this item otherwise.
  ''' </summary>
  Private Sub clearAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles clearAll.Click
    Items.Clear()
  End Sub

  ''' <summary>
  ''' Open is disabled with no selection, or with several selected items that include a folder;
  ''' Clear All is disabled while a tree or combo is bound.
  ''' </summary>
  Private Sub ListViewContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_standardContextMenu.Popup
    open.Enabled = True
    clearAll.Enabled = True

    If Not IsNothing(ExplorerCombo) Or Not IsNothing(ExplorerTree) Then
      clearAll.Enabled = False
    End If

    Dim i As Integer

    Select Case Me.SelectedItems.Count
      Case 0
        open.Enabled = False
      Case Is > 1
        For i = 0 To Me.SelectedItems.Count - 1
          If DirectCast(SelectedItems(i).Tag, CShItem).IsFolder Then
            open.Enabled = False
            Exit For
          End If
        Next
    End Select
  End Sub

  ''' <summary>
  ''' Checks the entry matching the current view; SmallIcon and Tile match none, so nothing is
  ''' checked.
  ''' </summary>
  Private Sub viewMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles viewMenu.Popup
    details.Checked = False
    list.Checked = False
    icons.Checked = False
    Select Case View
      Case View.Details
        details.Checked = True
      Case View.LargeIcon
        icons.Checked = True
      Case View.List
        list.Checked = True
    End Select
  End Sub

#End Region


  ''' <summary>
  ''' The base paint runs first; the dimmed icons are then drawn over the finished items.
  ''' </summary>
  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    MyBase.WndProc(m)

    'Since I use a different Systemimagelist there comes the need to repaint the icons of hidden files.
    If Not m_showHiddenFiles Or Not (m_showFilesAsHidden) Then
      Exit Sub
    End If

    If m.Msg = WM_PAINT Then
      ' ShowHidden runs here on the control's own thread, as the handle, items and bounds need.
      ShowHidden()
    End If
  End Sub

  ''' <summary>
  ''' For each hidden item, blanks the icon area with the background colour and redraws the icon
  ''' blended with ILD_SELECTED, picking position and image list by the current view. Any exception
  ''' goes to debug output, and painting continues.
  ''' </summary>
  Private Sub ShowHidden()
    Try
      ' Using disposes the graphics and the brush also when drawing throws.
      Using graphic As Drawing.Graphics = Me.CreateGraphics(), brush As New Drawing.SolidBrush(Me.BackColor)
        Dim PHDC As IntPtr
        Dim PHDC_large As IntPtr
        Dim PHDC_icon As IntPtr
        For Each listItem As ListViewItem In Items

          Dim item As CShItem = DirectCast(listItem.Tag, CShItem)

          If item.IsHidden Then
            Select Case Me.View
              Case View.Details
                graphic.FillRectangle(brush, New Drawing.Rectangle(listItem.Bounds.X + 4, listItem.Bounds.Y, 16, 16))
                ' While the HDC is held the Graphics object cannot be used, so each GetHdc is
                ' paired with ReleaseHdc before the next FillRectangle.
                PHDC = graphic.GetHdc()
                ' An rgbBk of -1 is CLR_NONE, so no background is painted; dx and dy of 0 draw the
                ' image at full size. Details draws 4 pixels right of the item bounds.
                ImageList_DrawEx(SystemImageListManager.hSmallImageList, listItem.ImageIndex, PHDC, listItem.Bounds.X + 4, listItem.Bounds.Y, 0, 0, -1, 0, ILD_TRANSPARENT Or ILD_SELECTED)
                graphic.ReleaseHdc(PHDC)

              Case View.LargeIcon
                ' The 32-pixel icon is centred over the item: with Bounds.X 100 and Width 76 it
                ' starts at 100 + 38 - 16 = 122, two pixels below the top.
                graphic.FillRectangle(brush, New Drawing.Rectangle(CInt(listItem.Bounds.X + (listItem.Bounds.Width / 2) - 16), listItem.Bounds.Y + 2, 32, 32))
                PHDC_large = graphic.GetHdc()
                ImageList_DrawEx(SystemImageListManager.hLargeImageList, listItem.ImageIndex, PHDC_large, CInt(listItem.Bounds.X + (listItem.Bounds.Width / 2) - 16), listItem.Bounds.Y + 2, 0, 0, -1, 0, ILD_TRANSPARENT Or ILD_SELECTED)
                graphic.ReleaseHdc(PHDC_large)
              Case Else
                graphic.FillRectangle(brush, New Drawing.Rectangle(listItem.Bounds.X, listItem.Bounds.Y, 16, 16))
                PHDC_icon = graphic.GetHdc()
                ImageList_DrawEx(SystemImageListManager.hSmallImageList, listItem.ImageIndex, PHDC_icon, listItem.Bounds.X, listItem.Bounds.Y, 0, 0, -1, 0, ILD_TRANSPARENT Or ILD_SELECTED)
                graphic.ReleaseHdc(PHDC_icon)
            End Select


          End If
        Next

      End Using
    Catch ex As Exception
      Debug.WriteLine(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Each time the control becomes visible, the system image lists are attached to the list view,
  ''' so GetIconIndex values resolve to the right icons.
  ''' </summary>
  Private Sub ExpList_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
    If Visible Then
      SystemImageListManager.SetListViewImageList(Me, True, False)
      SystemImageListManager.SetListViewImageList(Me, False, False)
    End If
  End Sub
End Class
