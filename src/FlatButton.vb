''' <summary>
''' A flat, borderless button whose back colour shows the mouse: HoverColor while the mouse is
''' over it, HighlightHoverColor while it is pressed over it and HighlightColor while it is
''' pressed and the mouse has moved off; otherwise the parent's back colour.
''' </summary>
Public Class FlatButton
    Inherits Button

    Private m_hoverColor As Color
    Private m_highlightColor As Color
    Private m_highlightHoverColor As Color
    Private m_mouseOver As Boolean
    Private m_pressed As Boolean

    Public Sub New()
        MyBase.New()
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
    End Sub

    Public Property HoverColor() As Color
        Get
            Return m_hoverColor
        End Get
        Set(ByVal Value As Color)
            m_hoverColor = Value
        End Set
    End Property

    Public Property HighlightColor() As Color
        Get
            Return m_highlightColor
        End Get
        Set(ByVal Value As Color)
            m_highlightColor = Value
        End Set
    End Property

    Public Property HighlightHoverColor() As Color
        Get
            Return m_highlightHoverColor
        End Get
        Set(ByVal Value As Color)
            m_highlightHoverColor = Value
        End Set
    End Property

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        m_mouseOver = ClientRectangle.Contains(e.Location)
        SetBackColor()
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        m_mouseOver = False
        SetBackColor()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        m_pressed = (e.Button = MouseButtons.Left)
        SetBackColor()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        m_pressed = False
        SetBackColor()
        MyBase.OnMouseUp(e)
    End Sub

    Private Sub SetBackColor()
        If m_pressed And m_mouseOver Then
            BackColor = m_highlightHoverColor
        ElseIf m_pressed Then
            BackColor = m_highlightColor
        ElseIf m_mouseOver Then
            BackColor = m_hoverColor
        Else
            ' An unset back colour is taken from the parent.
            ResetBackColor()
        End If
    End Sub
End Class
