Imports System.Reflection

''' <summary>
''' The program's jobs, each through its own classes as the main window joins them.
''' </summary>
<Collection("Program")>
Public Class ProgramTests

    Private ReadOnly F As ProgramFixture
    Private ReadOnly SampleLines As String() = File.ReadAllLines(Path.Combine(ProgramFixture.Stubs, "Analyzer2537", "sample.txt"))

    Public Sub New(AFixture As ProgramFixture)
        F = AFixture
    End Sub

    <Fact>
    Public Sub StartOnAnEmptyFolderCreatesBothDatabasesAndTheSeededPresets()
        ' The config file sits in nested program folders under Home because the fixture points
        ' XDG_CONFIG_HOME there.
        Assert.True(File.Exists(Path.Combine(F.Home, "Syrelor Instruments", "HgLoggerPlus", "1", "HgLoggerPlus.config")))
        Assert.True(File.Exists(DataPath))
        Assert.Equal({"Sample Measurements", "Stability", "Transmission lines"},
                     F.Ui(Function() Db.LoadPresets(PresetMode.Mode2537).Select(Function(P) P.Name).OrderBy(Function(N) N).ToArray()))
        Assert.Equal(6, F.Ui(Function() Db.ChartPresetNames().Length))
    End Sub

    <Fact>
    Public Sub TcpConnectionIsSavedAndLoadedAgain()
        Dim Port As Integer = ProgramFixture.FreePort()
        Dim Saved As TCPConnection = F.AddConnection("Saved TCP", Port)
        Dim Loaded As TCPConnection = F.Ui(Function()
                                               ' The TCP connection is stored in the
                                               ' SerialConnections table too, and is found by its
                                               ' name.
                                               Dim Reader = Db.QueryConfigWhere(Nothing, "SELECT * FROM SerialConnections", {"Name="}, "Saved TCP")
                                               Reader.Read()
                                               Dim C As Connection = MainForm.LoadConnection(Reader)
                                               Db.CleanupReader(Reader, True)
                                               ' Only the loaded copy's fields are compared, so it
                                               ' is closed at once.
                                               C.Close()
                                               Return C
                                           End Function)
        Assert.Equal({"127.0.0.1", Port.ToString(), Saved.DataPath}, {Loaded.AnalyzerIPAddress, Loaded.TCPPort.ToString(), Loaded.DataPath})
    End Sub

    <Fact>
    Public Sub StandInLinesReachTheWindowDataFileReadingsAndMeasurements()
        Dim Port As Integer = ProgramFixture.FreePort()
        Using Analyzer As Process = ProgramFixture.StartAnalyzer(Port)
            Dim C As Connection = F.AddConnection("Stand-in", Port)
            ProgramFixture.WaitFor(Function() ProgramFixture.RowCount("Measurements", "Stand-in") = 6)
            Analyzer.Kill()
            AssertLogged(C)
        End Using
    End Sub

    <Fact>
    Public Sub RenamedConnectionKeepsOneRowAndADeletedOneLeaves()
        Dim C As Connection = F.AddConnection("Before", ProgramFixture.FreePort())
        F.Ui(Sub()
                 frmEditConnection.BeginEdit(C)
                 frmEditConnection.ProxyTCPConnection.Name = "After"
                 F.Main.ApplyConnectionEdit(DialogResult.OK)
             End Sub)
        ' group_concat over the config rows named Before or After: one name back means one row,
        ' and no rows gives DBNull.
        Dim Rows As Func(Of Object) = Function() ProgramFixture.DataScalar("SELECT group_concat(Name) FROM SerialConnections WHERE Name IN ('Before', @Name)", "After", ConfigPath)
        Assert.Equal("After", Rows())
        F.Ui(Sub()
                 frmEditConnection.BeginEdit(C)
                 ' Abort on an existing connection removes it from both the config table and the
                 ' program's connection list.
                 F.Main.ApplyConnectionEdit(DialogResult.Abort)
             End Sub)
        Assert.Equal(DBNull.Value, Rows())
        Assert.DoesNotContain(C, Connections)
    End Sub

    ''' <summary>
    ''' Mono never raises DataReceived: the lines go to the serial connection's own line handling.
    ''' </summary>
    <Fact>
    Public Sub SerialLinesReachTheWindowDataFileReadingsAndMeasurements()
        Dim C As Connection = F.AddConnection("Serial")
        Dim Receive As MethodInfo = GetType(Connection).GetMethod("ProcessReceivedData", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(String)}, Nothing)
        ' Each sample line is handed to the private handler in order, as a serial port would
        ' deliver it.
        For Each Line As String In SampleLines
            Receive.Invoke(C, {Line})
        Next
        ProgramFixture.WaitFor(Function() ProgramFixture.RowCount("Measurements", "Serial") = 6)
        AssertLogged(C)
    End Sub

    Private Sub AssertLogged(C As Connection)
        ' The grid is read on the window's thread and polled until it holds one row per sample
        ' line.
        ProgramFixture.WaitFor(Function() F.Ui(Function() C.FForm.grdConnection2537.RowCount) = SampleLines.Length)
        Assert.Equal(SampleLines.Length, F.Ui(Function() C.FForm.grdConnection2537.RowCount))
        Assert.Equal(SampleLines.Length, ProgramFixture.RowCount("Readings", C.Name))
        Assert.Equal(6, ProgramFixture.RowCount("Measurements", C.Name))
        ' Single requires exactly one file in the connection's data folder, and its lines must
        ' match the sample in order.
        Assert.Equal(SampleLines, File.ReadAllLines(Directory.GetFiles(C.DataPath).Single()))
    End Sub
End Class
