Imports System.IO

''' <summary>
''' One item of the shell namespace: the Desktop, My Computer, a drive, a folder or a file.
''' The namespace is read with System.IO and System.Environment.
''' </summary>
Public Class CShItem
    Implements IComparable

    ''' <summary>
    ''' Display text given to My Computer. Because it is shared, changing it renames every My
    ''' Computer item that SetMyComputer sets up afterwards.
    ''' </summary>
    Public Shared strMyComputer As String = "My Computer"
    ''' <summary>
    ''' My Computer is a virtual folder; its path is the shell's name for it.
    ''' </summary>
    Private Const MyComputerPath As String = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"

    Private m_path As String
    Private m_displayName As String
    Private m_isFolder As Boolean
    ''' <summary>
    ''' It starts True and only SetMyComputer clears it, so every item except My Computer counts as
    ''' file system.
    ''' </summary>
    Private m_isFileSystem As Boolean = True
    Private m_isDisk As Boolean
    Private m_isDeskTop As Boolean

    ''' <summary>
    ''' Builds an item from a path, or the My Computer item when the path is MyComputerPath. A drive
    ''' is recognised only when the path equals an entry of GetLogicalDrives exactly, such as "C:\".
    ''' </summary>
    Public Sub New(ByVal path As String)
        If path = MyComputerPath Then
            SetMyComputer()
            Return
        End If
        m_path = path
        m_isFolder = Directory.Exists(path)
        m_isDisk = Array.IndexOf(Directory.GetLogicalDrives(), path) > -1
        If m_isDisk Then
            m_displayName = path
        Else
            ' Trailing separators are trimmed first, so "C:\Docs\" yields "Docs" just as "C:\Docs"
            ' does.
            m_displayName = IO.Path.GetFileName(path.TrimEnd(IO.Path.DirectorySeparatorChar))
        End If
    End Sub

    Public Sub New(ByVal csidl As ShellDll.CSIDL)
        ' The CSIDL numbers equal Environment.SpecialFolder's, so the path constructor reads the
        ' same special folder. The Select below then overrides the flags and name for the Desktop
        ' and My Computer.
        Me.New(Environment.GetFolderPath(CType(csidl, Environment.SpecialFolder)))
        Select Case csidl
            Case ShellDll.CSIDL.DESKTOP
                m_isDeskTop = True
                ' The Desktop keeps its directory path but gets a fixed name, and it is marked a
                ' folder so GetDirectories lists My Computer and then the desktop directory's
                ' folders.
                m_isFolder = True
                m_displayName = "Desktop"
            Case ShellDll.CSIDL.DRIVES
                SetMyComputer()
        End Select
    End Sub

    Public Shared Function GetDeskTop() As CShItem
        Return New CShItem(ShellDll.CSIDL.DESKTOP)
    End Function

    ''' <summary>
    ''' With m_isFileSystem False, GetDirectories lists drives, GetFiles returns nothing, IsHidden
    ''' is False, TypeName is "System Folder" and LastWriteTime is Date.MinValue.
    ''' </summary>
    Private Sub SetMyComputer()
        m_path = MyComputerPath
        m_displayName = strMyComputer
        m_isFolder = True
        m_isFileSystem = False
    End Sub

#Region " Properties "
    Public ReadOnly Property DisplayName() As String
        Get
            Return m_displayName
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return m_path
        End Get
    End Property

    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return m_isFolder
        End Get
    End Property

    Public ReadOnly Property IsFileSystem() As Boolean
        Get
            Return m_isFileSystem
        End Get
    End Property

    Public ReadOnly Property IsDisk() As Boolean
        Get
            Return m_isDisk
        End Get
    End Property

    Public ReadOnly Property IsHidden() As Boolean
        Get
            ' The Desktop and My Computer are never hidden and their attributes are not read; for
            ' other items the Hidden bit of the file attributes decides.
            Return m_isFileSystem AndAlso Not m_isDeskTop AndAlso _
                (File.GetAttributes(m_path) And FileAttributes.Hidden) = FileAttributes.Hidden
        End Get
    End Property

    Public ReadOnly Property IsLink() As Boolean
        Get
            ' The path is lowered before the check, so "A.LNK" also counts as a link.
            Return m_path.ToLower.EndsWith(".lnk")
        End Get
    End Property

    Public ReadOnly Property Length() As Long
        Get
            ' Folders report 0. Files read their size from disk on each call, so the value can
            ' change between calls.
            If m_isFolder Then
                Return 0
            End If
            Return New FileInfo(m_path).Length
        End Get
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            ' A drive root is also an existing directory, so IsDisk is tested before IsFolder.
            ' Otherwise drives would show as "File Folder".
            If m_isDisk Then
                Return "Local Disk"
            ElseIf Not m_isFileSystem Then
                Return "System Folder"
            ElseIf m_isFolder Then
                Return "File Folder"
            End If
            ' "a.dat" yields "DAT File", and a name with no extension yields "File".
            Dim extension As String = IO.Path.GetExtension(m_path).TrimStart("."c).ToUpper
            If extension = "" Then
                Return "File"
            End If
            Return extension & " File"
        End Get
    End Property

    Public ReadOnly Property LastWriteTime() As DateTime
        Get
            ' My Computer returns Date.MinValue, which sorts before any real write time.
            If Not m_isFileSystem Then
                Return Date.MinValue
            ElseIf m_isFolder Then
                Return Directory.GetLastWriteTime(m_path)
            End If
            Return File.GetLastWriteTime(m_path)
        End Get
    End Property
#End Region

#Region " Contents "
    ''' <summary>
    ''' The folders of this item, read anew on every call: for My Computer its drives, for the
    ''' Desktop My Computer followed by the desktop directory's folders.
    ''' </summary>
    Public Function GetDirectories(ByVal doRefresh As Boolean) As ArrayList
        Dim folders As New ArrayList
        ' My Computer lists each logical drive in GetLogicalDrives order. doRefresh is not read,
        ' so every call reads anew.
        If Not m_isFileSystem Then
            For Each drive As String In Directory.GetLogicalDrives()
                folders.Add(New CShItem(drive))
            Next
            Return folders
        End If
        If m_isDeskTop Then
            ' The Desktop puts My Computer first, ahead of the desktop directory's folders.
            folders.Add(New CShItem(ShellDll.CSIDL.DRIVES))
        End If
        ' A path that no longer exists gives a list without its folders rather than an exception.
        If Directory.Exists(m_path) Then
            For Each folder As String In Directory.GetDirectories(m_path)
                folders.Add(New CShItem(folder))
            Next
        End If
        Return folders
    End Function

    Public Function GetFiles() As ArrayList
        Dim files As New ArrayList
        ' Only file-system folders that exist yield files; My Computer and missing paths give an
        ' empty list.
        If m_isFileSystem AndAlso Directory.Exists(m_path) Then
            For Each file As String In Directory.GetFiles(m_path)
                files.Add(New CShItem(file))
            Next
        End If
        Return files
    End Function

    Public Function GetItems() As ArrayList
        ' Folders come first and then files, each in the order they were read, without sorting.
        Dim items As ArrayList = GetDirectories(False)
        items.AddRange(GetFiles())
        Return items
    End Function
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Display names are compared ignoring case for ArrayList.Sort. obj must be a CShItem, or
        ' the DirectCast throws.
        Return String.Compare(m_displayName, DirectCast(obj, CShItem).DisplayName, True)
    End Function
End Class
