Imports System.Reflection
Imports HgLoggerPlus.uModbus
Imports HgLoggerPlus.uModbus_11301135_Sensors

''' <summary>
''' The 1130/1135 controllers over Modbus RTU (stubs/Sensors1130 on a socat pty; the test process
''' runs with the pty ioctl shim preloaded, see test.sh), the 2537's ancillary values over Modbus
''' TCP (stubs/Analyzer2537) and the merge lines of the 2537's own stream.
''' </summary>
<Collection("Program")>
Public Class ModbusTests

    ''' <summary>
    ''' xUnit hands the same fixture to every class in the Program collection and runs that
    ''' collection's tests one after another.
    ''' </summary>
    Private ReadOnly F As ProgramFixture

    Public Sub New(AFixture As ProgramFixture)
        F = AFixture
    End Sub

    <Fact>
    Public Sub FramesAndCrcMatchKnownModbusFrames()
        ' Through PDUToRTU, GetCrc covers every byte except the two zeroed CRC slots, and the CRC
        ' is appended low byte first.
        Assert.Equal(New Byte() {&H1, &H3, 0, 0, 0, &HA, &HC5, &HCD}, PDUToRTU(PDU(1, 3, 0, 10, Nothing)))
        Assert.Equal(New Byte() {&H11, &H6, 0, &H1, 0, &H3, &H9A, &H9B}, PDUToRTU(PDU(&H11, 6, 1, 1, {0, 3})))
        ' The PDU here is six bytes (unit, function, start, count), so the MBAP length bytes are 0
        ' and 6.
        Assert.Equal(New Byte() {0, &H1, 0, 0, 0, &H6, &H11, &H3, 0, &H6B, 0, &H3}, PDUToTCP(1, PDU(&H11, 3, &H6B, 3, Nothing)))
        ' A TCP read of three registers: 6 MBAP bytes, unit, function, count and 6 data bytes.
        Assert.Equal(15, ModbusResponseLength(3, 6, True) + 1)
        ' A write reply is 6 echoed bytes plus the 6 MBAP bytes, less 1 for the last index, giving
        ' 11. Adding 1 gives 12.
        Assert.Equal(12, ModbusResponseLength(6, 1, True) + 1)
        ' GetCrc ignores the frame's last two bytes, so trailing zeros give the same CRC as the
        ' full frame.
        Assert.Equal(New Byte() {&HC5, &HCD}, GetCrc({&H1, &H3, 0, 0, 0, &HA, 0, 0}))
    End Sub

    <Fact>
    Public Sub SensorPollFillsSensorsTheSFileAndTheSensorViewAndWritesATypedSetpoint()
        ' Two linked ptys let the program open COM91 while the stub serves the other end.
        Dim Socat As Process = Process.Start("socat", "pty,raw,echo=0,link=COM91 pty,raw,echo=0,link=SENSORS91")
        Dim Sensors As Process = Nothing
        Try
            ProgramFixture.WaitFor(Function() File.Exists("SENSORS91"))
            Sensors = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" SENSORS91 --pv 11=80.5 --pv 19=1.25 --pv 21=300",
                Path.Combine(ProgramFixture.Stubs, "Sensors1130", "bin", "Debug", "net48", "Sensors1130.exe"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim C As Connection = F.AddConnection("Sensors", ProgramFixture.FreePort())
            F.Ui(Sub()
                     C.ModBus_1130COMPort = "COM91"
                     C.Modbus_Has1135 = True
                 End Sub)
            ' The stub's three --pv values are expected back, in order, in the Denuder, SampleFlow
            ' and Particulate columns.
            ProgramFixture.WaitFor(Function() ProgramFixture.RowCount("Sensors", "Sensors") > 0)
            Assert.Equal({80.5, 1.25, 300.0}, {"Denuder", "SampleFlow", "Particulate"}.Select(Function(Col) CDbl(ProgramFixture.DataScalar("SELECT " & Col & " FROM Sensors WHERE Name=@Name", "Sensors"))))
            Assert.StartsWith(Now.ToString("yyyy-MM-dd"), File.ReadAllLines(Directory.GetFiles(C.DataPath, "S*").Single()).Last())
            Dim View As DataGridView = C.FForm.grdSensorView
            ' Cell (1,0) is the first sensor's Value column, which is filled only once
            ' SensorDataReceivedHandler has sized the view.
            ProgramFixture.WaitFor(Function() F.Ui(Function() View.RowCount = 8 AndAlso 80.5.Equals(View(1, 0).Value)))
            Assert.Equal(8, F.Ui(Function() View.RowCount))

            ' The denuder's setpoint 1, typed in the sensor view, is written and read back.
            F.Ui(Sub()
                     View.CurrentCell = View(2, 0)
                     View.BeginEdit(True)
                     ' EndEdit pushes the text through CellValuePushed, which sets Setpoint1 on
                     ' the denuder item.
                     View.EditingControl.Text = (150.5).ToString()
                     View.EndEdit()
                 End Sub)
            ProgramFixture.WaitFor(Function() ProgramFixture.DataScalar("SELECT COUNT(*) FROM Sensors WHERE Name=@Name AND DenuderSp1=150.5", "Sensors") > 0)
            Assert.Equal(150.5, C.FSensorDevice.DataValue("1130 Denuder temp sp. 1"))
            ' Once the setpoint is read back, no user value is expected to remain on the
            ' datapoint.
            Assert.True(Double.IsNaN(C.FSensorDevice.GetDatapoint("1130 Denuder temp sp. 1").FUserValue))
            F.Ui(Sub()
                     frmEditConnection.BeginEdit(C)
                     ' Abort deletes and closes the connection, removes it from the list and
                     ' disposes its window.
                     F.Main.ApplyConnectionEdit(DialogResult.Abort)
                 End Sub)
        Finally
            ' Sensors is still Nothing if waiting for the pty link failed.
            If Sensors IsNot Nothing Then Sensors.Kill()
            Socat.Kill()
            File.Delete("COM91")
            File.Delete("SENSORS91")
        End Try
    End Sub

    <Fact>
    Public Sub AnalyzerPollWritesAnAFileLine()
        Dim Port As Integer = ProgramFixture.FreePort()
        Using Analyzer As Process = ProgramFixture.StartAnalyzer(Port, 502, "--reg 40001=253 --reg 40008=451")
            Dim C As Connection = F.AddConnection("Ancillary", Port)
            ProgramFixture.WaitFor(Function() Directory.Exists(C.DataPath) AndAlso Directory.GetFiles(C.DataPath, "A*").Length > 0 AndAlso
                                       File.ReadAllLines(Directory.GetFiles(C.DataPath, "A*").Single()).Length > 1)
            Analyzer.Kill()
            Dim Lines As String() = File.ReadAllLines(Directory.GetFiles(C.DataPath, "A*").Single())
            Assert.StartsWith("Time,Internal temperature,", Lines(0))
            ' With the divisor of 10 and F2, register 253 gives 25.30 and 451 gives 45.10. The six
            ' unset registers read as 0.00.
            Assert.EndsWith(",25.30,0.00,0.00,0.00,0.00,0.00,0.00,45.10", Lines(1))
        End Using
    End Sub

    <Fact>
    Public Sub MergeLineReachesSensorsTheSFileAndTheSensorView()
        Dim C As Connection = F.AddConnection("Merge", ProgramFixture.FreePort())
        ' ProcessReceivedData is private, so reflection feeds it a merge line as if it had been
        ' received.
        Dim Receive As MethodInfo = GetType(Connection).GetMethod("ProcessReceivedData", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(String)}, Nothing)
        Receive.Invoke(C, {"@1130,2026-12-15 12:00:00,1130,150,80.5,160,1,2,3,4,5,6,7,8,9,1.25,20,300,21,22,23,24,25,26,27"})
        ProgramFixture.WaitFor(Function() ProgramFixture.RowCount("Sensors", "Merge") > 0)
        Assert.Equal({80.5, 150.0, 300.0}, {"Denuder", "DenuderSp1", "Particulate"}.Select(Function(Col) CDbl(ProgramFixture.DataScalar("SELECT " & Col & " FROM Sensors WHERE Name=@Name", "Merge"))))
        ' The 19-character timestamp plus ",80.50" (6), ",150.00" (7) and ",160.00" (7) gives 39
        ' characters.
        Assert.Equal("2026-12-15 12:00:00,80.50,150.00,160.00", File.ReadAllLines(Directory.GetFiles(C.DataPath, "S*").Single()).Last().Substring(0, 39))
        Assert.Equal(80.5, F.Ui(Function() C.FForm.grdSensorView(1, 0).Value))
    End Sub
End Class
