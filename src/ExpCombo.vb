Imports System.ComponentModel

''' <summary>
''' A combo box of folders: the root folder, the folders below it and the folders on the way to
''' any folder selected below them, each drawn with its small icon and indented by its depth.
''' </summary>
Public Class ExpCombo
    Inherits ComboBox

    ''' <summary>
    ''' Raised by RefreshCombo; the combo does not reload its items itself.
    ''' </summary>
    Public Event ItemRefresh(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Both default to the Desktop. Setting RootDirectory rebuilds the list, and setting
    ''' StartUpDirectory only selects.
    ''' </summary>
    Private m_rootDirectory As ExpTree.StartDir = ExpTree.StartDir.Desktop
    Private m_startUpDirectory As ExpTree.StartDir = ExpTree.StartDir.Desktop
    ''' <summary>
    ''' Read only by BuildCombo, so a change shows after the next rebuild.
    ''' </summary>
    Private m_showHiddenFolders As Boolean = True

    Public Sub New()
        MyBase.New()
        ' Owner drawing lets OnDrawItem indent items and draw icons. DropDownList keeps the user
        ' from typing text.
        DrawMode = DrawMode.OwnerDrawFixed
        DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

#Region " Properties "
    <Category("Options"), Description("The folder the combo lists from.")> _
    Public Property RootDirectory() As ExpTree.StartDir
        Get
            Return m_rootDirectory
        End Get
        Set(ByVal Value As ExpTree.StartDir)
            m_rootDirectory = Value
            ' StartDir values share the CSIDL numbers, so the cast names the same special folder;
            ' the list is rebuilt in sorted order.
            BuildCombo(New CShItem(CType(CInt(Value), ShellDll.CSIDL)), True)
        End Set
    End Property

    <Category("Options"), Description("The folder selected at start.")> _
    Public Property StartUpDirectory() As ExpTree.StartDir
        Get
            Return m_startUpDirectory
        End Get
        Set(ByVal Value As ExpTree.StartDir)
            m_startUpDirectory = Value
            ' Selection goes through SelectFolder by path, so the start folder is selected only if
            ' it is listed or reachable below a listed folder.
            SelectFolder(New CShItem(CType(CInt(Value), ShellDll.CSIDL)))
        End Set
    End Property

    <Category("Options"), Description("List hidden folders.")> _
    Public Property ShowHiddenFolders() As Boolean
        Get
            Return m_showHiddenFolders
        End Get
        Set(ByVal Value As Boolean)
            m_showHiddenFolders = Value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property SelectedFolder() As ExpComboItem
        Get
            ' Every entry of Items is an ExpComboItem, so the cast holds; the result is Nothing
            ' when nothing is selected.
            Return DirectCast(SelectedItem, ExpComboItem)
        End Get
    End Property
#End Region

