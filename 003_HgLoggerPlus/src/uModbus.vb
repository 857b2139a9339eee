Imports WelmeTia.Modbus
Imports WelmeTia.Modbus.Utilities_Modbus

''' <summary>
''' Modbus base shared by the RTU master (uModbusSerial) and the TCP master (uModbusTCP): frames,
''' CRC, the master's read and write calls, and the 2537 ancillary device.
''' </summary>
Public Module uModbus

    ''' <summary>
    ''' Modbus exception codes 1 to 11 are cast straight to this type, so its own values start
    ''' above them.
    ''' </summary>
    Public Enum CommResult As Integer
        Ok = 0
        Timeout = 100
        NotConnected = 101
        ConnectionLost = 102
        PortTimeout = 103
        CRC = 104
    End Enum

    Public Enum PollIntervals
        Quick
        Slow
    End Enum

    Public Function IsInvalidModbusAddress(AnAddress As UShort) As Boolean
        Return AnAddress = InvalidModbusAddress
    End Function

    ''' <summary>
    ''' Slave ID, function, start address and then the count (reads), the value bytes (single
    ''' writes) or the count, byte count and value bytes (multiple writes), all big-endian.
    ''' </summary>
    Public Function PDU(SlaveID As Byte, Func As Byte, Start As UShort, Count As UShort, Values() As Byte) As Byte()
        Dim Res As New List(Of Byte) From {SlaveID, Func, CByte(Start >> 8), CByte(Start And &HFF)}
        Select Case Func
            Case FunctionCode.WriteSingleCoil, FunctionCode.WriteSingleRegister
                Res.AddRange(Values)
            Case FunctionCode.WriteMultipleCoils, FunctionCode.WriteMultipleRegisters
                Res.AddRange({CByte(Count >> 8), CByte(Count And &HFF), CByte(Values.Length)})
                Res.AddRange(Values)
            Case Else
                Res.AddRange({CByte(Count >> 8), CByte(Count And &HFF)})
        End Select
        Return Res.ToArray()
    End Function

    ''' <summary>
    ''' CRC-16/Modbus of all bytes but the last two, low byte first.
    ''' </summary>
    Public Function GetCrc(AFrame() As Byte) As Byte()
        Dim Crc As Integer = &HFFFF
        For i As Integer = 0 To AFrame.Length - 3
            Crc = Crc Xor AFrame(i)
            For b As Integer = 1 To 8
                Crc = If((Crc And 1) <> 0, (Crc >> 1) Xor &HA001, Crc >> 1)
            Next
        Next
        Return {CByte(Crc And &HFF), CByte(Crc >> 8)}
    End Function

    Public Function PDUToRTU(APDU() As Byte) As Byte()
        Dim Frame(APDU.Length + 1) As Byte
        APDU.CopyTo(Frame, 0)
        GetCrc(Frame).CopyTo(Frame, APDU.Length)
        Return Frame
    End Function

    ''' <summary>
    ''' MBAP header (transaction ID, protocol 0, length) before the PDU, whose first byte is the
    ''' unit ID; a reply's function code is then at byte 7.
    ''' </summary>
    Public Function PDUToTCP(TransID As UShort, APDU() As Byte) As Byte()
        Dim Frame(APDU.Length + 5) As Byte
        Frame(0) = CByte(TransID >> 8)
        Frame(1) = CByte(TransID And &HFF)
        Frame(4) = CByte(APDU.Length >> 8)
        Frame(5) = CByte(APDU.Length And &HFF)
        APDU.CopyTo(Frame, 6)
        Return Frame
    End Function

    ''' <summary>
    ''' Index of the last byte of a normal reply: reads carry a byte count and ByteLen data bytes,
    ''' writes echo six bytes. TCP adds the 6-byte MBAP header, RTU the 2-byte CRC.
    ''' </summary>
    Public Function ModbusResponseLength(Func As Byte, ByteLen As UShort, IsTCP As Boolean) As Integer
        Dim Len As Integer = If(Func < 5, 3 + ByteLen, 6)
        Return Len + If(IsTCP, 6, 2) - 1
    End Function

    Public MustInherit Class ModbusMaster

        Public Enum Reply
            OK
            Failed
        End Enum

        Public FOwner As uModbus_11301135_Sensors.HardwareDevice
        Public FComm As CommResult = CommResult.NotConnected

        Public Sub New(AnOwner As uModbus_11301135_Sensors.HardwareDevice)
            FOwner = AnOwner
        End Sub

        Public MustOverride Property Port As String

        Public Overridable Function IsConnected() As Boolean
            Return False
        End Function

        Public Overridable Sub Open()
        End Sub

        Public Overridable Sub Reopen()
            Close()
            Open()
        End Sub

        Public Overridable Sub Close()
        End Sub

        Protected MustOverride Function Send(SlaveID As Byte, Func As Byte, Start As UShort, Count As UShort, ByteLen As UShort, ByRef Values() As Byte) As CommResult

        ''' <summary>
        ''' AnAddress is 40001-based; the words come back big-endian.
        ''' </summary>
        Public Function ReadHoldingRegisters(ASlaveID As Integer, AnAddress As Integer, ACount As Integer, ByRef AValues() As UShort) As Reply
            Dim Data() As Byte = Nothing
            FComm = Send(CByte(ASlaveID), FunctionCode.ReadHoldingRegisters, CUShort(AnAddress - DefaultAddressOffset.HoldingRegister), CUShort(ACount), CUShort(2 * ACount), Data)
            If FComm <> CommResult.Ok OrElse Data Is Nothing Then Return Reply.Failed
            AValues = BytesToUShorts(Data)
            Return Reply.OK
        End Function

        Public Function WriteSingleRegister(ASlaveID As Integer, AnAddress As Integer, AValue As UShort) As Reply
            Dim Data() As Byte = {CByte(AValue >> 8), CByte(AValue And &HFF)}
            FComm = Send(CByte(ASlaveID), FunctionCode.WriteSingleRegister, CUShort(AnAddress - DefaultAddressOffset.HoldingRegister), 1, 1, Data)
            Return If(FComm = CommResult.Ok, Reply.OK, Reply.Failed)
        End Function
    End Class

    ''' <summary>
    ''' The 2537's ancillary values over Modbus TCP, kept in the connection's Analyzer file.
    ''' </summary>
    Public Class AnalyzerDevice
        Inherits uModbus_11301135_Sensors.HardwareDevice

        Public SensorFile As IO.FileStream = Nothing

        Public Sub New(AConnection As uConnections.TCPConnection)
            MyBase.New(AConnection)
            FMaster = New uModbusTCP.ModbusTCPMaster(Me)

            ' The analyser's ancillary holding registers (unit 1), in the order of the Analyzer
            ' file's header; temperatures and powers are stored *10.
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40001, "Internal temperature", False, 10))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40002, "Perm source temperature", False, 10))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40003, "Heater A power", False, 10))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40004, "Heater B power", False, 10))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40005, "Lamp DOut", False, 1))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40006, "Lamp current", False, 10))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40007, "Lamp voltage", False, 10))
            Datapoints.Add(New uModbus_11301135_Sensors.Datapoint(1, 40008, "Lamp temperature", False, 10))
        End Sub

        ''' <summary>
        ''' A slow poll reads the eight values and, when the connection saves ancillary data and
        ''' one read succeeded, adds a line "Time,8 values" to the Analyzer file.
        ''' </summary>
        Public Overrides Sub Poll(AnInterval As PollIntervals)
            If AnInterval = PollIntervals.Quick Then Exit Sub
            Dim AReadValue() As UShort = Nothing
            Dim Received As Boolean = False
            For Each dtp As uModbus_11301135_Sensors.Datapoint In Datapoints
                If FMaster.ReadHoldingRegisters(dtp.FSlaveID, dtp.FAddress, 1, AReadValue) = ModbusMaster.Reply.OK Then
                    FLastRx = Date.Now
                    dtp.LastRxTime = Date.Now
                    dtp.FInternalValue = AReadValue(0)
                    Received = True
                End If
            Next
            If Not (Received AndAlso CType(FConnection, uConnections.TCPConnection).SaveAncillaryData) Then Exit Sub
            Dim CurrentTime As Date = Date.Now
            Dim Line As String = CurrentTime.ToString("yyyy-MM-dd HH:mm:ss") & "," & String.Join(",",
                Datapoints.Select(Function(dtp) CurrentDataValue(dtp.Name).ToString("F2", WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())))
            FileStreamWriteASCIILine(FConnection.ExportFile(uConnections.HgLoggerFileType.Analyzer, CurrentTime), Line, True)
        End Sub
    End Class

    Public Const SlowPollSeconds As Integer = 5
    Private PollThread As Threading.Thread
    Private PollStop As Boolean

    ''' <summary>
    ''' Starts the background poll of every connection's Modbus devices: reads block up to 500 ms
    ''' and a save waits on the UI thread, so they run on their own thread.
    ''' </summary>
    Public Sub StartPolling()
        PollStop = False
        PollThread = New Threading.Thread(AddressOf PollLoop) With {.IsBackground = True, .Name = "Modbus poll"}
        PollThread.Start()
    End Sub

    Public Sub StopPolling()
        PollStop = True
        ' A save that waits on the closing UI thread cannot finish, so the wait is short.
        If PollThread IsNot Nothing Then PollThread.Join(1000)
    End Sub

    ''' <summary>
    ''' Quick polls, and every SlowPollSeconds a slow poll that reads and saves; a device whose
    ''' master is not connected is opened again on the slow poll instead.
    ''' </summary>
    Private Sub PollLoop()
        Dim NextSlow As Date = Date.MinValue
        While Not PollStop
            Dim Interval As PollIntervals = If(Date.Now >= NextSlow, PollIntervals.Slow, PollIntervals.Quick)
            If Interval = PollIntervals.Slow Then NextSlow = Date.Now.AddSeconds(SlowPollSeconds)
            For Each C As uConnections.Connection In uConnections.Connections.ToArray()
                Dim T As uConnections.TCPConnection = TryCast(C, uConnections.TCPConnection)
                For Each Device As uModbus_11301135_Sensors.HardwareDevice In {C.FSensorDevice, If(T Is Nothing, Nothing, T.FAnalyzerDevice)}
                    If Device Is Nothing OrElse PollStop Then Continue For
                    Try
                        If Device.FMaster.IsConnected() Then
                            Device.Poll(Interval)
                        ElseIf Interval = PollIntervals.Slow AndAlso Device.CanBeActive() Then
                            Device.FMaster.Reopen()
                        End If
                    Catch ex As Exception
                        Trace("uModbus.PollLoop " & ex.Message)
                    End Try
                Next
            Next
            Threading.Thread.Sleep(100)
        End While
    End Sub
End Module
