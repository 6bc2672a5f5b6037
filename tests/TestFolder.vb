Imports System.Reflection

''' <summary>
''' A temporary folder that each test fills and that is removed after it, and the means to reach
''' a control's parts and raise its events as the user would.
''' </summary>
Public MustInherit Class TestFolder
    Implements IDisposable

    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Private ReadOnly m_forms As New List(Of Form)

    Protected Sub New()
        Directory.CreateDirectory(Root)
    End Sub

    ''' <summary>Opens the example's window and returns the Browser it holds.</summary>
    Protected Function ShowBrowser() As Browser
        Dim form As Form = Example.Program.CreateForm(New String() {})
        form.Show()
        m_forms.Add(form)
        Return DirectCast(form.Controls(0), Browser)
    End Function

    ''' <summary>Shows the control alone on a window, as a host program would.</summary>
    Protected Function Host(Of T As Control)(ByVal control As T) As T
        Dim form As New Form
        form.Controls.Add(control)
        form.Show()
        m_forms.Add(form)
        Return control
    End Function

    Protected Shared Function Find(ByVal owner As Control, ByVal name As String) As Control
        Return owner.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Makes a file of the given size (a name ending in "/" makes a folder) and returns its path.</summary>
    Protected Function Make(ByVal name As String, Optional ByVal size As Integer = 0) As String
        Dim fullPath As String = Path.Combine(Root, name.TrimEnd("/"c))
        If name.EndsWith("/") Then
            Directory.CreateDirectory(fullPath)
        Else
            File.WriteAllBytes(fullPath, New Byte(size - 1) {})
        End If
        Return fullPath
    End Function

    Protected Shared Function Part(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner, Nothing)
    End Function

    Protected Shared Sub Raise(ByVal target As Object, ByVal onEvent As String, ByVal e As EventArgs)
        Dim method As MethodInfo = Nothing
        Dim type As Type = target.GetType()
        Do While method Is Nothing
            method = type.GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {e.GetType()}, Nothing)
            type = type.BaseType
        Loop
        method.Invoke(target, New Object() {e})
    End Sub

    Protected Shared Function Texts(ByVal list As ListView, Optional ByVal column As Integer = 0) As String
        Dim result As New List(Of String)
        For Each item As ListViewItem In list.Items
            result.Add(item.SubItems(column).Text)
        Next
        Return String.Join("|", result)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In m_forms
            form.Dispose()
        Next
        Directory.Delete(Root, True)
    End Sub
End Class
