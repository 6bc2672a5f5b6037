''' <summary>
''' One folder of an ExpCombo, with the item it is listed under.
''' </summary>
Public Class ExpComboItem
    Private m_shItem As CShItem
    Private m_parent As ExpComboItem

    Public Sub New(ByVal shItem As CShItem, ByVal parent As ExpComboItem)
        m_shItem = shItem
        m_parent = parent
    End Sub

    Public ReadOnly Property ShItem() As CShItem
        Get
            Return m_shItem
        End Get
    End Property

    Public ReadOnly Property Parent() As ExpComboItem
        Get
            Return m_parent
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_shItem.DisplayName
    End Function
End Class
