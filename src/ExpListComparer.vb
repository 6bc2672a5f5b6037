''' <summary>
''' Sorts the items of an ExpList by one column. The extender "FileSize" compares the items'
''' sizes in bytes and "LastModified" their dates; any other compares the column's text,
''' ignoring case.
''' </summary>
Public Class ExpListComparer
    Implements IComparer

    Private m_columnIndex As Integer
    Private m_sortOrder As SortOrder
    Private m_extender As String

    Public Sub New(ByVal columnIndex As Integer, ByVal order As SortOrder, ByVal extender As String)
        m_columnIndex = columnIndex
        m_sortOrder = order
        m_extender = extender
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim itemX As ListViewItem = DirectCast(x, ListViewItem)
        Dim itemY As ListViewItem = DirectCast(y, ListViewItem)
        Dim result As Integer
        Select Case m_extender
            Case "FileSize"
                result = DirectCast(itemX.Tag, CShItem).Length.CompareTo(DirectCast(itemY.Tag, CShItem).Length)
            Case "LastModified"
                result = DirectCast(itemX.Tag, CShItem).LastWriteTime.CompareTo(DirectCast(itemY.Tag, CShItem).LastWriteTime)
            Case Else
                result = String.Compare(itemX.SubItems(m_columnIndex).Text, itemY.SubItems(m_columnIndex).Text, True)
        End Select
        If m_sortOrder = SortOrder.Descending Then
            Return -result
        End If
        Return result
    End Function
End Class
