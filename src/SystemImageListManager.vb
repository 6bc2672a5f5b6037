''' <summary>
''' The image lists of item icons that ExpList, ExpCombo and ExpTree share: one of small (16x16)
''' and one of large (32x32) icons, with the same index for an item in both. Each kind of item
''' (drive, folder, file) gets its icon once; the icons are plain placeholders.
''' </summary>
Public Class SystemImageListManager
    Friend Shared ReadOnly SmallImageList As New ImageList
    Friend Shared ReadOnly LargeImageList As New ImageList
    Private Shared ReadOnly m_iconIndexes As New Hashtable

    Shared Sub New()
        SmallImageList.ImageSize = New Size(16, 16)
        SmallImageList.ColorDepth = ColorDepth.Depth32Bit
        LargeImageList.ImageSize = New Size(32, 32)
        LargeImageList.ColorDepth = ColorDepth.Depth32Bit
    End Sub

    Public Shared ReadOnly Property hSmallImageList() As IntPtr
        Get
            Return SmallImageList.Handle
        End Get
    End Property

    Public Shared ReadOnly Property hLargeImageList() As IntPtr
        Get
            Return LargeImageList.Handle
        End Get
    End Property

    Public Shared Function GetIconIndex(ByVal item As CShItem, ByVal getOpenIcon As Boolean, ByVal getSelectedIcon As Boolean) As Integer
        Dim colour As Color
        If item.IsDisk Then
            colour = Color.Gray
        ElseIf item.IsFolder Then
            colour = Color.Goldenrod
        Else
            colour = Color.White
        End If
        If Not m_iconIndexes.ContainsKey(colour) Then
            m_iconIndexes(colour) = SmallImageList.Images.Count
            SmallImageList.Images.Add(MakeIcon(colour, 16))
            LargeImageList.Images.Add(MakeIcon(colour, 32))
        End If
        Return CInt(m_iconIndexes(colour))
    End Function

    Public Shared Sub SetListViewImageList(ByVal listView As ListView, ByVal forLargeIcons As Boolean, ByVal forceLoad As Boolean)
        If forLargeIcons Then
            listView.LargeImageList = LargeImageList
        Else
            listView.SmallImageList = SmallImageList
        End If
    End Sub

    Private Shared Function MakeIcon(ByVal colour As Color, ByVal size As Integer) As Bitmap
        Dim icon As New Bitmap(size, size)
        Using g As Graphics = Graphics.FromImage(icon), brush As New SolidBrush(colour)
            g.FillRectangle(brush, 1, size \ 4, size - 3, size * 5 \ 8)
            g.DrawRectangle(Pens.Black, 1, size \ 4, size - 3, size * 5 \ 8)
        End Using
        Return icon
    End Function
End Class
