<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditConnection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EditConnection))
        panConnectionsTools = New System.Windows.Forms.Panel()
        btnConnectionsCancel = New System.Windows.Forms.Button()
        btnConnectionsOK = New System.Windows.Forms.Button()
        btnConnectionDelete = New System.Windows.Forms.Button()
        ppgConnections = New System.Windows.Forms.PropertyGrid()
        panConnectionsTools.SuspendLayout()
        SuspendLayout()
        ' 
        ' panConnectionsTools
        ' 
        panConnectionsTools.Controls.Add(btnConnectionsCancel)
        panConnectionsTools.Controls.Add(btnConnectionsOK)
        panConnectionsTools.Controls.Add(btnConnectionDelete)
        panConnectionsTools.Dock = DockStyle.Top
        panConnectionsTools.Location = New Point(0, 0)
        panConnectionsTools.Name = "panConnectionsTools"
        panConnectionsTools.Size = New Size(792, 30)
        panConnectionsTools.TabIndex = 1
        ' 
        ' btnConnectionsCancel
        ' 
        btnConnectionsCancel.DialogResult = DialogResult.Cancel
        btnConnectionsCancel.Location = New Point(86, 4)
        btnConnectionsCancel.Name = "btnConnectionsCancel"
        btnConnectionsCancel.Size = New Size(75, 23)
        btnConnectionsCancel.TabIndex = 5
        btnConnectionsCancel.Text = "Cancel"
        btnConnectionsCancel.UseVisualStyleBackColor = True
        ' 
        ' btnConnectionsOK
        ' 
        btnConnectionsOK.DialogResult = DialogResult.OK
        btnConnectionsOK.Location = New Point(5, 3)
        btnConnectionsOK.Name = "btnConnectionsOK"
        btnConnectionsOK.Size = New Size(75, 23)
        btnConnectionsOK.TabIndex = 6
        btnConnectionsOK.Text = "Apply"
        btnConnectionsOK.UseVisualStyleBackColor = True
        AddHandler btnConnectionsOK.Click, AddressOf BtnConnectionsOKClick
        ' 
        ' btnConnectionDelete
        ' 
        btnConnectionDelete.AutoSize = True
        btnConnectionDelete.DialogResult = DialogResult.Abort
        btnConnectionDelete.Location = New Point(167, 2)
        btnConnectionDelete.Name = "btnConnectionDelete"
        btnConnectionDelete.Size = New Size(116, 25)
        btnConnectionDelete.TabIndex = 3
        btnConnectionDelete.Text = "Delete connection"
        btnConnectionDelete.UseVisualStyleBackColor = True
        AddHandler btnConnectionDelete.Click, AddressOf BtnConnectionDeleteClick
        ' 
        ' ppgConnections
        ' 
        ppgConnections.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ppgConnections.Location = New Point(5, 33)
        ppgConnections.Name = "ppgConnections"
        ppgConnections.Size = New Size(784, 443)
        ppgConnections.TabIndex = 2
        AddHandler ppgConnections.PropertyValueChanged, AddressOf PpgConnectionsPropertyValueChanged
        ' 
        ' EditConnection
        ' 
        AcceptButton = btnConnectionsOK
        AutoScaleMode = AutoScaleMode.None
        CancelButton = btnConnectionsCancel
        ClientSize = New Size(792, 480)
        Controls.Add(ppgConnections)
        Controls.Add(panConnectionsTools)
        Font = New System.Drawing.Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MinimumSize = New Size(400, 300)
        Name = "EditConnection"
        StartPosition = FormStartPosition.CenterParent
        Text = "Edit HgLoggerPlus Connection"
        TopMost = True
        panConnectionsTools.ResumeLayout(False)
        panConnectionsTools.PerformLayout()
        ResumeLayout(False)
    End Sub
    Private btnConnectionsCancel As Button
    Private btnConnectionsOK As Button
    Private ppgConnections As PropertyGrid
    Private btnConnectionDelete As Button
    Private panConnectionsTools As Panel
End Class
