Partial Class Browser
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents expLV As ExpList
    Friend WithEvents expCB As ExpCombo
    Friend WithEvents buttonImages As System.Windows.Forms.ImageList
    Friend WithEvents viewMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuIcons As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDetails As System.Windows.Forms.MenuItem
    Friend WithEvents pnlList As System.Windows.Forms.Panel
    Friend WithEvents tTip As System.Windows.Forms.ToolTip
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnUpOne As FlatButton
    Friend WithEvents btnBack As FlatButton
    Friend WithEvents btnFoward As FlatButton
    Friend WithEvents btnNew As FlatButton
    Friend WithEvents btnView As FlatButton
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents pnlCombo As System.Windows.Forms.Panel
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Browser))
        Me.expLV = New ExpList()
        Me.expCB = New ExpCombo()
        Me.pnlList = New System.Windows.Forms.Panel()
        Me.pnlCombo = New System.Windows.Forms.Panel()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnBack = New FlatButton()
        Me.btnFoward = New FlatButton()
        Me.btnUpOne = New FlatButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnNew = New FlatButton()
        Me.btnView = New FlatButton()
        Me.viewMenu = New System.Windows.Forms.ContextMenu()
        Me.mnuIcons = New System.Windows.Forms.MenuItem()
        Me.mnuList = New System.Windows.Forms.MenuItem()
        Me.mnuDetails = New System.Windows.Forms.MenuItem()
        Me.buttonImages = New System.Windows.Forms.ImageList(Me.components)
        Me.tTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlList.SuspendLayout()
        Me.pnlCombo.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'expLV
        '
        Me.expLV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.expLV.ExplorerCombo = Me.expCB
        Me.expLV.ExplorerTree = Nothing
        Me.expLV.Extensions = New String() {""}
        Me.expLV.FileOpenOnActivate = True
        Me.expLV.FilesOnly = False
        Me.expLV.FolderOpenOnActivate = True
        Me.expLV.Language = ExplorerControls.Language.OperatingSystem
        Me.expLV.Location = New System.Drawing.Point(0, 24)
        Me.expLV.Name = "expLV"
        Me.expLV.ShowHiddenFiles = True
        Me.expLV.ShowPaths = False
        Me.expLV.Size = New System.Drawing.Size(388, 376)
        Me.expLV.Sortable = True
        Me.expLV.SubFolders = False
        Me.expLV.TabIndex = 1
        Me.expLV.View = System.Windows.Forms.View.Details
        '
        'expCB
        '
        Me.expCB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.expCB.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.expCB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.expCB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.expCB.ItemHeight = 18
        Me.expCB.Location = New System.Drawing.Point(0, 0)
        Me.expCB.MaxDropDownItems = 20
        Me.expCB.Name = "expCB"
        Me.expCB.RootDirectory = ExpTree.StartDir.Desktop
        Me.expCB.ShowHiddenFolders = True
        Me.expCB.Size = New System.Drawing.Size(248, 24)
        Me.expCB.StartUpDirectory = ExpTree.StartDir.Desktop
        Me.expCB.TabIndex = 0
        '
        'pnlList
        '
        Me.pnlList.Controls.Add(Me.expLV)
        Me.pnlList.Controls.Add(Me.pnlCombo)
        Me.pnlList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlList.Location = New System.Drawing.Point(0, 0)
        Me.pnlList.Name = "pnlList"
        Me.pnlList.Size = New System.Drawing.Size(388, 400)
        Me.pnlList.TabIndex = 2
        Me.pnlList.TabStop = True
        '
        'pnlCombo
        '
        Me.pnlCombo.Controls.Add(Me.expCB)
        Me.pnlCombo.Controls.Add(Me.pnlButtons)
        Me.pnlCombo.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCombo.Location = New System.Drawing.Point(0, 0)
        Me.pnlCombo.Name = "pnlCombo"
        Me.pnlCombo.Size = New System.Drawing.Size(388, 24)
        Me.pnlCombo.TabIndex = 0
        Me.pnlCombo.TabStop = True
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnBack)
        Me.pnlButtons.Controls.Add(Me.btnFoward)
        Me.pnlButtons.Controls.Add(Me.btnUpOne)
        Me.pnlButtons.Controls.Add(Me.Label1)
        Me.pnlButtons.Controls.Add(Me.btnNew)
        Me.pnlButtons.Controls.Add(Me.btnView)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlButtons.Location = New System.Drawing.Point(248, 0)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(140, 24)
        Me.pnlButtons.TabIndex = 1
        Me.pnlButtons.TabStop = True
        '
        'btnBack
        '
        Me.btnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnBack.HighlightColor = System.Drawing.Color.Gainsboro
        Me.btnBack.HighlightHoverColor = System.Drawing.Color.DarkGray
        Me.btnBack.HoverColor = System.Drawing.Color.Silver
        Me.btnBack.Image = CType(resources.GetObject("btnBack.Image"), System.Drawing.Image)
        Me.btnBack.Location = New System.Drawing.Point(0, 0)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(23, 23)
        Me.btnBack.TabIndex = 0
        '
        'btnFoward
        '
        Me.btnFoward.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFoward.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnFoward.HighlightColor = System.Drawing.Color.Gainsboro
        Me.btnFoward.HighlightHoverColor = System.Drawing.Color.DarkGray
        Me.btnFoward.HoverColor = System.Drawing.Color.Silver
        Me.btnFoward.Image = CType(resources.GetObject("btnFoward.Image"), System.Drawing.Image)
        Me.btnFoward.Location = New System.Drawing.Point(24, 0)
        Me.btnFoward.Name = "btnFoward"
        Me.btnFoward.Size = New System.Drawing.Size(23, 23)
        Me.btnFoward.TabIndex = 1
        '
        'btnUpOne
        '
        Me.btnUpOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnUpOne.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnUpOne.HighlightColor = System.Drawing.Color.Gainsboro
        Me.btnUpOne.HighlightHoverColor = System.Drawing.Color.DarkGray
        Me.btnUpOne.HoverColor = System.Drawing.Color.Silver
        Me.btnUpOne.Image = CType(resources.GetObject("btnUpOne.Image"), System.Drawing.Image)
        Me.btnUpOne.Location = New System.Drawing.Point(48, 0)
        Me.btnUpOne.Name = "btnUpOne"
        Me.btnUpOne.Size = New System.Drawing.Size(23, 23)
        Me.btnUpOne.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(73, 2)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(2, 19)
        Me.Label1.TabIndex = 3
        '
        'btnNew
        '
        Me.btnNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNew.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnNew.HighlightColor = System.Drawing.Color.Gainsboro
        Me.btnNew.HighlightHoverColor = System.Drawing.Color.DarkGray
        Me.btnNew.HoverColor = System.Drawing.Color.Silver
        Me.btnNew.Image = CType(resources.GetObject("btnNew.Image"), System.Drawing.Image)
        Me.btnNew.Location = New System.Drawing.Point(75, 0)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(23, 23)
        Me.btnNew.TabIndex = 4
        '
        'btnView
        '
        Me.btnView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnView.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnView.HighlightColor = System.Drawing.Color.Gainsboro
        Me.btnView.HighlightHoverColor = System.Drawing.Color.DarkGray
        Me.btnView.HoverColor = System.Drawing.Color.Silver
        Me.btnView.Image = CType(resources.GetObject("btnView.Image"), System.Drawing.Image)
        Me.btnView.Location = New System.Drawing.Point(99, 0)
        Me.btnView.Name = "btnView"
        Me.btnView.Size = New System.Drawing.Size(40, 23)
        Me.btnView.TabIndex = 4
        '
        'viewMenu
        '
        Me.viewMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuIcons, Me.mnuList, Me.mnuDetails})
        '
        'mnuIcons
        '
        Me.mnuIcons.Index = 0
        Me.mnuIcons.RadioCheck = True
        Me.mnuIcons.Text = "&Icons"
        '
        'mnuList
        '
        Me.mnuList.Index = 1
        Me.mnuList.RadioCheck = True
        Me.mnuList.Text = "&List"
        '
        'mnuDetails
        '
        Me.mnuDetails.Index = 2
        Me.mnuDetails.RadioCheck = True
        Me.mnuDetails.Text = "&Details"
        '
        'buttonImages
        '
        Me.buttonImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.buttonImages.ImageStream = CType(resources.GetObject("buttonImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.buttonImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'Browser
        '
        Me.Controls.Add(Me.pnlList)
        Me.Name = "Browser"
        Me.Size = New System.Drawing.Size(388, 400)
        Me.pnlList.ResumeLayout(False)
        Me.pnlCombo.ResumeLayout(False)
        Me.pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
