Imports System.Data.SQLite
Imports HgLoggerPlus.uConnections
Imports HgLoggerPlusChart
Imports HgLoggerPlusUtilities
Imports HgLoggerPlusUtilities.Forms

''' <summary>
''' One window per connection. Its grid shows the connection's rows in virtual mode, paged from
''' the data database by the grid preset chosen in the tool bar; the chart below it shows the
''' logged data by a chart preset and time range. The tool bar also edits the presets and opens
''' the export, maintenance and evaluation dialogs on the connection's data.
''' </summary>
Public Class ConnectionForm

    Public FConnection As Connection
    Public FGridPreset As String = "Transmission lines"
    Public Cache2537 As Db.VirtualDbCache
    Public FExportData As FormExportData
    Public FDatabaseMaintenance As FormDatabaseMaintenance
    Public FEvaluateAnalyser As FormEvaluateAnalyser

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(AConnection As Connection)
        Me.New()
        FConnection = AConnection
        FConnection.FForm = Me
        ' The window's saved position is kept under this name.
        Name = MakeObjectName(Name, AConnection.Name)
        Text = AConnection.FullName()
        InitSensorViews()
        Cache2537 = New Db.VirtualDbCache(AConnection.Name, grdConnection2537, Db.tblGridPreset, 500)
        ' Choosing the preset fills the grid; choosing the chart preset and time range starts the chart.
        FillPresets(cbbPreset2537, Db.LoadPresets(PresetMode.Mode2537).Select(Function(P) P.Name), FGridPreset)
        cbbTimeRange.Items.AddRange(chart.TimeRangeNameList)
        cbbTimeRange.SelectedIndex = HgLoggerChart.TimeRange.Hour
        FillPresets(cbbChartPreset, Db.ChartPresetNames(), "Concentration")
    End Sub

    ''' <summary>
    ''' Lists the preset names and chooses ASelected, or the first one when it is missing.
    ''' </summary>
    Private Sub FillPresets(ACombo As ToolStripComboBox, ANames As IEnumerable(Of String), ASelected As String)
        ACombo.Items.Clear()
        ACombo.Items.AddRange(ANames.ToArray())
        ACombo.SelectedIndex = Math.Max(0, ACombo.Items.IndexOf(ASelected))
    End Sub

    Private Sub CbbPreset2537SelectedIndexChanged(sender As Object, e As EventArgs)
        FGridPreset = cbbPreset2537.Text
        UpdateDataInGrid(grdConnection2537)
    End Sub

    ''' <summary>
    ''' Reloads the grid from its cache, so new rows and a renamed connection show.
    ''' </summary>
    Public Sub UpdateDataInGrid(AGrid As DataGridView)
        Dim Cache As Db.VirtualDbCache = CType(AGrid.Tag, Db.VirtualDbCache)
        ' A renamed connection's chart starts again on the new name.
        Dim Renamed As Boolean = Cache.FConnection <> FConnection.Name
        Cache.FConnection = FConnection.Name
        Cache.SetPreset(If(AGrid Is grdConnection2537, FGridPreset, Cache.FPreset))
        AGrid.Invalidate()
        If Renamed Then InitChart()
    End Sub

    ''' <summary>
    ''' Starts the chart on the chosen chart preset and time range, on the newest page.
    ''' </summary>
    Public Sub InitChart()
        If cbbChartPreset.SelectedIndex < 0 OrElse cbbTimeRange.SelectedIndex < 0 Then Return
        Dim SensorRows As Integer
        Using Connection As New SQLiteConnection(Db.DataConnectionString)
            Connection.Open()
            Using Command As New SQLiteCommand("SELECT COUNT(*) FROM Sensors WHERE Name=@Name", Connection)
                Command.Parameters.AddWithValue("@Name", FConnection.Name)
                SensorRows = CInt(Command.ExecuteScalar())
            End Using
        End Using
        chart.Init(cbbChartPreset.Text, CType(cbbTimeRange.SelectedIndex, HgLoggerChart.TimeRange), Db.DataConnectionString, Db.ConfigConnectionString, FConnection.Name, SensorRows)
    End Sub

    Private Sub CbbChartSelectedIndexChanged(sender As Object, e As EventArgs)
        InitChart()
    End Sub

    ''' <summary>
    ''' New preset, Edit preset and Edit chart preset: the editor's OK fills EditedPreset, which is
    ''' saved here and then shown.
    ''' </summary>
    Private Sub BtnPresetEditClick(sender As Object, e As EventArgs)
        Dim IsChart As Boolean = sender Is btnChartPresetEdit
        frmPresetEdit.BeginEdit(If(IsChart, PresetMode.ModeChart, PresetMode.Mode2537), FConnection.Name,
                                If(sender Is btnPresetNew, "", If(IsChart, cbbChartPreset.Text, FGridPreset)))
        If frmPresetEdit.ShowDialog(Me) <> DialogResult.OK Then Return
        frmPresetEdit.EditedPreset.Post()
        If IsChart Then
            FillPresets(cbbChartPreset, Db.ChartPresetNames(), frmPresetEdit.EditedPreset.Name)
            InitChart()
        Else
            FillPresets(cbbPreset2537, Db.LoadPresets(PresetMode.Mode2537).Select(Function(P) P.Name), frmPresetEdit.EditedPreset.Name)
            UpdateDataInGrid(grdConnection2537)
        End If
    End Sub

    Private Sub BtnExportDataClick(sender As Object, e As EventArgs)
        If FExportData Is Nothing OrElse FExportData.IsDisposed Then FExportData = New FormExportData()
        FExportData.InitAndShow(Db.DataConnectionString, FConnection.DataPath)
    End Sub

    Private Sub BtnDatabaseMaintenanceClick(sender As Object, e As EventArgs)
        If FDatabaseMaintenance Is Nothing OrElse FDatabaseMaintenance.IsDisposed Then
            FDatabaseMaintenance = New FormDatabaseMaintenance()
            AddHandler FDatabaseMaintenance.OnDataRowsHaveBeenChanged, AddressOf DataRowsHaveBeenChanged
        End If
        FDatabaseMaintenance.InitShow(FConnection.Name, Db.DataConnectionString, Db.ConfigConnectionString)
    End Sub

    ''' <summary>
    ''' Rows purged or imported by the maintenance dialog: the grid and the chart show the data anew.
    ''' </summary>
    Private Sub DataRowsHaveBeenChanged(sender As Object, e As EventArgsDataRowsHaveBeenChanged)
        If InvokeRequired Then
            BeginInvoke(New Action(Of Object, EventArgsDataRowsHaveBeenChanged)(AddressOf DataRowsHaveBeenChanged), sender, e)
            Return
        End If
        UpdateDataInGrid(grdConnection2537)
        InitChart()
    End Sub

    Private Sub BtnEvaluateAnalyserClick(sender As Object, e As EventArgs)
        If FEvaluateAnalyser Is Nothing OrElse FEvaluateAnalyser.IsDisposed Then FEvaluateAnalyser = New FormEvaluateAnalyser()
        FEvaluateAnalyser.InitAndShow(FConnection.DataPath)
    End Sub

    ''' <summary>
    ''' Measurement lines were stored (one from the connection, a batch from the engine); the grid
    ''' is refreshed by UpdateDataInGrid.
    ''' </summary>
    Public Sub NewLineOf_Measurements_Coming()
        chart.ANewMeasurementsLineComing()
    End Sub

    Private Sub GrdConnection2537CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
        e.Value = Cache2537.RetrieveElement(e.ColumnIndex, e.RowIndex)
    End Sub

    ''' <summary>
    ''' Closing the window only hides it while the program runs; the main window shows it again.
    ''' </summary>
    Private Sub ConnectionFormFormClosing(sender As Object, e As FormClosingEventArgs)
        If Not AppClosing AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub
End Class
