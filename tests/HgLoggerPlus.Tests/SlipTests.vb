''' <summary>
''' Faults mended in the first commit's code.
''' </summary>
<Collection("Program")>
Public Class SlipTests

    Private ReadOnly F As ProgramFixture

    Public Sub New(AFixture As ProgramFixture)
        F = AFixture
    End Sub

    <Fact>
    Public Sub RefusedTcpConnectReportsNoSuccess()
        ' Nothing listens on a port FreePort has just released, so the connect is refused.
        Dim Master As New Servers.TCPMaster("127.0.0.1", CUShort(ProgramFixture.FreePort()))
        Dim Reported As Boolean = False
        AddHandler Master.OnConnectSuccessful, Sub(Sender, E) Reported = True
        Master.Reconnect()
        ' A second gives the reconnect time to fail before the flag is read.
        Thread.Sleep(1000)
        Assert.False(Reported)
    End Sub

    <Fact>
    Public Sub NewTcpConnectionAfterAnEditStartsFromItsOwnValues()
        Dim Edited As Connection = F.AddConnection("Edited TCP", ProgramFixture.FreePort())
        Dim ProxyName As String = F.Ui(Function()
                                           frmEditConnection.BeginEdit(Edited)
                                           ' False asks for a TCP connection; the proxy's name
                                           ' must not carry over from the edit just begun.
                                           frmEditConnection.BeginEdit(Nothing, False)
                                           Return frmEditConnection.ProxyTCPConnection.Name
                                       End Function)
        ' A new connection is named "Connection n".
        Assert.StartsWith("Connection ", ProxyName)
    End Sub

    <Fact>
    Public Sub SavedLinesKeepTheirQuotesAndMeasurementsTheConnectionsLabel()
        Dim C As Connection = F.AddConnection("Quotes", ProgramFixture.FreePort())
        F.Ui(Sub()
                 ' The apostrophes in the description and in the note must reach the database
                 ' intact; the sample's last line makes the measurement row read back below.
                 C.Description = "Site 'A'"
                 C.SaveTransmissionLine("Operator's note", Now, Now, Nothing, False)
                 C.SaveTransmissionLine(File.ReadAllLines(Path.Combine(ProgramFixture.Stubs, "Analyzer2537", "sample.txt")).Last(), Now, Now, Nothing, False)
             End Sub)
        ' The doubled quote is SQL's escape for one apostrophe inside the literal.
        Assert.Equal(1, ProgramFixture.DataScalar("SELECT COUNT(*) FROM Readings WHERE Name=@Name AND TransmissionLine='Operator''s note'", "Quotes"))
        Assert.Equal("Site 'A'", ProgramFixture.DataScalar("SELECT Label FROM Measurements WHERE Name=@Name", "Quotes"))
    End Sub

    <Fact>
    Public Sub MeasurementsKeepTheirReceiveTimeInUniversalTime()
        Dim C As Connection = F.AddConnection("Zone", ProgramFixture.FreePort())
        Dim Zone As String = Environment.GetEnvironmentVariable("TZ")
        ' Two hours east of UTC, with no summer time.
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT-2")
        ' Without clearing the cache, TimeZoneInfo.Local would keep the old zone; clearing it
        ' again in Finally restores the process's own zone.
        TimeZoneInfo.ClearCachedData()
        Try
            F.Ui(Sub() C.SaveTransmissionLine(File.ReadAllLines(Path.Combine(ProgramFixture.Stubs, "Analyzer2537", "sample.txt")).Last(), Now, Now, Nothing, False))
        Finally
            Environment.SetEnvironmentVariable("TZ", Zone)
            TimeZoneInfo.ClearCachedData()
        End Try
        ' Two hours is 72,000,000,000 ticks, the expected gap between the local and UTC receive
        ' times, both stored as ticks.
        Assert.Equal(TimeSpan.FromHours(2).Ticks, CLng(ProgramFixture.DataScalar("SELECT InstrumentRxTimeLocal - InstrumentRxTimeUTC FROM Measurements WHERE Name=@Name", "Zone")))
    End Sub

    <Fact>
    Public Sub Remove1135RemovesThe1135SensorItems()
        Dim Device As New uModbus_11301135_Sensors.SensorDevice(Nothing)
        Device.Add1135()
        Assert.Equal(8, Device.CreateASensorItemListOfSensorView().Count)
        ' Removing it leaves five sensors and five view items, so the 1135 accounts for three of
        ' the eight.
        Device.Remove1135()
        Assert.Equal(5, Device.SensorList.Count)
        Assert.Equal(5, Device.CreateASensorItemListOfSensorView().Count)
    End Sub

    <Fact>
    Public Sub AFailedNetworkAdapterQueryGivesNothing()
        ' WMI throws here, as on any machine where its query fails.
        Assert.Null(Servers.GetNetadapter(False))
        ' Both argument values must give Nothing when the query fails.
        Assert.Null(Servers.GetNetadapter(True))
    End Sub

    <Fact>
    Public Sub A1130PortThatCannotOpenShowsAsTheConnectionsFault()
        Dim C As New SerialConnection() With {.FCOMPort1130 = "COM99"}
        ' The device is attached so OpenDevice has a 1130 device to open on the unopenable COM99.
        C.FSensorDevice = New uModbus_11301135_Sensors.SensorDevice(C)
        Dim Before As String = C.GetImageKey()
        C.OpenDevice()
        ' The image key moves from Ok to Warning once the port fails to open.
        Assert.Equal({"Ok", "Warning"}, {Before, C.GetImageKey()})
    End Sub
End Class
