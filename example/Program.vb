''' <summary>
''' Opens a window holding one Browser; a folder given on the command line is selected in it.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args As String())
        Application.Run(CreateForm(args))
    End Sub

    Public Function CreateForm(ByVal args As String()) As Form
        Dim form As New Form
        form.Text = "ExplorerControls"
        form.Size = New Size(640, 480)
        Dim browser As New Browser
        browser.Dock = DockStyle.Fill
        form.Controls.Add(browser)
        If args.Length > 0 Then
            browser.SelectFolder(args(0))
        End If
        Return form
    End Function
End Module
