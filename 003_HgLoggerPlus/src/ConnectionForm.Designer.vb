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
        tsConnection = New System.Windows.Forms.ToolStrip()
        cbbPreset2537 = New System.Windows.Forms.ToolStripComboBox()
        btnPresetNew = New System.Windows.Forms.ToolStripButton()
        btnPresetEdit = New System.Windows.Forms.ToolStripButton()
        cbbChartPreset = New System.Windows.Forms.ToolStripComboBox()
        cbbTimeRange = New System.Windows.Forms.ToolStripComboBox()
        btnChartPresetEdit = New System.Windows.Forms.ToolStripButton()
        btnExportData = New System.Windows.Forms.ToolStripButton()
        btnDatabaseMaintenance = New System.Windows.Forms.ToolStripButton()
        btnEvaluateAnalyser = New System.Windows.Forms.ToolStripButton()
        splConnection = New System.Windows.Forms.SplitContainer()
        chart = New HgLoggerPlusChart.HgLoggerChart()
        CType(grdConnection2537, System.ComponentModel.ISupportInitialize).BeginInit()
        tsConnection.SuspendLayout()
        splConnection.Panel1.SuspendLayout()
        splConnection.Panel2.SuspendLayout()
        splConnection.SuspendLayout()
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
        grdConnection2537.Size = New Size(1000, 280)
        grdConnection2537.TabIndex = 0
        grdConnection2537.VirtualMode = True
        AddHandler grdConnection2537.CellValueNeeded, AddressOf GrdConnection2537CellValueNeeded
        ' 
        ' tsConnection
        ' 
        tsConnection.GripStyle = ToolStripGripStyle.Hidden
        tsConnection.Items.AddRange(New ToolStripItem() {cbbPreset2537, btnPresetNew, btnPresetEdit, New ToolStripSeparator(), cbbChartPreset, cbbTimeRange, btnChartPresetEdit, New ToolStripSeparator(), btnExportData, btnDatabaseMaintenance, btnEvaluateAnalyser})
        tsConnection.Location = New Point(0, 0)
        tsConnection.Name = "tsConnection"
        tsConnection.Size = New Size(1000, 25)
        tsConnection.TabIndex = 1
        ' 
        ' cbbPreset2537
        ' 
        cbbPreset2537.DropDownStyle = ComboBoxStyle.DropDownList
        cbbPreset2537.Name = "cbbPreset2537"
        cbbPreset2537.Size = New Size(140, 25)
        cbbPreset2537.ToolTipText = "Grid preset"
        AddHandler cbbPreset2537.SelectedIndexChanged, AddressOf CbbPreset2537SelectedIndexChanged
        ' 
        ' btnPresetNew
        ' 
        btnPresetNew.Name = "btnPresetNew"
        btnPresetNew.Text = "New preset"
        AddHandler btnPresetNew.Click, AddressOf BtnPresetEditClick
        ' 
        ' btnPresetEdit
        ' 
        btnPresetEdit.Name = "btnPresetEdit"
        btnPresetEdit.Text = "Edit preset"
        AddHandler btnPresetEdit.Click, AddressOf BtnPresetEditClick
        ' 
        ' cbbChartPreset
        ' 
        cbbChartPreset.DropDownStyle = ComboBoxStyle.DropDownList
        cbbChartPreset.Name = "cbbChartPreset"
        cbbChartPreset.Size = New Size(140, 25)
        cbbChartPreset.ToolTipText = "Chart preset"
        AddHandler cbbChartPreset.SelectedIndexChanged, AddressOf CbbChartSelectedIndexChanged
        ' 
        ' cbbTimeRange
        ' 
        cbbTimeRange.DropDownStyle = ComboBoxStyle.DropDownList
        cbbTimeRange.Name = "cbbTimeRange"
        cbbTimeRange.Size = New Size(70, 25)
        cbbTimeRange.ToolTipText = "Chart time range"
        AddHandler cbbTimeRange.SelectedIndexChanged, AddressOf CbbChartSelectedIndexChanged
        ' 
        ' btnChartPresetEdit
        ' 
        btnChartPresetEdit.Name = "btnChartPresetEdit"
        btnChartPresetEdit.Text = "Edit chart preset"
        AddHandler btnChartPresetEdit.Click, AddressOf BtnPresetEditClick
        ' 
        ' btnExportData
        ' 
        btnExportData.Name = "btnExportData"
        btnExportData.Text = "Export"
        AddHandler btnExportData.Click, AddressOf BtnExportDataClick
        ' 
        ' btnDatabaseMaintenance
        ' 
        btnDatabaseMaintenance.Name = "btnDatabaseMaintenance"
        btnDatabaseMaintenance.Text = "Maintenance"
        AddHandler btnDatabaseMaintenance.Click, AddressOf BtnDatabaseMaintenanceClick
        ' 
        ' btnEvaluateAnalyser
        ' 
        btnEvaluateAnalyser.Name = "btnEvaluateAnalyser"
        btnEvaluateAnalyser.Text = "Evaluate"
        AddHandler btnEvaluateAnalyser.Click, AddressOf BtnEvaluateAnalyserClick
        ' 
        ' splConnection
        ' 
        splConnection.Dock = DockStyle.Fill
        splConnection.Location = New Point(0, 25)
        splConnection.Name = "splConnection"
        splConnection.Orientation = Orientation.Horizontal
        splConnection.Panel1.Controls.Add(grdConnection2537)
        splConnection.Panel2.Controls.Add(chart)
        splConnection.Size = New Size(1000, 615)
        splConnection.SplitterDistance = 280
        splConnection.TabIndex = 2
        ' 
        ' chart
        ' 
        chart.Dock = DockStyle.Fill
        chart.Location = New Point(0, 0)
        chart.Name = "chart"
        chart.Size = New Size(1000, 331)
        chart.TabIndex = 0
        ' 
        ' ConnectionForm
        ' 
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(1000, 640)
        Controls.Add(splConnection)
        Controls.Add(tsConnection)
        Font = New System.Drawing.Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        MinimumSize = New Size(300, 200)
        Name = "ConnectionForm"
        StartPosition = FormStartPosition.Manual
        Text = "Connection"
        AddHandler FormClosing, AddressOf ConnectionFormFormClosing
        CType(grdConnection2537, System.ComponentModel.ISupportInitialize).EndInit()
        tsConnection.ResumeLayout(False)
        tsConnection.PerformLayout()
        splConnection.Panel1.ResumeLayout(False)
        splConnection.Panel2.ResumeLayout(False)
        splConnection.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Public grdConnection2537 As DataGridView
    Public tsConnection As ToolStrip
    Public cbbPreset2537 As ToolStripComboBox
    Public btnPresetNew As ToolStripButton
    Public btnPresetEdit As ToolStripButton
    Public cbbChartPreset As ToolStripComboBox
    Public cbbTimeRange As ToolStripComboBox
    Public btnChartPresetEdit As ToolStripButton
    Public btnExportData As ToolStripButton
    Public btnDatabaseMaintenance As ToolStripButton
    Public btnEvaluateAnalyser As ToolStripButton
    Public splConnection As SplitContainer
    Public chart As HgLoggerPlusChart.HgLoggerChart
End Class
