''' <summary>
''' Carries the list item that was activated in an ExpList.
''' </summary>
Public Class ExpListItemEventArgs
    Inherits EventArgs

    Private m_item As ListViewItem

    Public Sub New(ByVal item As ListViewItem)
        m_item = item
    End Sub

    Public ReadOnly Property Item() As ListViewItem
        Get
            Return m_item
        End Get
    End Property
End Class