#Region " Filling "
    Public Sub BuildCombo(ByVal rootItem As CShItem, ByVal sort As Boolean)
        ' Rebuilding drops every item, including folders added by SelectFolder. It lists only the
        ' root and its direct folders, each with the root as parent, so they have depth 1.
        Items.Clear()
        Dim root As New ExpComboItem(rootItem, Nothing)
        Items.Add(root)
        Dim folders As ArrayList = rootItem.GetDirectories(False)
        If sort Then
            folders.Sort()
        End If
        For Each folder As CShItem In folders
            If m_showHiddenFolders Or Not folder.IsHidden Then
                Items.Add(New ExpComboItem(folder, root))
            End If
        Next
        ' Index 0 is always the root, so the rebuild leaves the root selected.
        SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Inserts the item under its parent, after the parent's listed children; in name order
    ''' among them when sort is True.
    ''' </summary>
    Public Sub AddItem(ByVal item As ExpComboItem, ByVal sort As Boolean)
        ' The scan starts after the parent and passes deeper items, which are the parent's
        ' descendants. When sorting, it also passes same-depth siblings whose names come first. It
        ' stops at the first shallower item, which ends the parent's block. For example, with
        ' children B and D under a parent, C is inserted before D.
        Dim depth As Integer = GetDepth(item)
        ' A parent missing from Items gives IndexOf -1, so the scan starts at the top.
        Dim index As Integer = Items.IndexOf(item.Parent) + 1
        Do While index < Items.Count
            Dim listed As ExpComboItem = DirectCast(Items(index), ExpComboItem)
            If GetDepth(listed) < depth Then
                Exit Do
            End If
            If sort And GetDepth(listed) = depth And item.ShItem.CompareTo(listed.ShItem) < 0 Then
                Exit Do
            End If
            index += 1
        Loop
        Items.Insert(index, item)
    End Sub

    Public Sub RefreshCombo(Optional ByVal item As ExpComboItem = Nothing)
        RaiseEvent ItemRefresh(Me, EventArgs.Empty)
    End Sub

    Public Function SelectFolder(ByVal item As CShItem) As Boolean
        Return SelectFolder(item.Path)
    End Function

    ''' <summary>
    ''' Selects the folder when it is listed; when it lies below a listed folder, adds the
    ''' folders between, each under its parent, and selects it. A folder that cannot be
    ''' reached adds nothing.
    ''' </summary>
    Public Function SelectFolder(ByVal path As String) As Boolean
        ' Trailing separators are cut, except from a drive root. So "C:\Docs\" matches a listed
        ' "C:\Docs", while "C:\" stays as GetLogicalDrives gives it.
        If path <> IO.Path.GetPathRoot(path) Then
            path = path.TrimEnd(IO.Path.DirectorySeparatorChar)
        End If
        Dim parent As ExpComboItem = Nothing
        ' One pass both looks for an exact match and keeps the deepest listed folder with a step
        ' towards the path. The deepest one is closest, so the fewest folders are added.
        For Each listed As ExpComboItem In Items
            If listed.ShItem.Path = path Then
                SelectedItem = listed
                Return True
            End If
            If FindStep(listed.ShItem, path) IsNot Nothing AndAlso _
                (parent Is Nothing OrElse GetDepth(listed) > GetDepth(parent)) Then
                parent = listed
            End If
        Next
        If parent Is Nothing Then
            Return False
        End If
        Dim folders As New ArrayList
        Dim folder As CShItem = parent.ShItem
        ' Walks down from that parent one level at a time and collects each step. If any level has
        ' no step, it returns False before inserting anything.
        Do Until folder.Path = path
            folder = FindStep(folder, path)
            If folder Is Nothing Then
                Return False
            End If
            folders.Add(folder)
        Loop
        ' Each step becomes a child of the one before and is inserted sorted under it, so the
        ' chain nests and its last item is selected.
        For Each folder In folders
            Dim child As New ExpComboItem(folder, parent)
            AddItem(child, True)
            parent = child
        Next
        SelectedItem = parent
        Return True
    End Function

    ''' <summary>
    ''' The folder of the given one that is the path or leads to it, or Nothing.
    ''' </summary>
    Private Shared Function FindStep(ByVal folder As CShItem, ByVal path As String) As CShItem
        ' A file-system folder is searched only if the path starts with its path. My Computer is
        ' always searched, so the Desktop reaches drives through it.
        If folder.IsFileSystem AndAlso Not path.StartsWith(folder.Path) Then
            Return Nothing
        End If
        For Each child As CShItem In folder.GetDirectories(False)
            ' The separator is appended so that "C:\Doc" is not taken as leading to "C:\Docs\x". A
            ' child matches when it is the path itself or a prefix of it ending at a separator.
            Dim childPath As String = child.Path.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            If child.Path = path Or path.StartsWith(childPath) Then
                Return child
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth counts Parent links: the root is 0 and its folders are 1.
    ''' </summary>
    Private Shared Function GetDepth(ByVal item As ExpComboItem) As Integer
        Dim depth As Integer = 0
        Do Until item.Parent Is Nothing
            depth += 1
            item = item.Parent
        Loop
        Return depth
    End Function
#End Region

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        e.DrawBackground()
        ' Index -1 occurs when nothing is selected or the list is empty; only the background is
        ' drawn.
        If e.Index < 0 Then
            Return
        End If
        Dim item As ExpComboItem = DirectCast(Items(e.Index), ExpComboItem)
        Dim indent As Integer = 0
        ' The closed box shows the selected folder without indent.
        If (e.State And DrawItemState.ComboBoxEdit) = 0 Then
            indent = GetDepth(item) * 10
        End If
        ' Icons come from the image list that ExpTree and ExpList share. The 18 px text offset
        ' leaves room for the 16 px icon.
        Dim iconIndex As Integer = SystemImageListManager.GetIconIndex(item.ShItem, False, False)
        SystemImageListManager.SmallImageList.Draw(e.Graphics, e.Bounds.X + indent, e.Bounds.Y + 1, iconIndex)
        Using brush As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(item.ToString, e.Font, brush, e.Bounds.X + indent + 18, e.Bounds.Y + 2)
        End Using
        e.DrawFocusRectangle()
        ' The base call comes after drawing, so DrawItem handlers paint over the combo's own
        ' drawing.
        MyBase.OnDrawItem(e)
    End Sub
End Class
