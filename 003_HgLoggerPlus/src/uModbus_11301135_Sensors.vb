' Maps database columns to named Modbus datapoints and polls a serial Modbus network of
' temperature controllers and a flow sensor. Each reading is logged to two export files and a
' SQLite "Sensors" table, and the sensor view of the owning connection form is updated.
' HardwareDevice keeps the Datapoint list and the master. SensorDevice fills that list with the
' 1130 controllers, and with the 1135 controllers when asked. It wraps each value and its two
' setpoints in a SensorItem. Poll first writes pending setpoints, then reads every register, then
' calls SaveData. SaveDataComPluginMergeOutput feeds externally supplied values through the same
' save path.
Option Compare Text

Imports System.Data.SQLite
Imports WelmeTia.Utilities

Public Module uModbus_11301135_Sensors

    ''' <summary>
    ''' Option Compare Text makes these Case matches case-insensitive, so "denuder" also returns
    ''' "1130 Denuder temp". The case labels are the column names that AddDataToDB writes. Any other
    ''' field, including "ID", "Name" or "IDMeasurement", returns an empty string, which
    ''' GetDatapoint will not match.
    ''' </summary>
    Public Function FieldToDatapoint(AField As String) As String
        'Convert DBase field names to sensor datapoint names
        Select Case AField
            Case "Denuder" : Return "1130 Denuder temp"
            Case "DenuderSp1" : Return "1130 Denuder temp sp. 1"
            Case "DenuderSp2" : Return "1130 Denuder temp sp. 2"
            Case "SampleLine" : Return "1130 Sample line temp"
            Case "SampleLineSp1" : Return "1130 Sample line temp sp. 1"
            Case "SampleLineSp2" : Return "1130 Sample line temp sp. 2"
            Case "ExternalHeater" : Return "1130 External heater temp"
            Case "ExternalHeaterSp1" : Return "1130 External heater temp sp. 1"
            Case "ExternalHeaterSp2" : Return "1130 External heater temp sp. 2"
            Case "Case1130" : Return "1130 Case temp"
            Case "Case1130Sp1" : Return "1130 Case temp sp. 1"
            Case "Case1130Sp2" : Return "1130 Case temp sp. 2"
            Case "SampleFlow" : Return "1130 Sample flow"

            Case "Particulate" : Return "1135 Particulate temp"
            Case "ParticulateSp1" : Return "1135 Particulate temp sp. 1"
            Case "ParticulateSp2" : Return "1135 Particulate temp sp. 2"
            Case "Pyrolizer" : Return "1135 Pyrolizer temp"
            Case "PyrolizerSp1" : Return "1135 Pyrolizer temp sp. 1"
            Case "PyrolizerSp2" : Return "1135 Pyrolizer temp sp. 2"
            Case "Case1135" : Return "1135 Case temp"
            Case "Case1135Sp1" : Return "1135 Case temp sp. 1"
            Case "Case1135Sp2" : Return "1135 Case temp sp. 2"

            Case Else : Return ""

        End Select 'select Field
    End Function 'FieldToDatapoint


    Public Class Datapoint
        ''' <summary>
        ''' Slave ID and register address stay -1 until the constructor sets them. Every instance in
        ''' this module gets real values from its constructor.
        ''' </summary>
        Public FSlaveID As Integer = -1
        Public FAddress As Integer = -1
        ''' <summary>
        ''' NaN until the first successful register read in Poll or a call to UpdateDatapoints.
        ''' DataValue and the sensor items therefore report NaN for a datapoint that has never been
        ''' received.
        ''' </summary>
        Public FInternalValue As Double = Double.NaN
        ''' <summary>
        ''' The user value: the internal (register) value divided by Factor.
        ''' </summary>
        Public ReadOnly Property FValue As Double
            Get
                ' A register value of 235 with a Factor of 10 gives 23.5. With the initial NaN,
                ' the result stays NaN.
                Return FInternalValue / Factor
            End Get
        End Property
        ''' <summary>
        ''' Pending write in user units. NaN means nothing is queued. Poll multiplies a non-NaN
        ''' value by Factor, writes it to the controller, and then resets it to NaN, so each queued
        ''' value is sent once.
        ''' </summary>
        Public FUserValue As Double = Double.NaN
        Public Factor As Double = 1.0 'This is the factor between the User value and Internal value
        ''' <summary>
        ''' Only the setpoint datapoints are created with True. Poll writes FUserValue only for
        ''' these.
        ''' </summary>
        Public ReadWrite As Boolean = False
        Public Name As String = ""
        ''' <summary>
        ''' Left at Date's default until a read succeeds. CurrentDataValue then finds it far older
        ''' than 15 seconds and returns NaN.
        ''' </summary>
        Public LastRxTime As Date

        Public Sub New(ASlaveID As Integer, AnAddress As Integer, AName As String, AReadWrite As Boolean, AFactor As Double)
            FSlaveID = ASlaveID
            FAddress = AnAddress
            Name = AName
            ReadWrite = AReadWrite
            Factor = AFactor
        End Sub
    End Class 'Datapoint

    ''' <summary>
    ''' Groups one measured datapoint with up to two setpoint datapoints. It caches their user
    ''' values so that UpdateFromDataPoint can tell whether anything changed since the last refresh.
    ''' </summary>
    Public Class SensorItem
        Public FName As String
        Public FPV As Double
        Public FSP1 As Double
        Public FSP2 As Double
        Public FRx As Date
        Public FPVDtp As Datapoint
        Public FSPDtp1 As Datapoint
        Public FSPDtp2 As Datapoint

        Public ReadOnly Property Name As String
            Get
                Return FName
            End Get
        End Property

        Public ReadOnly Property Value As Double
            Get
                Return FPV
            End Get
        End Property

        Public Property Setpoint1 As Double
            Set(value As Double)
                FSP1 = value
                ' The setpoint is only queued on the datapoint. Poll writes it on its next slow
                ' cycle. Until then the next UpdateFromDataPoint replaces FSP1 with whatever the
                ' controller still reports.
                If FSPDtp1 IsNot Nothing Then FSPDtp1.FUserValue = value
            End Set
            Get
                Return FSP1
            End Get
        End Property

        Public Property Setpoint2 As Double
            Set(value As Double)
                FSP2 = value
                ' Same queuing as Setpoint1. A Nothing datapoint, as on the flow item, stores the
                ' value locally only.
                If FSPDtp2 IsNot Nothing Then FSPDtp2.FUserValue = value
            End Set
            Get
                Return FSP2
            End Get
        End Property

        Public ReadOnly Property LastTransmission As Date
            Get
                Return FRx
            End Get
        End Property

        ''' <summary>
        ''' dtpPV must not be Nothing, because its Name and LastRxTime are read here and in
        ''' UpdateFromDataPoint. The setpoint datapoints may be Nothing.
        ''' </summary>
        Public Sub New(dtpPV As Datapoint, dtpSP1 As Datapoint, dtpSP2 As Datapoint)
            FPVDtp = dtpPV
            FSPDtp1 = dtpSP1
            FSPDtp2 = dtpSP2
            FName = dtpPV.Name
            ' The unit suffix becomes part of the item name. GetSensorItem(String) and Remove1135
            ' must therefore pass "1135 Case temp C°", not the bare datapoint name.
            If FName.EndsWith("flow", StringComparison.OrdinalIgnoreCase) Then
                FName += " sL/min"
            Else
                FName += " C°"
            End If 'if
            ' Cached values start at 0, so this first refresh copies the current datapoint values,
            ' which is NaN before any read.
            Call UpdateFromDataPoint()
        End Sub 'New

        ''' <summary>
        ''' UpdateFromDataPoint
        ''' </summary>
        ''' <returns>Return true if at least one value changed compare to last</returns>
        Public Function UpdateFromDataPoint() As Boolean

            ' Double.Equals treats NaN as equal to NaN. A sensor that keeps reporting nothing
            ' therefore does not count as changed on every call.
            Dim Result As Boolean = False
            ' The receive time is copied even when no value changed.
            FRx = FPVDtp.LastRxTime
            If FPV.Equals(FPVDtp.FValue) = False Then
                FPV = FPVDtp.FValue
                Result = True
            End If 'if
            If FSPDtp1 IsNot Nothing Then
                If FSP1.Equals(FSPDtp1.FValue) = False Then
                    FSP1 = FSPDtp1.FValue
                    Result = True
                End If 'if
            End If 'if
            If FSPDtp2 IsNot Nothing Then
                If FSP2.Equals(FSPDtp2.FValue) = False Then
                    FSP2 = FSPDtp2.FValue
                    Result = True
                End If 'if
            End If 'if
            Return Result
        End Function 'UpdateFromDataPoint

    End Class 'SensorItem


    ''' <summary>
    ''' Base for a polled Modbus device. It owns the datapoint list and the master, and ties both to
    ''' the connection's enabled and paused state. Subclasses set FMaster and override Poll.
    ''' </summary>
    Public Class HardwareDevice
        Public Datapoints As New List(Of Datapoint)
        Public FMaster As uModbus.ModbusMaster
        Public FConnection As uConnections.Connection
        ''' <summary>
        ''' Updated on every successful register read in Poll, and by UpdateDatapoints for values
        ''' supplied from outside.
        ''' </summary>
        Public FLastRx As Date
        ''' <summary>
        ''' Set while the master's port cannot be opened; the connection shows it as a fault.
        ''' </summary>
        Public FFailed As Boolean

        Public Sub New(AConnection As uConnections.Connection)
            FConnection = AConnection
        End Sub 'new

        ''' <summary>
        ''' Linear, case-insensitive search. If two datapoints shared a name, the first in list
        ''' order would win.
        ''' </summary>
        Public Function GetDatapoint(AName As String) As Datapoint
            For Each dtp As Datapoint In Datapoints
                If dtp.Name.Equals(AName, StringComparison.OrdinalIgnoreCase) Then Return dtp
            Next dtp
            Return Nothing
        End Function

        Public Function DatapointExists(AName As String) As Boolean
            Return GetDatapoint(AName) IsNot Nothing
        End Function 'DatapointExists

        Public Sub RemoveDatapoint(AName As String)
            Dim dtp = GetDatapoint(AName)
            If dtp IsNot Nothing Then
                Datapoints.Remove(dtp)
            End If
        End Sub 'RemoveDatapoint

        Public Function DataValue(AName As String) As Double
            Dim dtp = GetDatapoint(AName)
            ' An unknown name gives NaN, not an exception, so callers can ask for 1135 values even
            ' when those datapoints were never added.
            If dtp Is Nothing Then Return Double.NaN
            Return dtp.FValue
        End Function 'Datavalue

        ''' <summary>
        ''' CurrentDataValue: datavalue is only current if received in last 15 seconds
        ''' </summary>
        Public Function CurrentDataValue(AName As String) As Double
            Dim dtp = GetDatapoint(AName)
            ' A value read 16 seconds ago returns NaN, just like a missing datapoint. This is how
            ' lost replies show up as NaN in the saved line instead of as the last known value.
            If dtp Is Nothing OrElse Now.Subtract(dtp.LastRxTime).TotalSeconds > 15 Then Return Double.NaN
            Return dtp.FValue
        End Function 'CurrentDataValue

        Public Overridable Sub Close()
            ' FMaster is only set by subclasses, so calling this on a bare HardwareDevice would
            ' throw.
            FMaster.Close()
        End Sub

        Public Function CanBeActive() As Boolean
            ' Both conditions are needed: a disabled connection or a paused one keeps the port
            ' closed.
            Return FConnection.Enabled AndAlso FConnection.Paused = False
        End Function

        Public Overridable Sub Open()
            ' Returns silently, so a caller cannot tell from this method whether the port was
            ' opened.
            If CanBeActive() = False Then Exit Sub
            FMaster.Open()
        End Sub

        ''' <summary>
        ''' Does nothing in the base class. SensorDevice supplies the actual polling.
        ''' </summary>
        Public Overridable Sub Poll(AnInterval As uModbus.PollIntervals)
        End Sub 'Poll

        Public Function OwnerForm() As ConnectionForm
            Return FConnection.FForm
        End Function 'OwnerForm
        Public Sub SetFail()
            FFailed = True
        End Sub

        Public Sub ClearFail()
            FFailed = False
        End Sub

        ''' <summary>
        ''' These delegates give Control.Invoke and BeginInvoke typed targets when polling code
        ''' hands data to form methods.
        ''' </summary>
        Public Delegate Sub Modbus2537DataReceived(Sender As uConnections.TCPConnection)
        Public Delegate Sub ModbusDataReceived(Sender As uConnections.Connection, sensorDevice As SensorDevice)
        Public Delegate Sub UpdateDataInChart(ATime As Date, IsAnalyzerData As Boolean)
        Public Delegate Sub UpdateDataInGrid(AGrid As DataGridView)
        Public Delegate Sub UpdateSensorView(i As Integer, Changed As Boolean)

    End Class 'HardwareDevice

    ''' <summary>
    ''' Serial Modbus device holding the 1130 controllers and the flow sensor, plus the optional
    ''' 1135 controllers. SensorList is the list the owning form's sensor view is refreshed from by
    ''' index.
    ''' </summary>
    Public Class SensorDevice
        Inherits HardwareDevice
        Public FPort As String = ""
        ''' <summary>
        ''' Default baud rate. The shown code never changes it.
        ''' </summary>
        Public FBaudRate As Integer = 19200
        Public SensorList As New List(Of SensorItem)
        'File we use to do external saving
        Public SensorFile As IO.FileStream = Nothing
        'File we use to do internal saving
        Public InternalSensorFile As IO.FileStream = Nothing

        Public Sub New(AConnection As uConnections.Connection)
            MyBase.New(AConnection)
            ' The serial master receives this device. Its port is taken from FPort, which Open
            ' fills from the connection.
            FMaster = New uModbusSerial.ModbusMasterSerial(Me)

            'Temperatures are stored *10, flow is stored *1000
            Datapoints.Add(New Datapoint(11, 40029, "1130 Denuder temp", False, HgLoggerPlusUtilities.Constants.DenuderTemp1130ModbusFactor)) 'Use this to display temp
            ' Each controller exposes its value at 40029 and setpoints at 40128 and 40130. Only
            ' the setpoints are writable, with a factor of 10, so a user setpoint of 60.0 is
            ' written as register value 600.
            Datapoints.Add(New Datapoint(11, 40128, "1130 Denuder temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(11, 40130, "1130 Denuder temp sp. 2", True, 10))


            ' Slave IDs 11 to 14 and 19 tell the 1130 controllers apart, because all of them share
            ' the same register addresses.
            Datapoints.Add(New Datapoint(12, 40029, "1130 Sample line temp", False, HgLoggerPlusUtilities.Constants.SampleLineTemp1130ModbusFactor))
            Datapoints.Add(New Datapoint(12, 40128, "1130 Sample line temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(12, 40130, "1130 Sample line temp sp. 2", True, 10))

            Datapoints.Add(New Datapoint(13, 40029, "1130 External heater temp", False, HgLoggerPlusUtilities.Constants.ExternalHeaterTemp1130ModbusFactor))
            Datapoints.Add(New Datapoint(13, 40128, "1130 External heater temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(13, 40130, "1130 External heater temp sp. 2", True, 10))

            Datapoints.Add(New Datapoint(14, 40029, "1130 Case temp", False, HgLoggerPlusUtilities.Constants.CaseTemp1130ModbusFactor))
            Datapoints.Add(New Datapoint(14, 40128, "1130 Case temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(14, 40130, "1130 Case temp sp. 2", True, 10))

            ' Datapoints are added in a fixed order, indices 0 to 12 here and 13 to 21 from
            ' Add1135. UpdateDatapoints writes them by those indices, so reordering these lines
            ' would put values into the wrong datapoints.
            Datapoints.Add(New Datapoint(19, 40029, "1130 Sample flow", False, HgLoggerPlusUtilities.Constants.SampleFlow1130ModbusFactor))

            'Add the associated sensor items
            SensorListAdd1130(SensorList)

            ' A Nothing connection is tolerated here. The 1135 datapoints are then not added,
            ' although the base class keeps the Nothing connection.
            If AConnection IsNot Nothing AndAlso AConnection.Modbus_Has1135 Then
                '1135 probes
                Add1135()
            End If

            'Add SensorView preset configurations
            Db.ChartPresetNames()
        End Sub

        ''' <summary>
        ''' Adds the nine 1135 datapoints on slaves 21 to 23 and their three sensor items to
        ''' SensorList. The guard makes a second call do nothing, so neither list gains duplicates.
        ''' </summary>
        Public Sub Add1135()
            If Has1135Datapoints() Then Exit Sub

            ' Same register layout and setpoint factor of 10 as the 1130 controllers. Only the
            ' slave IDs differ.
            Datapoints.Add(New Datapoint(21, 40029, "1135 Particulate temp", False, HgLoggerPlusUtilities.Constants.ParticulateTemp1135ModbusFactor)) 'Use this to display temp
            Datapoints.Add(New Datapoint(21, 40128, "1135 Particulate temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(21, 40130, "1135 Particulate temp sp. 2", True, 10))

            Datapoints.Add(New Datapoint(22, 40029, "1135 Pyrolizer temp", False, HgLoggerPlusUtilities.Constants.PyrolizerTemp1135ModbusFactor))
            Datapoints.Add(New Datapoint(22, 40128, "1135 Pyrolizer temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(22, 40130, "1135 Pyrolizer temp sp. 2", True, 10))

            Datapoints.Add(New Datapoint(23, 40029, "1135 Case temp", False, HgLoggerPlusUtilities.Constants.CaseTemp1135ModbusFactor))
            Datapoints.Add(New Datapoint(23, 40128, "1135 Case temp sp. 1", True, 10))
            Datapoints.Add(New Datapoint(23, 40130, "1135 Case temp sp. 2", True, 10))

            'Add the associated sensor items (except the flow value)
            SensorListAdd1135(SensorList)

        End Sub 'Add1135

        ''' <summary>
        ''' Builds a new list separate from SensorList, with the 1130 items and, once added, the 1135 items.
        ''' </summary>
        Public Function CreateASensorItemListOfSensorView() As List(Of SensorItem)
            ' The new SensorItem objects wrap the same Datapoint instances as SensorList, so both
            ' lists see the same readings. Setpoints set through either list are queued on those
            ' shared datapoints.
            Dim aList As New List(Of SensorItem)
            SensorListAdd1130(aList)
            If Has1135Datapoints() Then SensorListAdd1135(aList)
            Return aList
        End Function

        ''' <summary>
        ''' Every GetDatapoint name here must already exist. A missing measured datapoint makes the
        ''' SensorItem constructor throw, while a missing setpoint datapoint is simply stored as
        ''' Nothing.
        ''' </summary>
        Public Sub SensorListAdd1130(ByRef slist As List(Of SensorItem))
            slist.Add(New SensorItem(GetDatapoint("1130 Denuder temp"), GetDatapoint("1130 Denuder temp sp. 1"), GetDatapoint("1130 Denuder temp sp. 2")))
            slist.Add(New SensorItem(GetDatapoint("1130 Sample line temp"), GetDatapoint("1130 Sample line temp sp. 1"), GetDatapoint("1130 Sample line temp sp. 2")))
            slist.Add(New SensorItem(GetDatapoint("1130 External heater temp"), GetDatapoint("1130 External heater temp sp. 1"), GetDatapoint("1130 External heater temp sp. 2")))
            slist.Add(New SensorItem(GetDatapoint("1130 Case temp"), GetDatapoint("1130 Case temp sp. 1"), GetDatapoint("1130 Case temp sp. 2")))
            ' The flow sensor has no setpoints, so its item takes Nothing for both. The name ends
            ' in "flow", which gives it the sL/min suffix.
            slist.Add(New SensorItem(GetDatapoint("1130 Sample flow"), Nothing, Nothing))
        End Sub 'SensorListAdd1130

        ''' <summary>
        ''' Call this only after Add1135, which both Add1135 and CreateASensorItemListOfSensorView
        ''' make sure of.
        ''' </summary>
        Public Sub SensorListAdd1135(ByRef slist As List(Of SensorItem))
            slist.Add(New SensorItem(GetDatapoint("1135 Particulate temp"), GetDatapoint("1135 Particulate temp sp. 1"), GetDatapoint("1135 Particulate temp sp. 2")))
            slist.Add(New SensorItem(GetDatapoint("1135 Pyrolizer temp"), GetDatapoint("1135 Pyrolizer temp sp. 1"), GetDatapoint("1135 Pyrolizer temp sp. 2")))
            slist.Add(New SensorItem(GetDatapoint("1135 Case temp"), GetDatapoint("1135 Case temp sp. 1"), GetDatapoint("1135 Case temp sp. 2")))
        End Sub 'SensorListAdd1135

        Public Sub Remove1135()
            'Check
            If Has1135Datapoints() = False Then Exit Sub

            'Remove datapoints and sensor items
            RemoveDatapoint("1135 Particulate temp")
            ' Each removal is a name lookup, so names that are already gone are skipped quietly.
            RemoveDatapoint("1135 Particulate temp sp. 1")
            RemoveDatapoint("1135 Particulate temp sp. 2")
            RemoveDatapoint("1135 Pyrolizer temp")
            RemoveDatapoint("1135 Pyrolizer temp sp. 1")
            RemoveDatapoint("1135 Pyrolizer temp sp. 2")
            RemoveDatapoint("1135 Case temp")
            RemoveDatapoint("1135 Case temp sp. 1")
            RemoveDatapoint("1135 Case temp sp. 2")
            ' Sensor items are removed by their suffixed names, as built in the SensorItem
            ' constructor.
            RemoveSensorItem("1135 Particulate temp C°")
            RemoveSensorItem("1135 Pyrolizer temp C°")
            RemoveSensorItem("1135 Case temp C°")

        End Sub 'Remove1135

        ''' <summary>
        ''' Only "1135 Case temp" is checked, as a marker for the whole group that Add1135 and
        ''' Remove1135 add and remove together.
        ''' </summary>
        Public Function Has1135Datapoints() As Boolean
            Return DatapointExists("1135 Case temp")
        End Function 'Has1135


        Public Function GetSensorItem(AName As String) As SensorItem
            For Each sen In SensorList
                ' Matches the suffixed item name, case-insensitively. The first match wins.
                If sen.Name.Equals(AName, StringComparison.OrdinalIgnoreCase) Then Return sen
            Next sen
            Return Nothing
        End Function

        ''' <summary>
        ''' Compares by reference, so it finds an item only through the exact Datapoint instance it
        ''' wraps. Either the measured datapoint or a setpoint datapoint matches.
        ''' </summary>
        Public Function GetSensorItem(ADtp As Datapoint) As SensorItem
            For Each sen In SensorList
                If sen.FPVDtp Is ADtp OrElse sen.FSPDtp1 Is ADtp OrElse sen.FSPDtp2 Is ADtp Then Return sen
            Next sen
            Return Nothing
        End Function

        Public Sub RemoveSensorItem(AName As String)
            Dim sen = GetSensorItem(AName)
            If sen IsNot Nothing Then
                SensorList.Remove(sen)
            End If
        End Sub 'RemoveSensorItem

        ''' <summary>
        ''' The base call closes the Modbus master before the files.
        ''' </summary>
        Public Overrides Sub Close()
            MyBase.Close()

            'close file and be sure filevariables are nothing
            If IsNothing(InternalSensorFile) = False Then
                ' Close and Dispose errors are ignored, so a failing file cannot stop the other
                ' file from being released or the fields from being reset.
                Try
                    InternalSensorFile.Close()
                    InternalSensorFile.Dispose()
                Catch ex As Exception
                End Try
            End If 'if

            If IsNothing(SensorFile) = False Then
                Try
                    SensorFile.Close()
                    SensorFile.Dispose()
                Catch ex As Exception
                End Try
            End If 'if

            ' Fields are cleared even if closing threw, so later code sees no stream rather than a
            ' half-closed one.
            InternalSensorFile = Nothing
            SensorFile = Nothing

        End Sub 'Close

        Public Overrides Sub Open()
            'Get the port
            FPort = FConnection.FCOMPort1130
            ' FPort is refreshed before the base Open, even when the connection is disabled or
            ' paused and the port is not opened.
            MyBase.Open()

        End Sub


        ''' <summary>
        '''Poll only for temperatures every PollSlowFast seconds
        ''' </summary>
        Public Overrides Sub Poll(AnInterval As uModbus.PollIntervals)
            ' The 100 ms sleep runs on every call, including Quick ones, which return right after
            ' it.
            System.Threading.Thread.Sleep(100)
            If AnInterval = uModbus.PollIntervals.Quick Then Exit Sub
            ' Any exception ends the whole cycle silently, including one from a setpoint write.
            ' The remaining reads and the save are then skipped, and an unsent FUserValue stays
            ' queued for the next slow poll.
            Try
                Dim AReadValue() As UShort = Nothing
                Dim dtp As Datapoint
                Dim CurrentTime As Date
                For i = Datapoints.Count - 1 To 0 Step -1
                    dtp = Datapoints(i)
                    If dtp.ReadWrite Then
                        ' Double.Equals counts NaN as equal to NaN, so this is true only when a
                        ' setpoint is queued.
                        If dtp.FUserValue.Equals(Double.NaN) = False Then
                            ' Converts back to register units. Queuing 45.5 on a setpoint with
                            ' factor 10 writes 455.
                            SetTempSetpoint(dtp.FSlaveID, dtp.FAddress, dtp.FUserValue * dtp.Factor)
                            ' Cleared only after SetTempSetpoint returns without throwing.
                            dtp.FUserValue = Double.NaN
                        End If 'if
                    End If 'if
                Next
                ' Reads run after the writes, so a setpoint written above is read back in this
                ' same cycle.
                For i = Datapoints.Count - 1 To 0 Step -1
                    dtp = Datapoints(i)
                    ' One register is read per datapoint. On any reply other than OK, the old
                    ' value and receive time stay, and CurrentDataValue turns it into NaN once 15
                    ' seconds have passed.
                    If FMaster.ReadHoldingRegisters(dtp.FSlaveID, dtp.FAddress, 1, AReadValue) = uModbus.ModbusMaster.Reply.OK Then
                        FLastRx = Date.Now
                        dtp.LastRxTime = Date.Now
                        dtp.FInternalValue = AReadValue(0)
                    End If 'if
                Next i
                ' One timestamp is used for both the file line and the database row of this cycle.
                CurrentTime = Date.Now
                SaveData(Nothing, Nothing, CurrentTime,
                     CurrentDataValue("1130 Denuder temp"),
                     CurrentDataValue("1130 Denuder temp sp. 1"),
                     CurrentDataValue("1130 Denuder temp sp. 2"),
                     CurrentDataValue("1130 Sample line temp"),
                     CurrentDataValue("1130 Sample line temp sp. 1"),
                     CurrentDataValue("1130 Sample line temp sp. 2"),
                     CurrentDataValue("1130 External heater temp"),
                     CurrentDataValue("1130 External heater temp sp. 1"),
                     CurrentDataValue("1130 External heater temp sp. 2"),
                     CurrentDataValue("1130 Case temp"),
                     CurrentDataValue("1130 Case temp sp. 1"),
                     CurrentDataValue("1130 Case temp sp. 2"),
                     CurrentDataValue("1130 Sample flow"),
                     CurrentDataValue("1135 Particulate temp"),
                     CurrentDataValue("1135 Particulate temp sp. 1"),
                     CurrentDataValue("1135 Particulate temp sp. 2"),
                     CurrentDataValue("1135 Pyrolizer temp"),
                     CurrentDataValue("1135 Pyrolizer temp sp. 1"),
                     CurrentDataValue("1135 Pyrolizer temp sp. 2"),
                     CurrentDataValue("1135 Case temp"),
                     CurrentDataValue("1135 Case temp sp. 1"),
                     CurrentDataValue("1135 Case temp sp. 2")
                     )
            Catch ex As Exception
            End Try
        End Sub 'PollSlowFast

        ''' <summary>
        ''' SaveData
        ''' </summary>
        Private Function SaveData(AConnectionForm As ConnectionForm, dbConnection As SQLiteConnection, currentTime As Date,
            denuderTemp As Double, denuderTempSp1 As Double, denuderTempSp2 As Double,
            sampleLineTemp As Double, sampleLineTempSp1 As Double, sampleLineTempSp2 As Double,
            externalHeaterTemp As Double, externalHeaterTempSp1 As Double, externalHeaterTempSp2 As Double,
            caseTemp1130 As Double, caseTemp1130Sp1 As Double, caseTemp1130Sp2 As Double,
            sampleFlow As Double,
            particulate1135Temp As Double, particulateTemp1135Sp1 As Double, particulateTemp1135Sp2 As Double,
            pyrolizer1135Temp As Double, pyrolizerTemp1135Sp1 As Double, pyrolizerTemp1135Sp2 As Double,
            caseTemp1135 As Double, caseTemp1135Sp1 As Double, caseTemp1135Sp2 As Double
            ) As Boolean
            ' Stays True only if both the file write and the database insert succeed.
            Dim Result As Boolean
            Try
                'get lastMeasurmentID because of new background thread (connectionForm.LastMeasurementID)
                Dim lastMeasurmentID As Guid = FConnection.LastMeasurementID
                ' The measurement ID and name are taken from the connection at the start, so the
                ' file line, the database row and the form refresh all use the same values.
                Dim ConnectionName As String = FConnection.Name
                If AConnectionForm Is Nothing Then AConnectionForm = MainForm.FormByConnection(frmHgLoggerPlus, FConnection)
                ' Invoke blocks this thread until the form has handled the new data, before
                ' anything is saved. A Nothing form after the lookup throws here and returns False
                ' before any file or database write.
                AConnectionForm.Invoke(New ModbusDataReceived(AddressOf AConnectionForm.SensorDataReceivedHandler), FConnection, Me)
                Result = AddDataLineToFile(currentTime, denuderTemp, denuderTempSp1, denuderTempSp2,
                          sampleLineTemp, sampleLineTempSp1, sampleLineTempSp2,
                          externalHeaterTemp, externalHeaterTempSp1, externalHeaterTempSp2,
                          caseTemp1130, caseTemp1130Sp1, caseTemp1130Sp2,
                          sampleFlow,
                          particulate1135Temp, particulateTemp1135Sp1, particulateTemp1135Sp2,
                          pyrolizer1135Temp, pyrolizerTemp1135Sp1, pyrolizerTemp1135Sp2,
                          caseTemp1135, caseTemp1135Sp1, caseTemp1135Sp2)

                ' "And" is not short-circuiting, so the database insert is still tried when the
                ' file write failed.
                Result = Result And AddDataToDB(ConnectionName, dbConnection, AConnectionForm, currentTime, lastMeasurmentID, denuderTemp, denuderTempSp1, denuderTempSp2,
                          sampleLineTemp, sampleLineTempSp1, sampleLineTempSp2,
                          externalHeaterTemp, externalHeaterTempSp1, externalHeaterTempSp2,
                          caseTemp1130, caseTemp1130Sp1, caseTemp1130Sp2,
                          sampleFlow,
                          particulate1135Temp, particulateTemp1135Sp1, particulateTemp1135Sp2,
                          pyrolizer1135Temp, pyrolizerTemp1135Sp1, pyrolizerTemp1135Sp2,
                          caseTemp1135, caseTemp1135Sp1, caseTemp1135Sp2)

                ' The loop index is passed to the form, which assumes the form's sensor view rows
                ' follow SensorList order.
                For i = 0 To SensorList.Count - 1
                    'Push current value into the sensor view
                    If SensorList(i).UpdateFromDataPoint() Then
                        ' When UpdateFromDataPoint reports a change, False is passed as the
                        ' delegate's second argument. Otherwise True is passed.
                        AConnectionForm.BeginInvoke(New UpdateSensorView(AddressOf AConnectionForm.UpdateSensorView), i, False)
                    Else
                        AConnectionForm.BeginInvoke(New UpdateSensorView(AddressOf AConnectionForm.UpdateSensorView), i, True)
                    End If 'if
                Next i

                'Refresh RefreshSystemProperties
                frmHgLoggerPlus.BeginInvoke(New Action(AddressOf frmHgLoggerPlus.RefreshSystemProperties))
            Catch ex As Exception
                ' Any exception, including one from the form calls, returns False. Parts already
                ' written to file or database stay written.
                Return False
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Copies externally supplied register-unit values into Datapoints by fixed position, using
        ''' the order from the constructor and Add1135. Every datapoint gets the same receive time,
        ''' so CurrentDataValue treats them all as fresh.
        ''' </summary>
        Private Sub UpdateDatapoints(currentTime As Date,
                                     denuderTemp As Double, denuderTempSp1 As Double, denuderTempSp2 As Double,
                                     sampleLineTemp As Double, sampleLineTempSp1 As Double, sampleLineTempSp2 As Double,
                                     externalHeaterTemp As Double, externalHeaterTempSp1 As Double, externalHeaterTempSp2 As Double,
                                     caseTemp1130 As Double, caseTemp1130Sp1 As Double, caseTemp1130Sp2 As Double,
                                     sampleFlow As Double,
                                     particulate1135Temp As Double, particulateTemp1135Sp1 As Double, particulateTemp1135Sp2 As Double,
                                     pyrolizer1135Temp As Double, pyrolizerTemp1135Sp1 As Double, pyrolizerTemp1135Sp2 As Double,
                                     caseTemp1135 As Double, caseTemp1135Sp1 As Double, caseTemp1135Sp2 As Double)
            'Set last receive = currentTime
            FLastRx = currentTime

            'P1130
            Datapoints(0).FInternalValue = denuderTemp
            ' Index 0 is "1130 Denuder temp", 1 and 2 its setpoints. Each group of three follows
            ' this pattern, with 12 being the sample flow.
            Datapoints(0).LastRxTime = currentTime
            Datapoints(1).FInternalValue = denuderTempSp1
            Datapoints(1).LastRxTime = currentTime
            Datapoints(2).FInternalValue = denuderTempSp2
            Datapoints(2).LastRxTime = currentTime

            Datapoints(3).FInternalValue = sampleLineTemp
            Datapoints(3).LastRxTime = currentTime
            Datapoints(4).FInternalValue = sampleLineTempSp1
            Datapoints(4).LastRxTime = currentTime
            Datapoints(5).FInternalValue = sampleLineTempSp2
            Datapoints(5).LastRxTime = currentTime

            Datapoints(6).FInternalValue = externalHeaterTemp
            Datapoints(6).LastRxTime = currentTime
            Datapoints(7).FInternalValue = externalHeaterTempSp1
            Datapoints(7).LastRxTime = currentTime
            Datapoints(8).FInternalValue = externalHeaterTempSp2
            Datapoints(8).LastRxTime = currentTime

            Datapoints(9).FInternalValue = caseTemp1130
            Datapoints(9).LastRxTime = currentTime
            Datapoints(10).FInternalValue = caseTemp1130Sp1
            Datapoints(10).LastRxTime = currentTime
            Datapoints(11).FInternalValue = caseTemp1130Sp2
            Datapoints(11).LastRxTime = currentTime

            Datapoints(12).FInternalValue = sampleFlow
            Datapoints(12).LastRxTime = currentTime


            'P1135
            Datapoints(13).FInternalValue = particulate1135Temp
            ' Indices 13 to 21 exist only after Add1135. Without the 1135 datapoints, these
            ' assignments go past the end of the list.
            Datapoints(13).LastRxTime = currentTime
            Datapoints(14).FInternalValue = particulateTemp1135Sp1
            Datapoints(14).LastRxTime = currentTime
            Datapoints(15).FInternalValue = particulateTemp1135Sp2
            Datapoints(15).LastRxTime = currentTime

            Datapoints(16).FInternalValue = pyrolizer1135Temp
            Datapoints(16).LastRxTime = currentTime
            Datapoints(17).FInternalValue = pyrolizerTemp1135Sp1
            Datapoints(17).LastRxTime = currentTime
            Datapoints(18).FInternalValue = pyrolizerTemp1135Sp2
            Datapoints(18).LastRxTime = currentTime

            Datapoints(19).FInternalValue = caseTemp1135
            Datapoints(19).LastRxTime = currentTime
            Datapoints(20).FInternalValue = caseTemp1135Sp1
            Datapoints(20).LastRxTime = currentTime
            Datapoints(21).FInternalValue = caseTemp1135Sp2
            Datapoints(21).LastRxTime = currentTime

        End Sub


        ''' <summary>
        ''' Formats one comma-separated line with a yyyy-MM-dd HH:mm:ss timestamp and 22 values to
        ''' two decimals. Example: 23.456 becomes 23.46. The same line is appended to both the
        ''' internal sensor export file and the sensor export file for currentTime. Any failure
        ''' returns False.
        ''' </summary>
        Private Function AddDataLineToFile(currentTime As Date,
                     denuderTemp As Double, denuderTempSp1 As Double, denuderTempSp2 As Double,
                     sampleLineTemp As Double, sampleLineTempSp1 As Double, sampleLineTempSp2 As Double,
                     externalHeaterTemp As Double, externalHeaterTempSp1 As Double, externalHeaterTempSp2 As Double,
                     caseTemp1130 As Double, caseTemp1130Sp1 As Double, caseTemp1130Sp2 As Double,
                     sampleFlow As Double,
                     particulate1135Temp As Double, particulateTemp1135Sp1 As Double, particulateTemp1135Sp2 As Double,
                     pyrolizer1135Temp As Double, pyrolizerTemp1135Sp1 As Double, pyrolizerTemp1135Sp2 As Double,
                     caseTemp1135 As Double, caseTemp1135Sp1 As Double, caseTemp1135Sp2 As Double
                     ) As Boolean
            Try
                'Add record to file
                Dim dataValues As String = String.Format(StringTools.GetPeriodDecimalSeparatorCulture(), "{0:yyyy-MM-dd HH:mm:ss},{1:F2},{2:F2},{3:F2},{4:F2},{5:F2},{6:F2},{7:F2},{8:F2},{9:F2},{10:F2},{11:F2},{12:F2},{13:F2},{14:F2},{15:F2},{16:F2},{17:F2},{18:F2},{19:F2},{20:F2},{21:F2},{22:F2}",
                     currentTime, denuderTemp, denuderTempSp1, denuderTempSp2,
                     sampleLineTemp, sampleLineTempSp1, sampleLineTempSp2,
                     externalHeaterTemp, externalHeaterTempSp1, externalHeaterTempSp2,
                     caseTemp1130, caseTemp1130Sp1, caseTemp1130Sp2,
                     sampleFlow,
                     particulate1135Temp, particulateTemp1135Sp1, particulateTemp1135Sp2,
                     pyrolizer1135Temp, pyrolizerTemp1135Sp1, pyrolizerTemp1135Sp2,
                     caseTemp1135, caseTemp1135Sp1, caseTemp1135Sp2)

                'Save sensor data
                FileStreamWriteASCIILine(FConnection.ExportFile(uConnections.HgLoggerFileType.InternalSensor, currentTime), dataValues, True)
                ' Both writes get identical text. If the first throws, the second is skipped.
                FileStreamWriteASCIILine(FConnection.ExportFile(uConnections.HgLoggerFileType.Sensor, currentTime), dataValues, True)

                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Inserts one row into the "Sensors" table with a new Guid, the connection name, the
        ''' timestamp, the 22 values and the measurement ID. The column names line up with the value
        ''' array by position.
        ''' </summary>
        Private Function AddDataToDB(connectionName As String, dbConnection As SQLiteConnection, AConnectionForm As ConnectionForm, currentTime As Date, lastMeasurmentID As Guid,
                     denuderTemp As Double, denuderTempSp1 As Double, denuderTempSp2 As Double,
                     sampleLineTemp As Double, sampleLineTempSp1 As Double, sampleLineTempSp2 As Double,
                     externalHeaterTemp As Double, externalHeaterTempSp1 As Double, externalHeaterTempSp2 As Double,
                     caseTemp1130 As Double, caseTemp1130Sp1 As Double, caseTemp1130Sp2 As Double,
                     sampleFlow As Double,
                     particulate1135Temp As Double, particulateTemp1135Sp1 As Double, particulateTemp1135Sp2 As Double,
                     pyrolizer1135Temp As Double, pyrolizerTemp1135Sp1 As Double, pyrolizerTemp1135Sp2 As Double,
                     caseTemp1135 As Double, caseTemp1135Sp1 As Double, caseTemp1135Sp2 As Double
                     ) As Boolean
            ' Exceptions are swallowed by the empty Catch, so a failed insert simply returns
            ' False.
            Dim result As Boolean = False
            Dim closeAfter As Boolean = False
            Try
                ' A connection given by the caller is used and left open. One opened here is
                ' always cleaned up in the Finally.
                If dbConnection Is Nothing Then
                    dbConnection = Db.DbConnection(False, False)
                    closeAfter = True
                End If
                ' Column order must stay in step with the value array below. A mismatch would
                ' shift values into the wrong columns without any error from this code.
                Db.PostData(dbConnection, "Sensors", New String() {"ID", "Name", "ComputerRxTimeLocal",
                         "Denuder", "DenuderSp1", "DenuderSp2",
                         "SampleLine", "SampleLineSp1", "SampleLineSp2",
                         "ExternalHeater", "ExternalHeaterSp1", "ExternalHeaterSp2",
                         "Case1130", "Case1130Sp1", "Case1130Sp2",
                         "SampleFlow",
                         "Particulate", "ParticulateSp1", "ParticulateSp2",
                         "Pyrolizer", "PyrolizerSp1", "PyrolizerSp2",
                         "Case1135", "Case1135Sp1", "Case1135Sp2",
                         "IDMeasurement"}, New Object() {Guid.NewGuid, connectionName, currentTime,
                         denuderTemp, denuderTempSp1, denuderTempSp2,
                         sampleLineTemp, sampleLineTempSp1, sampleLineTempSp2,
                         externalHeaterTemp, externalHeaterTempSp1, externalHeaterTempSp2,
                         caseTemp1130, caseTemp1130Sp1, caseTemp1130Sp2,
                         sampleFlow,
                         particulate1135Temp, particulateTemp1135Sp1, particulateTemp1135Sp2,
                         pyrolizer1135Temp, pyrolizerTemp1135Sp1, pyrolizerTemp1135Sp2,
                         caseTemp1135, caseTemp1135Sp1, caseTemp1135Sp2,
                         lastMeasurmentID})
                result = True
                ' The form is notified only after the insert returned without throwing.
                AConnectionForm.BeginInvoke(New Action(AddressOf AConnectionForm.NewLineOf_1130_1135_Coming))
            Catch ex As Exception
            Finally
                If closeAfter Then
                    Db.CleanUpConnection(dbConnection)
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Saves values supplied from outside rather than read from the bus. Temperatures in user
        ''' units are multiplied by 10 and flow by 1000 to get register units. For example 23.5
        ''' becomes 235, which FValue turns back into 23.5 when the factor is 10.
        ''' </summary>
        Public Function SaveDataComPluginMergeOutput(AConnectionForm As ConnectionForm, dbConnection As SQLiteConnection, currentTime As Date,
            denuderTemp As Double, denuderTempSp1 As Double, denuderTempSp2 As Double,
            sampleLineTemp As Double, sampleLineTempSp1 As Double, sampleLineTempSp2 As Double,
            externalHeaterTemp As Double, externalHeaterTempSp1 As Double, externalHeaterTempSp2 As Double,
            caseTemp1130 As Double, caseTemp1130Sp1 As Double, caseTemp1130Sp2 As Double,
            sampleFlow As Double,
            particulate1135Temp As Double, particulateTemp1135Sp1 As Double, particulateTemp1135Sp2 As Double,
            pyrolizer1135Temp As Double, pyrolizerTemp1135Sp1 As Double, pyrolizerTemp1135Sp2 As Double,
            caseTemp1135 As Double, caseTemp1135Sp1 As Double, caseTemp1135Sp2 As Double
            ) As Boolean
            ' Datapoints are updated first, so the sensor items refreshed inside SaveData show
            ' these values.
            UpdateDatapoints(currentTime, denuderTemp * 10, denuderTempSp1 * 10, denuderTempSp2 * 10,
                     sampleLineTemp * 10, sampleLineTempSp1 * 10, sampleLineTempSp2 * 10,
                     externalHeaterTemp * 10, externalHeaterTempSp1 * 10, externalHeaterTempSp2 * 10,
                     caseTemp1130 * 10, caseTemp1130Sp1 * 10, caseTemp1130Sp2 * 10,
                     sampleFlow * 1000.0,
                     particulate1135Temp * 10, particulateTemp1135Sp1 * 10, particulateTemp1135Sp2 * 10,
                     pyrolizer1135Temp * 10, pyrolizerTemp1135Sp1 * 10, pyrolizerTemp1135Sp2 * 10,
                     caseTemp1135 * 10, caseTemp1135Sp1 * 10, caseTemp1135Sp2 * 10)
            ' The unscaled user values go to the file and database here, not CurrentDataValue
            ' lookups as in Poll.
            Return SaveData(AConnectionForm, dbConnection, currentTime, denuderTemp, denuderTempSp1, denuderTempSp2,
                     sampleLineTemp, sampleLineTempSp1, sampleLineTempSp2,
                     externalHeaterTemp, externalHeaterTempSp1, externalHeaterTempSp2,
                     caseTemp1130, caseTemp1130Sp1, caseTemp1130Sp2,
                     sampleFlow,
                     particulate1135Temp, particulateTemp1135Sp1, particulateTemp1135Sp2,
                     pyrolizer1135Temp, pyrolizerTemp1135Sp1, pyrolizerTemp1135Sp2,
                     caseTemp1135, caseTemp1135Sp1, caseTemp1135Sp2)
        End Function 'SaveDataComPluginMergeOutput

        ''' <summary>
        ''' Switches the controller to mode 5 before writing, and back to mode 6 afterwards, with
        ''' the register numbers given in the comments. AVal is in register units, already
        ''' multiplied by the datapoint factor.
        ''' </summary>
        Public Sub SetTempSetpoint(ASlaveID As Integer, AnAddress As Integer, AVal As Double)
            'Write control mode autotune=5
            FMaster.WriteSingleRegister(ASlaveID, 40796, 5)
            'Write setpoint function=0
            FMaster.WriteSingleRegister(ASlaveID, 43841, 0)
            Try
                ' CUShort rounds to the nearest integer and throws for values below 0 or above
                ' 65535. The Finally still writes the restore registers before the exception
                ' leaves this method.
                FMaster.WriteSingleRegister(ASlaveID, AnAddress, CUShort(AVal))
            Finally
                'Write control mode setpoint=6
                FMaster.WriteSingleRegister(ASlaveID, 40796, 6)
                'Write setpoint function=0
                FMaster.WriteSingleRegister(ASlaveID, 44097, 0)
            End Try
        End Sub 'SetTempSetpoint


    End Class 'SensorDevice

End Module
