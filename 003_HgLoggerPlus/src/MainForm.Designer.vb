<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ttpHgLoggerPlus = New System.Windows.Forms.ToolTip(components)
        tmrEngine = New System.Windows.Forms.Timer(components)
        imlStatus = New System.Windows.Forms.ImageList(components)
        panTools = New System.Windows.Forms.Panel()
        btnConnectionAdd = New System.Windows.Forms.Button()
        btnConnectionEdit = New System.Windows.Forms.Button()
        lvConnections = New System.Windows.Forms.ListView()
        colConnection = New System.Windows.Forms.ColumnHeader()
        colDataPath = New System.Windows.Forms.ColumnHeader()
        ppgSystem = New System.Windows.Forms.PropertyGrid()
        panTools.SuspendLayout()
        SuspendLayout()
        ' 
        ' tmrEngine
        ' 
        tmrEngine.Interval = CInt(EngineInterval)
        AddHandler tmrEngine.Tick, AddressOf TmrEngineTick
        ' 
        ' imlStatus
        ' 
        imlStatus.ColorDepth = ColorDepth.Depth32Bit
        imlStatus.ImageSize = New Size(16, 16)
        ' 
        ' panTools
        ' 
        panTools.Controls.Add(btnConnectionEdit)
        panTools.Controls.Add(btnConnectionAdd)
        panTools.Dock = DockStyle.Top
        panTools.Location = New Point(0, 0)
        panTools.Name = "panTools"
        panTools.Size = New Size(584, 30)
        panTools.TabIndex = 0
        ' 
        ' btnConnectionAdd
        ' 
        btnConnectionAdd.Location = New Point(5, 3)
        btnConnectionAdd.Name = "btnConnectionAdd"
        btnConnectionAdd.Size = New Size(110, 25)
        btnConnectionAdd.TabIndex = 0
        btnConnectionAdd.Text = "Add connection"
        ttpHgLoggerPlus.SetToolTip(btnConnectionAdd, "Create a new analyzer connection.")
        btnConnectionAdd.UseVisualStyleBackColor = True
        AddHandler btnConnectionAdd.Click, AddressOf BtnConnectionAddClick
        ' 
        ' btnConnectionEdit
        ' 
        btnConnectionEdit.Location = New Point(121, 3)
        btnConnectionEdit.Name = "btnConnectionEdit"
        btnConnectionEdit.Size = New Size(110, 25)
        btnConnectionEdit.TabIndex = 1
        btnConnectionEdit.Text = "Edit connection"
        ttpHgLoggerPlus.SetToolTip(btnConnectionEdit, "Edit or delete the selected connection.")
        btnConnectionEdit.UseVisualStyleBackColor = True
        AddHandler btnConnectionEdit.Click, AddressOf BtnConnectionEditClick
        ' 
        ' lvConnections
        ' 
        lvConnections.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {colConnection, colDataPath})
        lvConnections.Dock = DockStyle.Fill
        lvConnections.FullRowSelect = True
        lvConnections.HideSelection = False
        lvConnections.Location = New Point(0, 30)
        lvConnections.MultiSelect = False
        lvConnections.Name = "lvConnections"
        lvConnections.Size = New Size(584, 180)
        lvConnections.SmallImageList = imlStatus
        lvConnections.TabIndex = 2
        ttpHgLoggerPlus.SetToolTip(lvConnections, "Double-click a connection to show its window.")
        lvConnections.UseCompatibleStateImageBehavior = False
        lvConnections.View = View.Details
        AddHandler lvConnections.DoubleClick, AddressOf LvConnectionsDoubleClick
        ' 
        ' colConnection
        ' 
        colConnection.Text = "Connection"
        colConnection.Width = 250
        ' 
        ' colDataPath
        ' 
        colDataPath.Text = "Data folder"
        colDataPath.Width = 300
        ' 
        ' ppgSystem
        ' 
        ppgSystem.Dock = DockStyle.Bottom
        ppgSystem.HelpVisible = False
        ppgSystem.Location = New Point(0, 210)
        ppgSystem.Name = "ppgSystem"
        ppgSystem.Size = New Size(584, 250)
        ppgSystem.TabIndex = 3
        ppgSystem.ToolbarVisible = False
        ' 
        ' MainForm
        ' 
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(584, 460)
        Controls.Add(lvConnections)
        Controls.Add(ppgSystem)
        Controls.Add(panTools)
        Font = New System.Drawing.Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        MinimumSize = New Size(400, 300)
        Name = "MainForm"
        StartPosition = FormStartPosition.Manual
        Text = "Syrelor HgLogger Plus"
        AddHandler Load, AddressOf MainFormLoad
        AddHandler FormClosing, AddressOf MainFormFormClosing
        panTools.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend ttpHgLoggerPlus As ToolTip
    Private tmrEngine As System.Windows.Forms.Timer
    Private imlStatus As ImageList
    Private panTools As Panel
    Private btnConnectionAdd As Button
    Private btnConnectionEdit As Button
    Private lvConnections As ListView
    Private colConnection As ColumnHeader
    Private colDataPath As ColumnHeader
    Private ppgSystem As PropertyGrid
End Class
