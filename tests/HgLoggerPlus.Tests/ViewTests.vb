Imports System.Data.SQLite
Imports System.Reflection
Imports System.Windows.Forms.DataVisualization.Charting
Imports HgLoggerPlusChart
Imports HgLoggerPlusUtilities

''' <summary>
''' The connection window's views: grid presets and their editor, the chart, the dialogs of 005.
''' </summary>
<Collection("Program")>
Public Class ViewTests

    Private ReadOnly F As ProgramFixture
    Private ReadOnly Sample As String = Path.Combine(ProgramFixture.Stubs, "Analyzer2537", "sample.txt")

    Public Sub New(AFixture As ProgramFixture)
        F = AFixture
    End Sub

    ''' <summary>
    ''' A serial connection with the sample's lines logged (Mono raises no DataReceived), one at a
    ''' time as an analyser sends them: the window hears of a line stored on its own. A burst is
    ''' stored in one engine tick, which the main window hands on.
    ''' </summary>
    Private Function Logged(AName As String, Optional ABurst As Boolean = False) As Connection
        Dim C As Connection = F.AddConnection(AName)
        Dim Receive As MethodInfo = GetType(Connection).GetMethod("ProcessReceivedData", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(String)}, Nothing)
        Dim Lines As String() = File.ReadAllLines(Sample)
        For i As Integer = 0 To Lines.Length - 1
            Receive.Invoke(C, {Lines(i)})
            If Not ABurst Then ProgramFixture.WaitFor(Function() ProgramFixture.RowCount("Readings", AName) > i)
        Next
        ProgramFixture.WaitFor(Function() ProgramFixture.RowCount("Measurements", AName) = 6)
        Return C
    End Function

    ''' <summary>
    ''' Once AForm shows, AFill runs and its OK button is clicked.
    ''' </summary>
    Private Shared Sub WhenShown(AForm As Form, AFill As Action)
        Dim Handler As EventHandler = Nothing
        Handler = Sub()
                      If Not AForm.Visible Then Return
                      RemoveHandler AForm.VisibleChanged, Handler
                      AForm.BeginInvoke(Sub()
                                            AFill()
                                            CType(AForm.Controls.Find("btnOk", True)(0), Button).PerformClick()
                                        End Sub)
                  End Sub
        AddHandler AForm.VisibleChanged, Handler
    End Sub

    Private Shared Sub AddCondition(AColumn As String, ACondition As String, AValue As String)
        WhenShown(frmConditionEditor, Sub()
                                          frmConditionEditor.Proxy.Column = AColumn
                                          frmConditionEditor.Proxy.Condition = ACondition
                                          frmConditionEditor.Proxy.Value = AValue
                                      End Sub)
        frmPresetEdit.BtnWhereAddClick(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Clicks AButton with the window's thread in a culture whose decimal separator is a comma.
    ''' </summary>
    Private Sub UnderACommaCulture(AButton As ToolStripButton)
        F.Ui(Sub()
                 Dim Culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
                 Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                 Try
                     AButton.PerformClick()
                 Finally
                     Thread.CurrentThread.CurrentCulture = Culture
                 End Try
             End Sub)
    End Sub

    Private Shared Sub AddSensorRow(AName As String, ATime As Date, AValue As Double)
        Using Connection As New SQLiteConnection("Data Source=" & DataPath)
            Connection.Open()
            Using Command As New SQLiteCommand("INSERT INTO Sensors (ID,Name,ComputerRxTimeLocal,Denuder,SampleLine,ExternalHeater,SampleFlow,Particulate,Pyrolizer) VALUES (@ID,@Name,@Time,@V,@V,@V,@V,@V,@V)", Connection)
                Command.Parameters.AddWithValue("@ID", Guid.NewGuid().ToString())
                Command.Parameters.AddWithValue("@Name", AName)
                Command.Parameters.AddWithValue("@Time", ATime.Ticks)
                Command.Parameters.AddWithValue("@V", AValue)
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function Points(AChart As HgLoggerChart) As Integer
        Return AChart.Controls.OfType(Of Chart)().Single().Series(0).Points.Count
    End Function

    Private Shared Function Pages(AChart As HgLoggerChart) As HScrollBar
        Return AChart.Controls.OfType(Of HScrollBar)().Single()
    End Function

    ''' <summary>
    ''' A sensors chart on a window: the rows are added and handed on as the poll loop does.
    ''' </summary>
    Private Function SensorChart(AName As String, ParamArray ATimes As Date()) As ConnectionForm
        Dim C As Connection = F.AddConnection(AName)
        For Each Time As Date In ATimes
            AddSensorRow(AName, Time, 1)
        Next
        F.Ui(Sub() C.FForm.cbbChartPreset.SelectedItem = "1130")
        Return C.FForm
    End Function

    ''' <summary>
    ''' Quoted values and column-to-column conditions, made in the editor, filter the grid, and
    ''' keep doing so when the saved preset is edited and saved again.
    ''' </summary>
    <Fact>
    Public Sub PresetMadeInTheEditorFiltersTheGridAndSavesAgain()
        Dim C As Connection = Logged("Presets")
        WhenShown(frmPresetEdit, Sub()
                                     frmPresetEdit.Controls.Find("txtPreset", True)(0).Text = "Cartridge A measured"
                                     AddCondition("Measurements.InstrumentCartridge", "=", "A")
                                     AddCondition("Measurements.InstrumentPeakArea", ">", "Measurements.InstrumentSampleVolume")
                                 End Sub)
        F.Ui(Sub() C.FForm.btnPresetNew.PerformClick())
        Assert.Equal({"Cartridge A measured", "2"}, F.Ui(Function() {C.FForm.cbbPreset2537.Text, C.FForm.grdConnection2537.RowCount.ToString()}))
        ' The time column shows as a date.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", F.Ui(Function() C.FForm.Cache2537.RetrieveElement(0, 0)))

        WhenShown(frmPresetEdit, Sub() frmPresetEdit.Controls.Find("txtPreset", True)(0).Text = "Cartridge A again")
        F.Ui(Sub() C.FForm.btnPresetEdit.PerformClick())
        Dim Saved As String = F.Ui(Function() Db.PresetSQL(Db.tblGridPreset, "Cartridge A again"))
        Assert.Equal(2L, ProgramFixture.DataScalar("SELECT COUNT(*) FROM (" & Saved.Replace("[HgLoggerPlusConnectionName]", "@Name") & ")", "Presets"))

        ' Under a comma culture a real number is typed with a comma and filters as that number;
        ' editing the condition again keeps it.
        WhenShown(frmPresetEdit, Sub()
                                     frmPresetEdit.Controls.Find("txtPreset", True)(0).Text = "Over 1,47"
                                     AddCondition("Measurements.InstrumentConcentration", ">", "1,47")
                                 End Sub)
        UnderACommaCulture(C.FForm.btnPresetNew)
        Assert.Equal({"Over 1,47", "3"}, F.Ui(Function() {C.FForm.cbbPreset2537.Text, C.FForm.grdConnection2537.RowCount.ToString()}))
        WhenShown(frmPresetEdit, Sub()
                                     frmPresetEdit.Controls.Find("txtPreset", True)(0).Text = "Over 1,47 again"
                                     Dim Conditions As ListBox = CType(frmPresetEdit.Controls.Find("lbCondition", True)(0), ListBox)
                                     Conditions.SelectedIndex = Conditions.Items.Count - 1
                                     WhenShown(frmConditionEditor, Sub()
                                                                   End Sub)
                                     frmPresetEdit.BtnEditConditionClick(Nothing, Nothing)
                                 End Sub)
        UnderACommaCulture(C.FForm.btnPresetEdit)
        Assert.Equal({"Over 1,47 again", "3"}, F.Ui(Function() {C.FForm.cbbPreset2537.Text, C.FForm.grdConnection2537.RowCount.ToString()}))
    End Sub

    <Fact>
    Public Sub EachSeededChartPresetPagesTheConnectionsRows()
        Dim C As Connection = Logged("Charted")
        For i As Integer = 0 To 2
            AddSensorRow("Charted", Now.AddMinutes(i), i)
        Next
        For Each Name As String In F.Ui(Function() Db.ChartPresetNames())
            Dim Shown As Integer() = F.Ui(Function()
                                              C.FForm.cbbChartPreset.SelectedItem = Name
                                              C.FForm.InitChart()
                                              Return {Points(C.FForm.chart), If(C.FForm.chart.currentChartType = HgLoggerChart.ChartType.Measurements, 6, 3)}
                                          End Function)
            Assert.True(Shown(1) = Shown(0), Name & ": " & Shown(0) & " points")
        Next
    End Sub

    ''' <summary>
    ''' The chart opens on an empty table; the logged lines, one by one or in a burst, reach it.
    ''' </summary>
    <Theory, InlineData(False), InlineData(True)>
    Public Sub ChartOpenedOnAnEmptyTableDrawsTheLoggedConcentrationOnOnePage(ABurst As Boolean)
        Dim C As Connection = Logged("Empty chart " & ABurst, ABurst)
        ProgramFixture.WaitFor(Function() F.Ui(Function() Points(C.FForm.chart)) = 6)
        Assert.Equal({6, 0}, F.Ui(Function() {Points(C.FForm.chart), Pages(C.FForm.chart).Maximum}))
    End Sub

    <Fact>
    Public Sub SensorsChartInHistoryGrowsItsRangeWithNewRows()
        Dim T0 As Date = Now.AddHours(-5)
        Dim Window As ConnectionForm = SensorChart("History", T0, T0.AddMinutes(90))
        F.Ui(Sub() Pages(Window.chart).Value = 0)
        AddSensorRow("History", T0.AddMinutes(270), 1)
        Assert.Equal(4, F.Ui(Function()
                                 Window.NewLineOf_1130_1135_Coming()
                                 Return Pages(Window.chart).Maximum
                             End Function))
    End Sub

    ''' <summary>
    ''' Raises the scroll bar's events as a click or a drag does: Windows reports each event's old
    ''' value, Mono -1 on every event. Returns the time of the first point shown then.
    ''' </summary>
    Private Shared Function Scrolled(AChart As HgLoggerChart, AMono As Boolean, ParamArray AEvents As (Type As ScrollEventType, Value As Integer)()) As Date
        Dim Bar As HScrollBar = Pages(AChart)
        For Each E In AEvents
            Dim Args As New ScrollEventArgs(E.Type, If(AMono, -1, Bar.Value), E.Value)
            GetType(ScrollBar).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Bar, {Args})
            Bar.Value = Args.NewValue
        Next
        Return Date.FromOADate(AChart.Controls.OfType(Of Chart)().Single().Series(0).Points(0).XValue)
    End Function

    ''' <summary>
    ''' Six hours on the Hour range, a row half an hour into each: a click on the arrow shows the hour
    ''' before, a drag the hour it ends on.
    ''' </summary>
    <Fact>
    Public Sub ScrollBarClickOrDragShowsItsHourUnderWindowsAndMonoEvents()
        Dim T0 As Date = Now.Date.AddDays(-1)
        Dim Window As ConnectionForm = SensorChart("Scrolled", T0, T0.AddMinutes(90), T0.AddMinutes(150), T0.AddMinutes(210), T0.AddMinutes(270), T0.AddMinutes(330))
        Assert.Equal({T0.AddMinutes(270), T0.AddMinutes(210), T0.AddMinutes(90), T0.AddMinutes(150)},
                     F.Ui(Function() {Scrolled(Window.chart, False, (ScrollEventType.SmallDecrement, 4), (ScrollEventType.EndScroll, 4)),
                                       Scrolled(Window.chart, True, (ScrollEventType.SmallDecrement, 3), (ScrollEventType.EndScroll, 3)),
                                       Scrolled(Window.chart, True, (ScrollEventType.ThumbTrack, 2), (ScrollEventType.ThumbTrack, 1), (ScrollEventType.ThumbPosition, 1), (ScrollEventType.EndScroll, 1)),
                                       Scrolled(Window.chart, False, (ScrollEventType.ThumbTrack, 2), (ScrollEventType.ThumbPosition, 2), (ScrollEventType.EndScroll, 2))}))
    End Sub

    <Fact>
    Public Sub LiveSensorsChartLeavesOutARowAtTheEndOfTime()
        Dim Window As ConnectionForm = SensorChart("Live", Now.AddMinutes(-2), Now)
        AddSensorRow("Live", Date.MaxValue, 1)
        Assert.Equal({2, 0}, F.Ui(Function()
                                      Window.NewLineOf_1130_1135_Coming()
                                      Return {Points(Window.chart), Pages(Window.chart).Maximum}
                                  End Function))
    End Sub

    ''' <summary>
    ''' Maintenance purges the last measurement and imports the data file again, the grid following
    ''' each change; export writes the data file; evaluation reads the logged file.
    ''' </summary>
    <Fact>
    Public Sub DialogsPurgeImportExportAndEvaluateTheConnectionsData()
        Dim C As Connection = Logged("Dialogs")
        Dim Logfile As String = Directory.GetFiles(C.DataPath, "TK*").Single()
        Dim Rows As Func(Of Integer) = Function() F.Ui(Function() C.FForm.grdConnection2537.RowCount)
        F.Ui(Sub()
                 C.FForm.cbbPreset2537.SelectedItem = "Sample Measurements"
                 C.FForm.btnDatabaseMaintenance.PerformClick()
             End Sub)
        Dim Maintenance As FormDatabaseMaintenance = C.FForm.FDatabaseMaintenance
        Dim Purge As PurgeDataTable = GetType(FormDatabaseMaintenance).GetField("PurgeDataTableObject", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Maintenance)
        Purge.PurgeAsync("Measurements", "Dialogs", " InstrumentTime >= " & New Date(2024, 6, 1, 12, 25, 0).Ticks).Wait()
        ProgramFixture.WaitFor(Function() Rows() = 5)
        Assert.Equal(5, Rows())

        ' The file dialog's choice goes straight to the import.
        F.Ui(Sub() GetType(FormDatabaseMaintenance).GetMethod("ProcessDataFiles", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Maintenance, {New String() {Logfile}}))
        ProgramFixture.WaitFor(Function() Rows() = 6)
        Assert.Equal(6, Rows())

        F.Ui(Sub()
                 C.FForm.btnExportData.PerformClick()
                 CType(C.FForm.FExportData.Controls.Find("comboBoxConnectionList", True)(0), ComboBox).SelectedItem = "Dialogs"
                 CType(C.FForm.FExportData.Controls.Find("buttonExport", True)(0), Button).PerformClick()
             End Sub)
        ' The export file is there before its lines are written.
        ProgramFixture.WaitFor(Function() Directory.GetFiles(C.DataPath, "Dialogs_*.dat").Length = 1 AndAlso File.ReadAllLines(Directory.GetFiles(C.DataPath, "Dialogs_*.dat").Single()).Length = 5)
        Assert.Equal(5, File.ReadAllLines(Directory.GetFiles(C.DataPath, "Dialogs_*.dat").Single()).Length)

        Dim Evaluation As Task(Of Boolean) = F.Ui(Function()
                                                     C.FForm.btnEvaluateAnalyser.PerformClick()
                                                     Return GetType(Forms.FormEvaluateAnalyser).GetMethod("ProcessFilesAsync", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(C.FForm.FEvaluateAnalyser, {New List(Of String) From {Logfile}, C.DataPath, CancellationToken.None})
                                                 End Function)
        Assert.True(Evaluation.Wait(30000) AndAlso Evaluation.Result)
        Assert.True(File.Exists(Path.Combine(C.DataPath, "TKOUT.DAT")))
    End Sub

    <Fact>
    Public Sub Seeded1135ChartPresetKeepsPyrolizerInTheEditor()
        Dim Selected As String() = F.Ui(Function()
                                            frmPresetEdit.BeginEdit(PresetMode.ModeChart, "", "1135")
                                            Return CType(frmPresetEdit.Controls.Find("lbSelect", True)(0), ListBox).Items.Cast(Of Object)().Select(Function(I) I.ToString()).ToArray()
                                        End Function)
        Assert.Equal({"Sensors.Particulate", "Sensors.Pyrolizer"}, Selected)
    End Sub

    <Fact>
    Public Sub EverySeededChartPresetHasItsReductionTable()
        For Each Name As String In {"Concentration", "2537 Stability", "Temperatures", "1130", "1135"}
            Assert.Equal(1L, ProgramFixture.DataScalar("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=@Name", Db.ReductionTableName(Name)))
        Next
    End Sub
End Class
