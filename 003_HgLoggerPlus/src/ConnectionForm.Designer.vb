<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionForm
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
        grdConnection2537 = New System.Windows.Forms.DataGridView()
        CType(grdConnection2537, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' grdConnection2537
        ' 
        grdConnection2537.AllowUserToAddRows = False
        grdConnection2537.AllowUserToDeleteRows = False
        grdConnection2537.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        grdConnection2537.Dock = DockStyle.Fill
        grdConnection2537.Location = New Point(0, 0)
        grdConnection2537.Name = "grdConnection2537"
        grdConnection2537.ReadOnly = True
        grdConnection2537.RowHeadersVisible = False
        grdConnection2537.Size = New Size(784, 461)
        grdConnection2537.TabIndex = 0
        grdConnection2537.VirtualMode = True
        AddHandler grdConnection2537.CellValueNeeded, AddressOf GrdConnection2537CellValueNeeded
        ' 
        ' ConnectionForm
        ' 
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(784, 461)
        Controls.Add(grdConnection2537)
        Font = New System.Drawing.Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        MinimumSize = New Size(300, 200)
        Name = "ConnectionForm"
        StartPosition = FormStartPosition.Manual
        Text = "Connection"
        AddHandler FormClosing, AddressOf ConnectionFormFormClosing
        CType(grdConnection2537, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Public grdConnection2537 As DataGridView
End Class
