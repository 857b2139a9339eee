' Keeps the program's list of analyzer connections and defines the classes that drive them: a base
' Connection that turns received text into timestamped readings, and a serial and a TCP subclass
' that own the actual link. Received bytes or lines go through ProcessReceivedData into the
' TransmissionLines queue. ProcessTransmissionLines later drains that queue and gives each line an
' analyzer time, and SaveTransmissionLine writes it to rotating export files, the Readings table
' and a parsed Measurement. Property setters validate input unless the object is between
' BeginUpdate and EndUpdate, and on a live connection they call Update, which closes, rebuilds and
' reopens the hardware. Proxy connections are edit copies whose ProxyFor points at the live one;
' their setters skip Update and they are never posted or loaded. Option Compare Text makes = and
' Select Case string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports HgLoggerPlusUtilities.DefinitionsAndTypes
Imports WelmeTia.Utilities.DateTimeTools
Imports WelmeTia.Utilities.StringTools
Imports WelmeTia.Logging
Imports HgLoggerPlusUtilities

Public Module uConnections

#Region "Constants"

    ''' <summary>
    ''' Upper bound, in days, accepted by the ExportInterval setter; outside BeginUpdate a larger
    ''' value is ignored.
    ''' </summary>
    Public Const MaxExportInterval As Integer = 120 'days

#End Region

#Region "Connection list"

    ''' <summary>
    ''' Shared list of every configured connection. The lookups below scan it linearly, and name and
    ''' COM port uniqueness is judged against it.
    ''' </summary>
    Public Connections As New List(Of Connection)

    ''' <summary>
    ''' Returns the first connection whose name matches ignoring case, or Nothing when none does;
    ''' IsConnectionNameUsed builds on it.
    ''' </summary>
    Public Function ConnectionByName(AName As String) As Connection
        For Each C As Connection In Connections
            If AName.Equals(C.Name, StringComparison.OrdinalIgnoreCase) Then
                Return C
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only objects whose exact runtime type is SerialConnection are considered, and only enabled
    ''' ones, so a disabled connection holding the same port is never returned.
    ''' </summary>
    Public Function ConnectionByComPort(ACOMPort As String) As SerialConnection
        For Each C As Connection In Connections
            If C.GetType().Equals(GetType(SerialConnection)) Then
                Dim S As SerialConnection = CType(C, SerialConnection)
                If S.COMPort.Equals(ACOMPort, StringComparison.OrdinalIgnoreCase) AndAlso S.Enabled Then
                    Return S
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when an enabled SerialConnection other than ASerial has ACOMPort, compared ignoring
    ''' case. Passing the connection being edited lets it keep its own port; with ASerial Nothing,
    ''' any enabled owner counts.
    ''' </summary>
    Public Function IsComportUsed(ACOMPort As String, Optional ASerial As SerialConnection = Nothing) As Boolean
        For Each C As Connection In Connections
            If C.GetType().Equals(GetType(SerialConnection)) Then
                Dim S As SerialConnection = CType(C, SerialConnection)
                If S.COMPort.Equals(ACOMPort, StringComparison.OrdinalIgnoreCase) AndAlso S.Enabled Then
                    If ASerial IsNot Nothing Then
                        If ASerial.Equals(S) Then
                            Continue For
                        End If
                        Return True
                    End If
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Hands only an open port to COMPortDelayedClose; Nothing or an already closed port is
    ''' ignored, so callers in Finally blocks need no checks of their own.
    ''' </summary>
    Public Sub DelayedClose(APort As SerialPort)
        If APort IsNot Nothing AndAlso APort.IsOpen Then
            COMPortDelayedClose(APort)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a port may be assigned to AConnection, with the cheapest checks first: the
    ''' port must be known to the system, must not be held by another enabled serial connection, and
    ''' if AConnection already uses it the answer is True without a test open. Only after all of
    ''' these is the port actually opened as a probe.
    ''' </summary>
    Public Function IsCOMPortValid(ACOMPort As String, Optional AConnection As SerialConnection = Nothing) As Boolean
        ' The name must match GetPortNames exactly, including case. Off Windows that list does
        ' not hold the COMn links, so there the test open decides.
#If LINUX Then
        If IsComportUsed(ACOMPort, AConnection) Then
#Else
        If Array.IndexOf(SerialPort.GetPortNames(), ACOMPort) = -1 Then
            Return False
        ElseIf IsComportUsed(ACOMPort, AConnection) Then
#End If
            Return False
        ElseIf AConnection IsNot Nothing AndAlso Not String.IsNullOrEmpty(AConnection.COMPort) AndAlso AConnection.COMPort.Equals(ACOMPort) Then
            Return True
        Else
            ' Probe port at 9600 baud, 8N1, with short timeouts; success means Open did not throw
            ' and the port reports open. DelayedClose in Finally releases it whether or not Open
            ' worked.
            Dim TestPort As New SerialPort()
            Try
                Try
                    TestPort.ReceivedBytesThreshold = 1
                Catch ex As NotImplementedException
                    ' Mono has no setter for it; 1 is the default.
                End Try
                TestPort.DataBits = 8
                TestPort.Parity = Parity.None
                TestPort.StopBits = StopBits.One
                TestPort.ReadTimeout = 500
                TestPort.WriteTimeout = 500
                TestPort.DtrEnable = True
                TestPort.RtsEnable = True
                TestPort.PortName = ACOMPort
                TestPort.BaudRate = 9600
                TestPort.Open()
                Return TestPort.IsOpen
            Catch
                Return False
            Finally
                DelayedClose(TestPort)
            End Try
        End If
    End Function

    ''' <summary>
    ''' A 1130 port value counts as set unless it is blank after trimming or the placeholder "-",
    ''' which the setters and Load use to mean no port.
    ''' </summary>
    Public Function IsCOMPortSet(AName As String) As Boolean
        AName = AName.Trim()
        Return Not String.IsNullOrEmpty(AName) AndAlso Not AName.Equals("-")
    End Function

    ''' <summary>
    ''' False when no connection has the name, or when the one found is AConnection itself, so a
    ''' connection may be renamed to its own name in another letter case.
    ''' </summary>
    Public Function IsConnectionNameUsed(AName As String, Optional AConnection As Connection = Nothing) As Boolean
        Dim C As Connection = ConnectionByName(AName)
        If C Is Nothing Then
            Return False
        ElseIf AConnection Is Nothing Then
            Return True
        Else
            Return Not C.Equals(AConnection)
        End If
    End Function

    ''' <summary>
    ''' Test-opens each port the system reports, in listed order, and returns the first that passes
    ''' IsCOMPortValid with no owner excluded, or an empty string when none does. Every candidate up
    ''' to the first success is opened and closed.
    ''' </summary>
    Public Function FirstValidCOMPort() As String
        For Each P As String In SerialPort.GetPortNames()
            If IsCOMPortValid(P, Nothing) Then
                Return P
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Finds an analyzer time stamp of the form yy-MM-dd HH:mm:ss anywhere in the line, allowing
    ''' spaces or tabs between date and time, and returns Date.MinValue when there is none; the
    ''' callers treat Date.MinValue as no time. The regex is built on every call.
    ''' </summary>
    Public Function AnalyzerTime(ALine As String) As Date
        Dim Pattern As String = "[0-9]{2}-(?:1[0-2]|0[1-9])-(?:3[01]|[12][0-9]|0[1-9])[ \t]+(?:2[0-3]|[01][0-9]):[0-5][0-9]:[0-5][0-9]"
        Dim S As String = ALine.Trim()
        ' Seventeen is the length of the shortest match (eight date characters, one space, eight
        ' time characters); raw lines shorter than that are rejected without running the regex.
        If String.IsNullOrEmpty(S) OrElse ALine.Length < 17 Then
            Return Date.MinValue
        End If

        Dim R As New Regex(Pattern)
        Dim M As Match = R.Match(S)
        If M.Success Then
            ' NormalizeSpaces collapses the gap between date and time so the single-space format
            ' string can parse a match that used tabs or several spaces.
            Return StringToDateTime("yy-MM-dd HH:mm:ss", NormalizeSpaces(M.Value))
        Else
            Return Date.MinValue
        End If
    End Function

#End Region

#Region "Types and variables"

    ''' <summary>
    ''' Hardware kind; Post stores it with CInt and Load casts the stored integer back, so these
    ''' numeric values are part of the saved configuration.
    ''' </summary>
    Public Enum eHardware As Integer
        hw2537Serial = 0
        hw2537TCP = 2
    End Enum

    ''' <summary>
    ''' Signature of the form's status handler; SetSerialNumber and both Update overrides queue it
    ''' with BeginInvoke so it runs on the form's thread.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChanged(AConnection As Connection)

    ''' <summary>
    ''' Selects, in ExportFile and WriteFileHead, which stream field, folder, filename prefix and
    ''' header a file gets: Data, Sensor and Analyzer go under DataPath, InternalData and
    ''' InternalSensor under AppDataPath in a folder named after the connection.
    ''' </summary>
    Public Enum HgLoggerFileType As Integer
        Data
        InternalData
        Sensor
        InternalSensor
        Analyzer
    End Enum

    ''' <summary>
    ''' One received text line with the computer time it arrived; Imported routes it to the import
    ''' pending queue and import time difference instead of the live ones.
    ''' </summary>
    Public Class AnalyzerTransmissionLine
        Public ComputerTime As Date = Date.Now
        Public Imported As Boolean = False
        Public Line As String = ""

        Public Sub New(ATime As Date, ALine As String, AnImported As Boolean)
            ComputerTime = ATime
            Imported = AnImported
            Line = ALine
        End Sub
    End Class


    ''' <summary>
    ''' Offers the current COM port names as a drop-down in the property grid. The list is not
    ''' exclusive, so a name not in it can still be typed and is then judged by the property setter.
    ''' </summary>
    Public Class COMPortConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return False
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(uHgLoggerPlusGlobal.COMPortNames().ToArray())
        End Function
    End Class

    ''' <summary>
    ''' Suggests txt and csv for FileExtension while still allowing any value the setter accepts.
    ''' </summary>
    Public Class ExtensionConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return False
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
            Dim Res As String() = {"txt", "csv"}
            Return New StandardValuesCollection(Res)
        End Function
    End Class

    ''' <summary>
    ''' The enum values equal the baud rates, so a value is assigned straight to SerialPort.BaudRate
    ''' and stored as an integer.
    ''' </summary>
    Public Enum Baudrate2537 As Integer
        Baud2400 = 2400
        Baud4800 = 4800
        Baud9600 = 9600
    End Enum

    ''' <summary>
    ''' Holds the configuration, export file handles, line queues and analyzer calibration values
    ''' shared by serial and TCP links. Subclasses provide the port, override Connected, IsOpen,
    ''' Open, Close and Update, and feed received data through the protected ProcessReceivedData
    ''' overloads.
    ''' </summary>
    Public Class Connection

        ''' <summary>
        ''' Guards NextLine, which carries partial text across successive byte callbacks that may
        ''' come from different threads.
        ''' </summary>
        Private ReadOnly lockReceivedDataObj As New Object()

        ''' <summary>
        ''' True for edit copies. Their setters change fields only and skip Update, and the subclass
        ''' Post, Load, Update and InitPort return at once.
        ''' </summary>
        Public Proxy As Boolean

        ''' <summary>
        ''' The live connection a proxy edits, or Me for a live connection; it is passed to the name
        ''' and port checks so the edited connection never conflicts with itself.
        ''' </summary>
        Public ProxyFor As Connection = Nothing

        Public FName As String = ""
        Public FDescription As String = ""
        Public FHardware As eHardware
        Public FForm As ConnectionForm = Nothing
        Public FSerialNumber As String = ""
        Public FEnabled As Boolean
        Public FPaused As Boolean
        Public FFaulted As Boolean
        Public FDataPath As String = ""
        Public FFilePrefix As String = ""
        Public FSensorFilePrefix As String = ""
        Public FAnalyzerFilePrefix As String = "A"
        Public FFileExtension As String = ""
        Public FExportInterval As Integer
        Public FCOMPort1130 As String = "-"
        Public FHas1135 As Boolean = False
        Public FEnableDataComPlugin As Boolean = True
        ''' <summary>
        ''' Set to True by the ModBus_1130COMPort setter whenever the port value changes.
        ''' </summary>
        Public MustReconnect1130 As Boolean
        Public FSensorDevice As uModbus_11301135_Sensors.SensorDevice = Nothing
        ''' <summary>
        ''' Calibration values parsed from short analyzer lines in SaveTransmissionLine; NaN until
        ''' such a line arrives. The A or B suffix is chosen by the last SPAN line seen.
        ''' </summary>
        Public FBaselineCorrectionA As Double = Double.NaN
        Public FBaselineCorrectionB As Double = Double.NaN
        Public FPeakWidthA As Double = Double.NaN
        Public FPeakWidthB As Double = Double.NaN
        Public FResponseFactorA As Double = Double.NaN
        Public FResponseFactorB As Double = Double.NaN
        Public IsCartBLine As Boolean = False
        Public LastSensorRxTime As Date = DateTime.Now
        ''' <summary>
        ''' Set by SaveTransmissionLine to the ID of the newest posted Measurement.
        ''' </summary>
        Public LastMeasurementID As Guid = Guid.Empty
        ''' <summary>
        ''' Analyzer time minus computer time, taken when a zero-time line is processed; MinValue
        ''' until then. Live and imported lines keep separate offsets because they arrive on
        ''' different clocks.
        ''' </summary>
        Public InstrumentTimeDifference As TimeSpan = TimeSpan.MinValue
        Public ImportTimeDifference As TimeSpan = TimeSpan.MinValue
        ''' <summary>
        ''' Open export streams; ExportFile opens, rotates and replaces them, and Close closes and
        ''' clears them.
        ''' </summary>
        Public DataFile As FileStream = Nothing
        Public InternalDataFile As FileStream = Nothing
        ''' <summary>
        ''' Live lines that arrived before any analyzer time was known; they wait here until a
        ''' zero-time line lets ProcessTransmissionLines backdate them.
        ''' </summary>
        Public PendingTransmissionLines As New ConcurrentQueue(Of AnalyzerTransmissionLine)
        ''' <summary>
        ''' Imported lines waiting for a zero time, kept apart so live and imported sequences are
        ''' never backdated against each other.
        ''' </summary>
        Public PendingImportLines As New ConcurrentQueue(Of AnalyzerTransmissionLine)
        ''' <summary>
        ''' Raw lines from the receive handlers, drained in arrival order by
        ''' ProcessTransmissionLines. ConcurrentQueue lets a receive thread add lines while another
        ''' thread drains.
        ''' </summary>
        Public TransmissionLines As New ConcurrentQueue(Of AnalyzerTransmissionLine)
        Private NextLine As New StringBuilder
        ''' <summary>
        ''' Sensor device for merged plugin output; built once in Init with 1135 datapoints and,
        ''' unlike FSensorDevice, never replaced or removed by Update.
        ''' </summary>
        Public DataComPlusginSensorDevice As uModbus_11301135_Sensors.SensorDevice
        '2537 Trasmission processing

        Private ReadOnly processLockObj As New Object
        ''' <summary>
        ''' Analyzer time of the last stamped line. It is a field, so it survives between calls and
        ''' unstamped lines in a later batch still get times following it.
        ''' </summary>
        Private previousAnalyserTime As Date = Date.MinValue


        ''' <summary>
        ''' Splits a byte stream into lines: a line feed (10) ends the current line if it holds
        ''' text, any other byte below 32, such as a carriage return, is dropped, and the rest are
        ''' appended as characters. Example: bytes 65, 66, 13, 10 queue "AB", and a second 10
        ''' straight after is ignored because the buffer is empty. Text without a final line feed
        ''' stays in NextLine for the next call.
        ''' </summary>
        Protected Sub ProcessReceivedData(data As Byte())
            If (data IsNot Nothing) Then
                SyncLock lockReceivedDataObj
                    For J As Integer = 0 To data.Length - 1
                        If data(J) = 10 AndAlso NextLine.Length > 0 Then
                            Dim Line As New AnalyzerTransmissionLine(Date.Now, NextLine.ToString, False)
                            TransmissionLines.Enqueue(Line)
                            NextLine.Clear()
                        ElseIf data(J) > 31 Then
                            NextLine.Append(Convert.ToChar(data(J)))
                        End If
                    Next J
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Used by the serial reader, which already splits on CR LF; empty strings are dropped and
        ''' no control characters are removed here.
        ''' </summary>
        Protected Sub ProcessReceivedData(data As String)
            If Not String.IsNullOrEmpty(data) Then
                Dim Line As New AnalyzerTransmissionLine(Date.Now, data, False)
                TransmissionLines.Enqueue(Line)
            End If
        End Sub

        ''' <summary>
        ''' Gives the plugin device its 1135 datapoints at construction so merged plugin output has
        ''' a place to go whatever the Has1135 setting.
        ''' </summary>
        Private Sub InitDataComPluginSensorItemListOfSensorView()
            DataComPlusginSensorDevice = New uModbus_11301135_Sensors.SensorDevice(Me)
            DataComPlusginSensorDevice.Add1135()
        End Sub


        <CategoryAttribute("Global"),
         DescriptionAttribute("An arbitrary name. Must be unique and should be easy to identify.")>
        Public Property Name As String
            Get
                Return FName
            End Get
            Set(value As String)
                ' During BeginUpdate the name is stored as given, which lets Init and Load set
                ' names without the uniqueness check. Otherwise it is space-normalised and
                ' silently ignored when another connection already has it.
                If Updating(Me) Then
                    FName = value
                Else
                    value = uHgLoggerPlusGlobal.NormalizeSpaces(value)
                    If Not IsConnectionNameUsed(value, ProxyFor) Then
                        FName = value
                    End If
                End If
            End Set
        End Property

        <CategoryAttribute("Global"), BrowsableAttribute(False),
         DescriptionAttribute("An arbitrary description. Should be easy to remember.")>
        Public Property Description As String
            Get
                Return FDescription
            End Get
            Set(value As String)
                If Updating(Me) Then
                    FDescription = value
                Else
                    value = uHgLoggerPlusGlobal.NormalizeSpaces(value)
                    FDescription = value
                End If
            End Set
        End Property

        <CategoryAttribute("Global"), BrowsableAttribute(False),
         DescriptionAttribute("The hardware connected to this port.")>
        Public Property Hardware As eHardware
            Get
                Return FHardware
            End Get
            Set(value As eHardware)
                ' During BeginUpdate the value is only stored. Outside it a proxy ignores the new
                ' value entirely, and a live connection stores it and runs Update.
                If Updating(Me) Then
                    FHardware = value

                    Return
                End If

                If Proxy Then
                    Return
                End If

                FHardware = value
                Update()
            End Set
        End Property

        <CategoryAttribute("Global"), [ReadOnly](True),
         DescriptionAttribute("Device serial number based on last calibration transmission.")>
        Public Overridable ReadOnly Property SerialNumber As String
            Get
                ' Filled by SetSerialNumber when SaveTransmissionLine sees a CALIBRATION line.
                Return FSerialNumber
            End Get
        End Property

        <CategoryAttribute("Global"),
         DescriptionAttribute("You can suspend the connection here.")>
        Public Property Enabled As Boolean
            Get
                Return FEnabled
            End Get
            Set(value As Boolean)
                ' An unchanged value returns at once. The field is set before the Updating test,
                ' so during BeginUpdate it is stored with no side effects; otherwise disabling
                ' also clears Paused, and a live connection runs Update to close or reopen its
                ' port.
                If FEnabled = value Then
                    Return
                End If
                FEnabled = value
                If Updating(Me) Then
                    Return
                End If

                If Not FEnabled Then
                    FPaused = False
                End If

                If Proxy Then
                    Return
                End If

                Update()
            End Set
        End Property

        <CategoryAttribute("Global"),
         DescriptionAttribute("You can pause the connection here.")>
        Public Property Paused As Boolean
            Get
                Return FPaused
            End Get
            Set(value As Boolean)
                ' Pausing is refused while disabled: the field is forced to False. On a live
                ' connection a change runs Update, which closes the link and reopens it when not
                ' paused; TCPConnection.ResetAllConnections relies on this to restart a link.
                If value = FPaused Then
                    Return
                End If

                If Updating(Me) Then
                    FPaused = value
                    Return
                End If

                If Not FEnabled Then
                    'Do not allow FPaused = True if we are disabled.
                    FPaused = False
                Else
                    FPaused = value
                End If

                If Proxy Then
                    Return
                End If

                Update()
            End Set
        End Property

        <Browsable(False),
         CategoryAttribute("Global"), [ReadOnly](True),
         DescriptionAttribute("Hardware connection detected?")>
        Public Overridable ReadOnly Property Connected As Boolean
            Get
                ' The base class has no hardware and never reports a connection; subclasses
                ' override this.
                Return False
            End Get
        End Property

        <DefaultValue(1),
         CategoryAttribute("Global"),
         DescriptionAttribute("Time in days(1 - 120) when a new readings file will be created.")>
        Public Property ExportInterval As Integer
            Get
                Return FExportInterval
            End Get
            Set(value As Integer)
                ' Days per export file; values failing the range check are ignored unless
                ' updating. ExportIntervalTicks turns the value into ticks for the file period
                ' arithmetic.
                If Updating(Me) OrElse InRange(value, 1, MaxExportInterval) Then
                    FExportInterval = value
                End If
            End Set
        End Property

        <CategoryAttribute("Global"),
         DescriptionAttribute("The folder where the readings data files will be saved."),
         EditorAttribute(GetType(FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property DataPath As String
            Get
                Return FDataPath
            End Get
            Set(value As String)
                ' An existing folder is accepted as is. Otherwise the setter proves the path can
                ' be created by creating it and, if that worked, storing the path and removing the
                ' new empty folder again; any failure leaves the old path. ExportFile creates the
                ' folder again when the first file is written.
                If Updating(Me) Then
                    FDataPath = value

                    Return
                End If

                If Directory.Exists(value) Then
                    FDataPath = value

                    Return
                End If

                Try
                    Directory.CreateDirectory(value)
                    If Directory.Exists(value) Then
                        FDataPath = value
                    End If

                    Directory.Delete(value)
                Catch
                End Try
            End Set
        End Property

        <DefaultValue("TK"),
         CategoryAttribute("Global"),
         DescriptionAttribute("Arbitrary, two-letter(max.) analyzer filename prefix. Must be different than the 1130 file prefix.")>
        Public Property FilePrefix As String
            Get
                Return FFilePrefix
            End Get
            Set(value As String)
                ' Accepts an empty value or one or two letters after space normalisation; anything
                ' else is ignored. There is no Updating bypass, so values read by Load pass the
                ' same check.
                value = NormalizeSpaces(value)

                If String.IsNullOrEmpty(value) OrElse (IsAlpha(value) AndAlso value.Length < 3) Then
                    If value.Equals(FFilePrefix) Then
                        Return
                    End If

                    FFilePrefix = value
                End If
            End Set
        End Property

        <DefaultValue("S"),
         CategoryAttribute("Global"),
         DescriptionAttribute("Arbitrary filename prefix for 1130 items. Must be different than the analyzer file prefix.")>
        Public Property SensorFilePrefix As String
            Get
                Return FSensorFilePrefix
            End Get
            Set(value As String)
                ' Stores any value after space normalisation; an unchanged value returns early.
                value = NormalizeSpaces(value)
                If value.Equals(FSensorFilePrefix) Then
                    Return
                End If
                FSensorFilePrefix = value
            End Set
        End Property

        <TypeConverter(GetType(ExtensionConverter)),
         DefaultValue("txt"),
         CategoryAttribute("Global"), DescriptionAttribute("Arbitrary file extension. Letters and numbers only.")>
        Public Property FileExtension As String
            Get
                Return FFileExtension
            End Get
            Set(value As String)
                ' A leading dot is stripped, so ".csv" becomes "csv"; a value that is not
                ' alphanumeric after that is ignored. ExportFile applies it with
                ' Path.ChangeExtension.
                If Updating(Me) Then
                    FFileExtension = value
                    Return
                End If

                value = NormalizeSpaces(value)
                If value.StartsWith(".") Then
                    value = value.Substring(1)
                End If

                If IsAlphaNumeric(value) Then
                    FFileExtension = value
                End If
            End Set
        End Property

        <CategoryAttribute("Components"), DescriptionAttribute("Optional 1135 module is connected."), DisplayName("Enable merged output for DataCom Plugin")>
        Public Property Enable_DataComPlugin_MergeOutput As Boolean
            Get
                Return FEnableDataComPlugin
            End Get
            Set(value As Boolean)
                ' Merged plugin output and a Modbus 1130 port exclude each other: enabling this
                ' resets the 1130 port to "-", and a valid port set through ModBus_1130COMPort
                ' turns this off. Setting True resets the port even when the flag was already on.
                If value Then
                    FCOMPort1130 = "-"
                End If
                If FEnableDataComPlugin <> value Then
                    FEnableDataComPlugin = value
                    If Not Proxy Then Update()
                End If
            End Set
        End Property

        <TypeConverter(GetType(COMPortConverter)),
         CategoryAttribute("Components"),
         DescriptionAttribute("Choose from available free RS-485 COM ports. " &
                              "If a COM port is used by another connection, and that connection is enabled, its port won't be listed."),
         DisplayName("Modbus - 1130 COM Port")>
        Public Property ModBus_1130COMPort As String
            Get
                Return FCOMPort1130
            End Get
            Set(value As String)

                ' Values longer than five characters go through COMPortID first. Any change raises
                ' MustReconnect1130. During BeginUpdate the value is stored as is; otherwise it
                ' must pass IsCOMPortValid for the live connection, an empty value resets to "-",
                ' and any other rejected value leaves the port unchanged.
                If value.Length > 5 Then
                    value = COMPortID(value)
                End If

                If FCOMPort1130.Equals(value, StringComparison.OrdinalIgnoreCase) = False Then

                    MustReconnect1130 = True
                    If Updating(Me) Then
                        FCOMPort1130 = value
                        FEnableDataComPlugin = False
                    Else

                        ' For a TCP link ProxyFor is a TCPConnection, so the cast throws and is
                        ' swallowed, leaving Nothing; the port check then excludes no connection.
                        Dim connection As SerialConnection = Nothing
                        Try
                            connection = CType(ProxyFor, SerialConnection)
                        Catch

                        End Try

                        If IsCOMPortValid(value, connection) Then
                            FCOMPort1130 = value
                            FEnableDataComPlugin = False
                            If Not Proxy Then
                                Update()
                            End If
                        Else
                            If String.IsNullOrEmpty(value) Then
                                FCOMPort1130 = "-"
                                If Not Proxy Then
                                    Update()
                                End If
                            End If
                        End If
                    End If
                End If

            End Set
        End Property

        <CategoryAttribute("Components"),
         DescriptionAttribute("Optional 1135 module is connected."), DisplayName("Modbus - Has 1135")>
        Public Property Modbus_Has1135 As Boolean
            Get
                Return FHas1135
            End Get
            Set(value As Boolean)
                ' A change rebuilds the sensor device's 1135 datapoints through Update on a live
                ' connection.
                If FHas1135 <> value Then
                    FHas1135 = value
                    If Not Proxy Then Update()
                End If
            End Set
        End Property

        Public Function ShortPath() As String
            Return uHgLoggerPlusGlobal.ShortPath(FDataPath)
        End Function


        ''' <summary>
        ''' Name with the analyzer serial number appended once one has been received; for example
        ''' name Lab and serial 123 give "Lab(#123)".
        ''' </summary>
        Public Function FullName() As String
            If String.IsNullOrEmpty(SerialNumber) Then
                FullName = Name
            Else
                FullName = Name & "(#" & SerialNumber & ")"
            End If
        End Function


        ''' <summary>
        ''' Ready means enabled, not paused and the subclass reports its hardware connected.
        ''' </summary>
        Public Function IsReady() As Boolean
            IsReady = Enabled AndAlso Not Paused AndAlso Connected
        End Function


        ''' <summary>
        ''' Faulted when the connection itself failed or its Modbus sensor device reports failure.
        ''' </summary>
        Public Function Faulted() As Boolean
            Faulted = FFaulted OrElse (FSensorDevice IsNot Nothing AndAlso FSensorDevice.FFailed)
        End Function


        Public Overridable Function IsOpen() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Picks the status icon key in priority order: disabled, paused, faulted, not connected,
        ''' then ready versus not ready.
        ''' </summary>
        Public Overridable Function GetImageKey() As String
            'Yellow/red icon
            GetImageKey = "NotOK"
            If FEnabled = True Then
                If FPaused Then
                    GetImageKey = "Pause"
                ElseIf Faulted() Then
                    GetImageKey = "Warning"
                ElseIf Not Connected() Then
                    GetImageKey = "Ok"
                Else
                    If IsReady() Then
                        GetImageKey = "OK"
                    Else
                        GetImageKey = "Config"
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Stores the number and queues the status handler on the form thread so the form can
        ''' redraw this connection's status.
        ''' </summary>
        Public Sub SetSerialNumber(ANum As String)
            FSerialNumber = ANum
            frmHgLoggerPlus.BeginInvoke(New ConnectionStatusChanged(AddressOf frmHgLoggerPlus.ConnectionStatusChangedHandler), Me)
        End Sub

        Public Overridable Sub Update()
            'The derived 2537 sensor is being created / destroyed here soley based on single  'modbus port  or  single  modbus port    &  1135-presence conditions.

            If IsCOMPortSet(FCOMPort1130) Then
                ' A device exists exactly when a 1130 port is set, and its 1135 datapoints are
                ' added or removed to match FHas1135. Clearing the port drops the device, so the
                ' base Open then has nothing to start.
                If FSensorDevice Is Nothing Then
                    FSensorDevice = New uModbus_11301135_Sensors.SensorDevice(Me)
                End If

                If FHas1135 Then
                    If Not FSensorDevice.Has1135Datapoints() Then
                        FSensorDevice.Add1135()
                    End If
                Else
                    If FSensorDevice.Has1135Datapoints() Then
                        FSensorDevice.Remove1135()
                    End If
                End If


            Else
                If FSensorDevice IsNot Nothing Then
                    FSensorDevice = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs inside BeginUpdate so the Enabled setter only stores its value. The default name is
        ''' the first free "Connection n", counting up from 1, and the default data folder is a
        ''' subfolder of DocumentsDir with that name.
        ''' </summary>
        Private Sub Init()
            Dim I As Integer
            Dim N As String
            InitDataComPluginSensorItemListOfSensorView()
            BeginUpdate(Me)
            Try
                I = 1
                N = "Connection " & PostInc(I).ToString
                While IsConnectionNameUsed(N, ProxyFor)
                    N = "Connection " & PostInc(I)
                End While

                FName = N
                FHardware = eHardware.hw2537Serial
                Enabled = True
                FPaused = False
                FFaulted = False
                FDataPath = Path.Combine(DocumentsDir, FName)
                FFilePrefix = "TK"
                FSensorFilePrefix = "S"
                FFileExtension = "txt"
                FExportInterval = 1
            Finally
                EndUpdate(Me)
            End Try
        End Sub

        ''' <summary>
        ''' Edit copy of AProxyFor; Proxy and ProxyFor are set before Init so the default-name check
        ''' excludes the original.
        ''' </summary>
        Public Sub New(AProxyFor As Connection)
            ProxyFor = AProxyFor
            Proxy = True
            Init()
        End Sub

        ''' <summary>
        ''' Live connection; ProxyFor = Me makes the uniqueness checks skip the connection itself.
        ''' </summary>
        Public Sub New()
            Proxy = False
            ProxyFor = Me
            Init()
        End Sub

        ''' <summary>
        ''' Copies the base settings inside BeginUpdate so no setter validation or Update runs;
        ''' subclasses copy the rest.
        ''' </summary>
        Public Overridable Sub Assign(AConnection As Connection)
            BeginUpdate(Me)
            Try
                FName = AConnection.Name
                FHardware = AConnection.Hardware
                FEnabled = AConnection.Enabled
                FPaused = AConnection.Paused
            Finally
                EndUpdate(Me)
            End Try
        End Sub

        Public Overridable Sub ResetPort()
        End Sub

        Public Overridable Sub Open()
            Trace("Opening")
            ' Base part of opening: starts the Modbus sensor device only when the connection is
            ' enabled, not paused, has a 1130 port and a device exists. The subclasses call this
            ' after opening their own port.
            If Enabled AndAlso Not Paused AndAlso IsCOMPortSet(FCOMPort1130) AndAlso FSensorDevice IsNot Nothing Then
                OpenDevice()
            End If
        End Sub

        Public Overridable Sub Close()

            Trace("Closing")
            ' Clearing the stream fields makes the next ExportFile reopen the file for the current
            ' period in append mode.
            If InternalDataFile IsNot Nothing Then
                InternalDataFile.Close()
                InternalDataFile.Dispose()
                InternalDataFile = Nothing
            End If
            If DataFile IsNot Nothing Then
                DataFile.Close()
                DataFile.Dispose()
                DataFile = Nothing
            End If
            If FSensorDevice IsNot Nothing Then
                CloseDevice()
            End If
        End Sub

        Public Sub OpenDevice()
            FSensorDevice.Open()
        End Sub

        Public Sub CloseDevice()
            FSensorDevice.Close()
        End Sub

        ''' <summary>
        ''' Removes the saved configuration row by the current name; serial and TCP connections are
        ''' both kept in the SerialConnections table.
        ''' </summary>
        Public Sub Delete()
            Dim SQLiteCmd As String

            SQLiteCmd = "DELETE FROM SerialConnections WHERE Name=" & Db.StringToSQLite(Name)
            Db.ExecConfig(Nothing, SQLiteCmd)
        End Sub

        Public Sub Delete(AName As String)
            Dim SQLiteCmd As String

            SQLiteCmd = "DELETE FROM SerialConnections WHERE Name=" & Db.StringToSQLite(AName)
            Db.ExecConfig(Nothing, SQLiteCmd)
        End Sub

        ''' <summary>
        ''' Start of the first export period. It is read from the settings store; when none is
        ''' stored yet, midnight of the current day is used and saved, so all later periods stay
        ''' aligned to that day.
        ''' </summary>
        Public Function BaseFileDate() As Date
            Dim ObjectName As String


            ObjectName = MakeObjectName(Name, "BaseFileDate")
            BaseFileDate = Db.ReadDateTime(ObjectName, Date.MinValue.Ticks)
            If BaseFileDate.Equals(Date.MinValue) Then
                BaseFileDate = Midnight(Now())
                Db.WriteDateTime(MakeObjectName(Name, "BaseFileDate"), BaseFileDate)
            End If
        End Function

        Public Function BaseFileDateTicks() As Long
            BaseFileDateTicks = BaseFileDate().Ticks
        End Function

        Public Function ExportIntervalTicks() As Long
            ' 864000000000 is the number of 100-nanosecond ticks in a day (86,400 s times
            ' 10,000,000), so an interval of 7 gives 6,048,000,000,000.
            ExportIntervalTicks = 864000000000 * FExportInterval
        End Function


        ''' <summary>
        ''' Returns the last six characters of the file name without extension, which ExportFile
        ''' compares with the yyMMdd period string to notice that a new period has begun.
        ''' </summary>
        Public Function DateStringFromName(AFile As FileStream) As String
            Dim FileName As String

            If AFile Is Nothing Then
                Return String.Empty
            End If
            FileName = Path.GetFileNameWithoutExtension(AFile.Name)

            '11/05/2015 -- These files already have a date string at the END of the filename, so
            '    this function is actually returning just the numeric portion of the filename
            '    so that the files can be sorted properly when checking for live files to merge.
            Return FileName.Substring(FileName.Length - 6)

        End Function

        ''' <summary>
        ''' Returns the stream for AFileType that belongs to the period holding ANewDate, opening,
        ''' creating or rotating it as needed, stores it in its owning field and returns Nothing
        ''' when it cannot be opened. Merged plugin output switches the sensor types to
        ''' DataComPlusginSensorDevice. The Analyzer type requires Me to be a TCPConnection.
        ''' </summary>
        Public Function ExportFile(AFileType As HgLoggerFileType, ANewDate As Date) As FileStream

            Dim CurFile As FileStream
            Dim BaseDir As String
            Dim NewDateString As String

            ' Period start = base + floor((date - base) / interval) * interval. Example: interval
            ' 7 days and ANewDate 10 days 5 hours after the base give floor(1.46) = 1, so the file
            ' is named for the base day plus 7. Int floors, so a date before the base falls into
            ' an earlier period.
            NewDateString = New Date(BaseFileDateTicks() + CLng(Int((ANewDate.Ticks - BaseFileDateTicks()) / ExportIntervalTicks())) * ExportIntervalTicks).ToString("yyMMdd")
            Dim fileSensorDevice As uModbus_11301135_Sensors.SensorDevice
            If Enable_DataComPlugin_MergeOutput Then
                fileSensorDevice = DataComPlusginSensorDevice
            Else
                fileSensorDevice = FSensorDevice
            End If

            Select Case AFileType
                Case HgLoggerFileType.Data
                    CurFile = DataFile
                    BaseDir = DataPath
                    BaseDir = Path.Combine(BaseDir, FFilePrefix & NewDateString)

                    BaseDir = Path.ChangeExtension(BaseDir, FFileExtension)

                Case HgLoggerFileType.InternalData
                    CurFile = InternalDataFile
                    ' Internal copies go under AppDataPath in a folder named after the connection,
                    ' apart from the user-chosen DataPath.
                    BaseDir = Path.Combine(AppDataPath, Name)
                    BaseDir = Path.Combine(BaseDir, FFilePrefix & NewDateString)

                    BaseDir = Path.ChangeExtension(BaseDir, FFileExtension)

                Case HgLoggerFileType.Sensor
                    CurFile = fileSensorDevice.SensorFile
                    BaseDir = DataPath
                    BaseDir = Path.Combine(BaseDir, FSensorFilePrefix & NewDateString)

                    BaseDir = Path.ChangeExtension(BaseDir, FFileExtension)

                Case HgLoggerFileType.Analyzer
                    CurFile = DirectCast(Me, TCPConnection).FAnalyzerDevice.SensorFile
                    BaseDir = DataPath
                    BaseDir = Path.Combine(BaseDir, FAnalyzerFilePrefix & NewDateString)

                    BaseDir = Path.ChangeExtension(BaseDir, FFileExtension)


                Case Else
                    CurFile = fileSensorDevice.InternalSensorFile
                    BaseDir = Path.Combine(AppDataPath, Name)
                    BaseDir = Path.Combine(BaseDir, FSensorFilePrefix & NewDateString)

                    BaseDir = Path.ChangeExtension(BaseDir, FFileExtension)


            End Select

            ' No stream yet: an existing file for the period is appended to without a new header,
            ' and a missing one is created, together with its folder, and given a header.
            If CurFile Is Nothing Then
                Try
                    'If, for any reason, this file already exists, open it
                    If File.Exists(BaseDir) Then
                        CurFile = New FileStream(BaseDir, FileMode.Append, FileAccess.Write, FileShare.Read)

                        'If the base directory has yet to be created, create it
                    Else
                        Dim BaseFolder As String = Path.GetDirectoryName(BaseDir)
                        If Not Directory.Exists(BaseFolder) Then
                            Try
                                Directory.CreateDirectory(BaseFolder)
                            Catch
                            End Try
                        End If

                        'Now open the file
                        Try
                            CurFile = New FileStream(BaseDir, FileMode.Create, FileAccess.Write, FileShare.Read)
                            WriteFileHead(AFileType, CurFile, True)
                        Catch
                            CurFile = Nothing
                        End Try
                    End If
                Catch e As Exception
                    Dim Notice As String = e.Message
                    Trace(BaseDir & " could not be opened.")
                    CurFile = Nothing
                End Try
            Else

                ' A stream for an earlier period is closed and replaced by the file for the new
                ' one.
                If Not DateStringFromName(CurFile).Equals(NewDateString) Then
                    CurFile.Close()
                    CurFile.Dispose()
                    Try
                        'If, for any reason, this file already exists, open it
                        If File.Exists(BaseDir) Then
                            CurFile = New FileStream(BaseDir, FileMode.Append, FileAccess.Write, FileShare.Read)

                            'Otherwise create it
                        Else
                            CurFile = New FileStream(BaseDir, FileMode.Create, FileAccess.Write, FileShare.Read)
                            WriteFileHead(AFileType, CurFile, True)
                        End If
                    Catch e As Exception
                        Trace(BaseDir & " could not be opened: " & e.Message)
                        CurFile = Nothing
                    End Try
                End If
            End If

            ' Written back so the next call sees the same stream; a stored Nothing makes the next
            ' call try to open the file again.
            Select Case AFileType
                Case HgLoggerFileType.Data
                    DataFile = CurFile
                Case HgLoggerFileType.InternalData
                    InternalDataFile = CurFile
                Case HgLoggerFileType.Sensor
                    fileSensorDevice.SensorFile = CurFile
                Case HgLoggerFileType.Analyzer
                    DirectCast(Me, TCPConnection).FAnalyzerDevice.SensorFile = CurFile
                Case Else
                    fileSensorDevice.InternalSensorFile = CurFile
            End Select

            Return CurFile
        End Function

        ''' <summary>
        ''' Only sensor and analyzer files get a CSV header; data files hold raw analyzer lines and
        ''' get none.
        ''' </summary>
        Private Sub WriteFileHead(fileType As HgLoggerFileType, ioStream As FileStream, flushFlag As Boolean)
            Select Case fileType
                Case HgLoggerFileType.Sensor, HgLoggerFileType.InternalSensor

                    FileStreamWriteASCIILine(ioStream, "Time," &
                                                   "1130 Denuder temp," &
                                                   "1130 Denuder temp sp. 1," &
                                                   "1130 Denuder temp sp. 2," &
                                                   "1130 Sample line temp," &
                                                   "1130 Sample line temp sp. 1," &
                                                   "1130 Sample line temp sp. 2," &
                                                   "1130 External heater temp," &
                                                   "1130 External heater temp sp. 1," &
                                                   "1130 External heater temp sp. 2," &
                                                   "1130 Case temp," &
                                                   "1130 Case temp sp. 1," &
                                                   "1130 Case temp sp. 2," &
                                                   "1130 Sample flow," &
                                                   "1135 Particulate temp," &
                                                   "1135 Particulate temp sp. 1," &
                                                   "1135 Particulate temp sp. 2," &
                                                   "1135 Pyrolizer temp," &
                                                   "1135 Pyrolizer temp sp. 1," &
                                                   "1135 Pyrolizer temp sp. 2," &
                                                   "1135 Case temp," &
                                                   "1135 Case temp sp. 1," &
                                                   "1135 Case temp sp. 2", flushFlag)

                Case HgLoggerFileType.Analyzer
                    FileStreamWriteASCIILine(ioStream, "Time," &
                                                   "Internal temperature," &
                                                   "Perm source temperature," &
                                                   "Heater A power," &
                                                   "Heater B power," &
                                                   "Lamp DOut," &
                                                   "Lamp current," &
                                                   "Lamp voltage," &
                                                   "Lamp temperature", flushFlag)

            End Select
        End Sub

        ''' <summary>
        ''' Returns the offset kept for the line's source, which is MinValue until a zero time from
        ''' that source has been seen.
        ''' </summary>
        Public Function TimeDifference(ATransmissionLine As AnalyzerTransmissionLine) As TimeSpan
            If ATransmissionLine.Imported Then
                Return ImportTimeDifference
            Else
                Return InstrumentTimeDifference
            End If
        End Function

        ''' <summary>
        ''' Offset = analyzer time minus the computer receive time of the same line; an analyzer
        ''' clock 5 s ahead of the computer gives +5 s.
        ''' </summary>
        Public Sub SetTimeDifference(AnAnalyzerTime As Date, ATransmissionLine As AnalyzerTransmissionLine)
            If ATransmissionLine.Imported Then
                ImportTimeDifference = AnAnalyzerTime - ATransmissionLine.ComputerTime
            Else
                InstrumentTimeDifference = AnAnalyzerTime - ATransmissionLine.ComputerTime
            End If
        End Sub

        ''' <summary>
        ''' Parks a line that has no usable time in the queue for its source until a zero time
        ''' arrives.
        ''' </summary>
        Public Sub EnqueueTransmissionLine(ATransmissionLine As AnalyzerTransmissionLine)
            If ATransmissionLine.Imported Then
                PendingImportLines.Enqueue(ATransmissionLine)
            Else
                PendingTransmissionLines.Enqueue(ATransmissionLine)
            End If
        End Sub
        Public Function ProcessDataComPlugin11301135MergeOutput(strLine As String, connectionForm As ConnectionForm, dbConnection As SQLiteConnection) As Boolean   'process the tokens in the string for each reading

            '@1130,Time,SensorName,Denud_Sp1,DenudA_Act,DenudA_Sp2,Sample_Sp1,Sample_LnAct,Sample_Sp2,Extrnl_Sp1,ExtLnAct,Extrnl_Sp2,Case_Sp1,CaseAct,Case_Sp2,SmplFl/SampleFrequency,*
            '*1135 Sensor last reading parameters

            Dim ReturnValue As Boolean = False
            Dim SensorRecord As RecordSensor = Nothing
            Dim RecordFileType1 As RecordFileType

            If ReadingsParser.CheckDataComPluginSensorMergeOutput(strLine, Name, SensorRecord, RecordFileType1) Then
                'Add this reading to all tables (sensor holder)
                If SensorRecord IsNot Nothing And DataComPlusginSensorDevice IsNot Nothing Then
                    ReturnValue = DataComPlusginSensorDevice.SaveDataComPluginMergeOutput(connectionForm, dbConnection, SensorRecord.RecordingDateTime,
                                                                              SensorRecord.Denuder,
                                                                              SensorRecord.DenuderSp1,
                                                                              SensorRecord.DenuderSp2,
                                                                              SensorRecord.SampleLine,
                                                                              SensorRecord.SampleLineSp1,
                                                                              SensorRecord.SampleLineSp2,
                                                                              SensorRecord.ExternalHeater,
                                                                              SensorRecord.ExternalHeaterSp1,
                                                                              SensorRecord.ExternalHeaterSp2,
                                                                              SensorRecord.Case1130,
                                                                              SensorRecord.Case1130Sp1,
                                                                              SensorRecord.Case1130Sp2,
                                                                              SensorRecord.SampleFlow,
                                                                              SensorRecord.Particulate,
                                                                              SensorRecord.ParticulateSp1,
                                                                              SensorRecord.ParticulateSp2,
                                                                              SensorRecord.Pyrolizer,
                                                                              SensorRecord.PyrolizerSp1,
                                                                              SensorRecord.PyrolizerSp2,
                                                                              SensorRecord.Case1135,
                                                                              SensorRecord.Case1135Sp1,
                                                                              SensorRecord.Case1135Sp2
                                                                         )

                End If
            End If


            Return ReturnValue
        End Function

        ''' <summary>
        ''' Drains TransmissionLines until empty under processLockObj, so only one caller processes
        ''' at a time and lines keep their order. Each line gets an analyzer time before it is
        ''' saved; lines that arrive before any time is known wait in a pending queue. Returns True
        ''' only when more than one line was saved.
        ''' </summary>
        Public Function ProcessTransmissionLines() As Boolean
            Dim QueueCount As Integer = 0

            SyncLock processLockObj

                Dim CurrLine As AnalyzerTransmissionLine = Nothing
                ' One database connection serves every save in the batch.
                Dim DBC As SQLiteConnection = Db.DbConnection(False, True)
                Dim CurrAnalyzerIntervalTime As Date
                Dim ConnForm As ConnectionForm = MainForm.FormByConnection(frmHgLoggerPlus, Me)
                Try

                    While TransmissionLines.TryDequeue(CurrLine)
                        ' Test lines are dropped, and plugin lines bypass the timing logic
                        ' entirely, being saved only when merged output is enabled.
                        If CurrLine.Line.Equals("- Test") Then
                            Continue While
                        ElseIf CurrLine.Line.StartsWith("@1130,") Then
                            If Me.Enable_DataComPlugin_MergeOutput Then
                                Me.ProcessDataComPlugin11301135MergeOutput(CurrLine.Line, ConnForm, DBC)
                            End If
                            Continue While
                        Else

                            Dim CurrZeroTime As Date = Date.MinValue

                            If CurrLine.Line.StartsWith("Start      :") Or CurrLine.Line.StartsWith("Start   :") Then
                                'The line following the start line has no time stamp
                                CurrAnalyzerIntervalTime = Date.MinValue
                            Else
                                CurrAnalyzerIntervalTime = AnalyzerTime(CurrLine.Line)
                            End If

                            ' A stamped line updates the running analyzer time; only the listed
                            ' activities count as a zero time, which fixes the offset and flushes
                            ' the pending queue.
                            If Not CurrAnalyzerIntervalTime.Equals(Date.MinValue) Then
                                'Remember the analyzer time; some activities mark the zero time.
                                previousAnalyserTime = CurrAnalyzerIntervalTime
                                Select Case AnalyzerActivity(CurrLine.Line).ToLower()
                                    Case "cln", "cont", "zero", "span", "meas", "bkth", "recy", "s+sp", "setup_calibration"
                                        CurrZeroTime = CurrAnalyzerIntervalTime
                                    Case Else
                                End Select
                            End If

                            TimeDifference(CurrLine)
                            ' Without a zero time a line either waits, when no time is known yet,
                            ' or is saved 2 ms after the previous time: previous time T gives
                            ' T+2ms, and the next unstamped line T+4ms. A stamped line that is not
                            ' a zero time also lands here, so it is saved at its own stamp plus 2
                            ' ms.
                            If CurrZeroTime.Equals(Date.MinValue) Then
                                If previousAnalyserTime.Equals(Date.MinValue) Then
                                    EnqueueTransmissionLine(CurrLine)
                                Else
                                    previousAnalyserTime = previousAnalyserTime.AddSeconds(0.002)
                                    SaveTransmissionLine(CurrLine.Line, previousAnalyserTime, CurrLine.ComputerTime, DBC, CurrLine.Imported)
                                    QueueCount = QueueCount + 1
                                End If
                            Else
                                'We can now set the analyzer time - we know it's at the 2ms interval when it sends the
                                'zero time.
                                SetTimeDifference(CurrZeroTime, CurrLine)

                                ' Pending lines are backdated in 2 ms steps so the last one sits 2
                                ' ms before the zero time. Example: three waiting lines and zero
                                ' time Z give Z-6ms, Z-4ms and Z-2ms, then the current line is
                                ' saved at its own stamp Z. Only the queue for the current line's
                                ' source is flushed.
                                Dim QueuedLine As AnalyzerTransmissionLine = Nothing
                                If CurrLine.Imported Then

                                    Dim TLineCount As Integer = PendingImportLines.Count
                                    While PendingImportLines.TryDequeue(QueuedLine)
                                        CurrAnalyzerIntervalTime = (CurrZeroTime.AddSeconds(-0.002 * TLineCount))
                                        TLineCount = TLineCount - 1
                                        SaveTransmissionLine(QueuedLine.Line, CurrAnalyzerIntervalTime, QueuedLine.ComputerTime, DBC, CurrLine.Imported)
                                        QueueCount = QueueCount + 1

                                    End While
                                Else

                                    'Pending lines are written at 2ms intervals before the zero time.
                                    Dim TLineCount As Integer = PendingTransmissionLines.Count
                                    While PendingTransmissionLines.TryDequeue(QueuedLine)
                                        CurrAnalyzerIntervalTime = (CurrZeroTime.AddSeconds(-0.002 * TLineCount))
                                        TLineCount = TLineCount - 1
                                        SaveTransmissionLine(QueuedLine.Line, CurrAnalyzerIntervalTime, QueuedLine.ComputerTime, DBC, CurrLine.Imported)
                                        QueueCount = QueueCount + 1
                                    End While
                                End If
                                ' The stamp is parsed again because CurrAnalyzerIntervalTime was
                                ' overwritten by the backdating loop.
                                CurrAnalyzerIntervalTime = AnalyzerTime(CurrLine.Line)
                                SaveTransmissionLine(CurrLine.Line, CurrAnalyzerIntervalTime, CurrLine.ComputerTime, DBC, CurrLine.Imported)
                                QueueCount = QueueCount + 1
                            End If

                        End If

                    End While

                Finally
                    ' The database connection goes to Db.CleanUpConnection even when processing
                    ' throws.
                    Db.CleanUpConnection(DBC)

                    ' Exactly one saved line queues NewLineOf_Measurements_Coming and a grid
                    ' update on the form thread instead of reporting True.
                    If QueueCount = 1 Then
                        'Presently a hack to prevent the first transmission line of a clean cartridge causes all displayed values
                        'to be reset to zero.
                        ConnForm.BeginInvoke(New Action(AddressOf ConnForm.NewLineOf_Measurements_Coming))
                        ConnForm.BeginInvoke(New Action(Of DataGridView)(AddressOf ConnForm.UpdateDataInGrid), ConnForm.grdConnection2537)

                    End If
                End Try
            End SyncLock

            Return QueueCount > 1
        End Function

        ''' <summary>
        ''' Applies the same per-line rules as ProcessTransmissionLines without taking
        ''' processLockObj. The previous analyzer time is a local, so each call starts with no known
        ''' time and unstamped lines before the first stamp in that call go to the pending queues.
        ''' </summary>
        Public Function OldProcessTransmissionLines() As Boolean
            Dim QueueCount As Integer = 0
            Dim CurrLine As AnalyzerTransmissionLine = Nothing
            Dim DBC As SQLiteConnection = Db.DbConnection(False, True)
            Dim CurrentTime As Date
            Dim PreviousAnalyzerTime As Date = Date.MinValue
            Dim ConnForm As ConnectionForm = MainForm.FormByConnection(frmHgLoggerPlus, Me)
            'Process at most 500 lines per call.

            Try

                For J As Integer = 1 To 500
                    If Not TransmissionLines.TryDequeue(CurrLine) Then
                        ' An empty queue ends the call early with the same return rule.
                        Return QueueCount > 1
                    ElseIf CurrLine.Line.Equals("- Test") Then
                        Continue For
                    ElseIf CurrLine.Line.StartsWith("@1130,") Then
                        If Me.Enable_DataComPlugin_MergeOutput Then
                            Me.ProcessDataComPlugin11301135MergeOutput(CurrLine.Line, ConnForm, DBC)
                        End If
                        Continue For
                    Else

                        Dim zeroTime As Date = Date.MinValue

                        If CurrLine.Line.StartsWith("Start      :") Or CurrLine.Line.StartsWith("Start   :") Then
                            'The line following the start line has no time stamp
                            CurrentTime = Date.MinValue
                        Else
                            CurrentTime = AnalyzerTime(CurrLine.Line)
                        End If

                        If Not CurrentTime.Equals(Date.MinValue) Then
                            PreviousAnalyzerTime = CurrentTime
                            Select Case AnalyzerActivity(CurrLine.Line).ToLower()
                                Case "cln", "cont", "zero", "span", "meas", "bkth", "recy", "s+sp", "setup_calibration"
                                    zeroTime = CurrentTime
                                Case Else
                            End Select
                        End If
                        TimeDifference(CurrLine)
                        If zeroTime.Equals(Date.MinValue) Then

                            If PreviousAnalyzerTime.Equals(Date.MinValue) Then
                                'Queue pending until a zero time is reached
                                EnqueueTransmissionLine(CurrLine)
                            Else

                                PreviousAnalyzerTime = PreviousAnalyzerTime.AddSeconds(0.002)
                                SaveTransmissionLine(CurrLine.Line, PreviousAnalyzerTime, CurrLine.ComputerTime, DBC, CurrLine.Imported)
                                QueueCount = QueueCount + 1
                            End If

                        Else
                            'We can now set the analyzer time - we know it's at the 2ms interval when it sends the
                            'zero time.
                            SetTimeDifference(zeroTime, CurrLine)

                            Dim queuedLine As AnalyzerTransmissionLine = Nothing
                            If CurrLine.Imported Then
                                Dim TLineCount As Integer = PendingImportLines.Count
                                While PendingImportLines.TryDequeue(queuedLine)
                                    CurrentTime = zeroTime.AddSeconds(-0.002 * TLineCount)
                                    TLineCount = TLineCount - 1
                                    SaveTransmissionLine(queuedLine.Line, CurrentTime, queuedLine.ComputerTime, DBC, CurrLine.Imported)
                                    QueueCount = QueueCount + 1
                                End While
                            Else
                                Dim TLineCount As Integer = PendingTransmissionLines.Count
                                While PendingTransmissionLines.TryDequeue(queuedLine)
                                    CurrentTime = zeroTime.AddSeconds(-0.002 * TLineCount)
                                    TLineCount = TLineCount - 1
                                    SaveTransmissionLine(queuedLine.Line, CurrentTime, queuedLine.ComputerTime, DBC, CurrLine.Imported)
                                    QueueCount = QueueCount + 1
                                End While
                            End If
                            CurrentTime = AnalyzerTime(CurrLine.Line)
                            SaveTransmissionLine(CurrLine.Line, CurrentTime, CurrLine.ComputerTime, DBC, CurrLine.Imported)
                            QueueCount = QueueCount + 1

                        End If
                    End If

                Next

            Finally
                Db.CleanUpConnection(DBC)

                If QueueCount = 1 Then
                    'Presently a hack to prevent the first transmission line of a clean cartridge causes all displayed values
                    'to be reset to zero.
                    ConnForm.BeginInvoke(New Action(AddressOf ConnForm.NewLineOf_Measurements_Coming))
                    ConnForm.BeginInvoke(New Action(Of DataGridView)(AddressOf ConnForm.UpdateDataInGrid), ConnForm.grdConnection2537)

                End If

            End Try


            Return QueueCount > 1
        End Function

        ''' <summary>
        ''' Persists one analyzer line: writes it to the public and internal data files for its
        ''' analyzer-time period, posts it to the Readings table with both times as ticks, then
        ''' either updates calibration values or parses it into a Measurement. Blank lines are
        ''' ignored. The Measurement reuses the reading's ID, so the two rows share one key.
        ''' </summary>
        Public Sub SaveTransmissionLine(ALine As String, AnAnalyzerTime As Date, AComputerTime As Date,
                                        ADBConnection As SQLiteConnection, AnImport As Boolean)
            Dim M As Measurement
            Dim Smp As String
            Dim NewID As Guid
            Dim ItemProps As String
            If String.IsNullOrEmpty(ALine.Trim()) Then
                Return
            End If

            If frmHgLoggerPlus.InvokeRequired = False Then
                'Only update from the form's own thread
                LastRxTime = AComputerTime
                Try
                    frmHgLoggerPlus.BeginInvoke(New Action(AddressOf frmHgLoggerPlus.RefreshSystemProperties))
                Catch

                End Try

            End If
            ' Files are chosen by analyzer time, not computer time, so backdated lines land in the
            ' period their time belongs to.
            FileStreamWriteASCIILine(ExportFile(HgLoggerFileType.Data, AnAnalyzerTime), ALine, True)
            FileStreamWriteASCIILine(ExportFile(HgLoggerFileType.InternalData, AnAnalyzerTime), ALine, True)

            ' PostData quotes the text itself.
            Smp = ALine

            NewID = Guid.NewGuid()
            Try

                ' A failure posting the raw reading is swallowed; the later parsing still goes
                ' ahead.
                Db.PostData(ADBConnection, "Readings", {"ID", "Name", "InstrumentRxTimeLocal", "ComputerRxTimeLocal", "TransmissionLine"},
                         {NewID, Name, AnAnalyzerTime.Ticks, AComputerTime.Ticks, Smp})
            Catch e As Exception
                Dim Notice As String = e.Message
            End Try
            Try


                ' Lines shorter than 12 characters throw here and the outer Catch ends the method,
                ' so such lines are only written to files and the Readings table. For a
                ' CALIBRATION line the serial number is the trimmed text between "S/N:" and "H/W".
                If ALine.Substring(0, 12).Equals("CALIBRATION:", StringComparison.OrdinalIgnoreCase) Then
                    Dim P As Integer
                    Dim SN As String
                    P = ALine.IndexOf("S/N:") + 4
                    SN = ALine.Substring(P)
                    P = SN.IndexOf("H/W")
                    SN = SN.Substring(0, P).Trim

                    SetSerialNumber(SN)
                End If

                ' Lines under 80 characters may carry calibration values. A SPAN line decides, by
                ' containing " B ", whether the following values go to the B or the A fields;
                ' BlCorr, PkWid and RespFctr lines hold their number in columns 33 to 39, read
                ' with a period decimal separator. None of these lines becomes a Measurement.
                If ALine.Length < 80 Then
                    If ALine.IndexOf("SPAN:", StringComparison.OrdinalIgnoreCase) > -1 Then
                        IsCartBLine = ALine.IndexOf(" B ") > -1
                        Return

                    ElseIf ALine.IndexOf("BlCorr ", StringComparison.OrdinalIgnoreCase) > -1 Then
                        ' A line shorter than 40 characters throws here, and the outer Catch
                        ' leaves the value unchanged.
                        Dim SmpBaselineCorrection As String = ALine.Substring(33, 7)
                        SmpBaselineCorrection = SmpBaselineCorrection.Trim
                        If IsCartBLine Then
                            FBaselineCorrectionB = StringToDouble(SmpBaselineCorrection, GetPeriodDecimalSeparatorCulture())
                        Else
                            FBaselineCorrectionA = StringToDouble(SmpBaselineCorrection, GetPeriodDecimalSeparatorCulture())
                        End If
                        Return

                    ElseIf ALine.IndexOf("PkWid ", StringComparison.OrdinalIgnoreCase) > -1 Then
                        Dim SmpPeakWidth As String = ALine.Substring(33, 7)
                        SmpPeakWidth = SmpPeakWidth.Trim
                        If IsCartBLine Then
                            FPeakWidthB = StringToDouble(SmpPeakWidth, GetPeriodDecimalSeparatorCulture())
                        Else
                            FPeakWidthA = StringToDouble(SmpPeakWidth, GetPeriodDecimalSeparatorCulture())
                        End If
                        Return

                    ElseIf ALine.IndexOf("RespFctr", StringComparison.OrdinalIgnoreCase) > -1 Then
                        Dim SmpResponseFactor As String = ALine.Substring(33, 7)
                        SmpResponseFactor = SmpResponseFactor.Trim
                        If IsCartBLine Then
                            FResponseFactorB = StringToDouble(SmpResponseFactor, GetPeriodDecimalSeparatorCulture())
                        Else
                            FResponseFactorA = StringToDouble(SmpResponseFactor, GetPeriodDecimalSeparatorCulture())
                        End If
                        Return
                    End If
                End If

                ' Header-like lines are skipped: those starting with two spaces and "Date", those
                ' containing ": " and those containing "Time".
                If ALine.Substring(0, 6).Equals(Space(2) & "Date", StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If
                If ALine.IndexOf(":" & Space(1)) > -1 Then
                    Return
                End If
                If ALine.IndexOf("Time", StringComparison.OrdinalIgnoreCase) > -1 Then
                    Return
                End If

                ALine = ALine.Trim()

                ' After trimming, lines shorter than LengthOfShortReadings are not turned into
                ' measurements.
                If ALine.Length < HgLoggerPlusUtilities.Constants.LengthOfShortReadings Then
                    Return
                End If

                M = New Measurement()
                M.ID = NewID
                M.Label = Description

                ItemProps = ""

                ' A parse failure is ignored; the Measurement is still posted with whatever fields
                ' were filled.
                Try
                    M.LoadFromASCIITransmission(Name, M.Label, ALine, AComputerTime)
                Catch

                End Try

                M.Post(ADBConnection)

                LastMeasurementID = M.ID
            Catch e As Exception
                Dim NoticeMsg As String = e.Message
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Connection over a local COM port; it adds the port name and baud rate, owns the SerialPort
    ''' and reads CR LF terminated lines from it.
    ''' </summary>
    <DefaultProperty("Name")>
    Public Class SerialConnection
        Inherits Connection

#Region "Variables used to initialize the serial connection"
        Protected FCOMPort As String
        Protected FBaudrate As Baudrate2537 = Baudrate2537.Baud9600
        Public Port As SerialPort
        Public LastRx As Date
        Private ReadBuffer As Byte()
        Private ReceivedLine As String
#End Region

        ''' <summary>
        ''' Connected simply mirrors whether the SerialPort exists and is open.
        ''' </summary>
        Public Overrides ReadOnly Property Connected() As Boolean
            Get
                Connected = False

                If Port Is Nothing Then
                    Return False
                End If
                Return Port.IsOpen
            End Get
        End Property
        'COMPort may not be modified while the connection is enabled.

        <CategoryAttribute("2537 Serial"),
         TypeConverter(GetType(COMPortConverter)),
         DescriptionAttribute("Choose from available free COM ports. If a COM port is used by another connection, and that connection is enabled, its port won't be listed.")>
        Public Property COMPort As String
            Get
                Return FCOMPort
            End Get
            Set(value As String)

                ' Longer values go through COMPortID. While disabled any value is stored, since no
                ' port is open; while enabled it must pass IsCOMPortValid for this connection, and
                ' a live connection then runs Update to reopen on the new port. Rejected values
                ' are ignored.
                If value.Length > 5 Then
                    value = COMPortID(value)
                End If

                If FCOMPort.Equals(value, StringComparison.OrdinalIgnoreCase) Then
                    Return
                ElseIf Updating(Me) Then
                    FCOMPort = value
                Else

                    If Not Enabled Then
                        FCOMPort = value
                    Else

                        If IsCOMPortValid(value, CType(ProxyFor, SerialConnection)) Then
                            FCOMPort = value
                            If Not Proxy Then Update()
                        End If
                    End If
                End If
            End Set
        End Property

        '2537 baudrate can be changed while the connection is enabled
        <CategoryAttribute("2537 Serial"),
         DefaultValue(Baudrate2537.Baud9600),
         DescriptionAttribute("Baud rate between 2400 and 9600.")>
        Public Property Baudrate As Baudrate2537
            Get
                Return FBaudrate
            End Get
            Set(value As Baudrate2537)
                ' A change on a live connection runs Update, which rebuilds the port at the new
                ' rate.
                If FBaudrate = value Then
                    Return
                ElseIf Updating(Me) Then
                    FBaudrate = value
                Else
                    FBaudrate = value
                    If Not Proxy Then Update()
                End If
            End Set
        End Property

        ''' <summary>
        ''' FirstValidCOMPort test-opens ports even for a proxy; only the read buffer is skipped for
        ''' proxies.
        ''' </summary>
        Private Sub Init()
            BeginUpdate(Me)
            Try

                FHardware = eHardware.hw2537Serial
                FCOMPort = FirstValidCOMPort()
                FBaudrate = Baudrate2537.Baud9600
                If Proxy Then Return


                ReadBuffer = New Byte(4096) {}

            Finally
                EndUpdate(Me)
            End Try
        End Sub

        Public Sub New(AProxyFor As SerialConnection)
            ProxyFor = AProxyFor
            Proxy = True
            Init()
        End Sub

        Public Sub New()
            ProxyFor = Me
            Init()
        End Sub

        ''' <summary>
        ''' Writes the configuration row; IPAddress and TCPPort are left empty for serial links, and
        ''' proxies are never saved.
        ''' </summary>
        Public Overloads Shared Sub Post(Sender As SerialConnection, Optional AConnection As SQLiteConnection = Nothing)
            If Sender.Proxy Then
                Return
            End If

            Db.PostConfig(AConnection, "SerialConnections",
                       {"Name", "Hardware",
                        "Enabled", "Paused",
                        "COMPort", "Baudrate", "IPAddress", "TCPPort",
                        "DataPath", "FilePrefix", "SensorFilePrefix", "FileExtension", "ExportInterval", "COMPort1130",
                        "Has1135", "EnableDataComPlugin"},
                       {Sender.Name, CInt(Sender.Hardware),
                        Sender.Enabled, Sender.Paused,
                        Sender.COMPort, CInt(Sender.Baudrate), "", "",
                        Sender.DataPath, Sender.FilePrefix, Sender.SensorFilePrefix, Sender.FileExtension, Sender.ExportInterval, Sender.FCOMPort1130,
                        Sender.FHas1135, Sender.FEnableDataComPlugin})
        End Sub

        Public Overloads Sub Post(Optional AConnection As SQLiteConnection = Nothing)
            If Proxy Then
                Return
            End If
            Post(Me, AConnection)
        End Sub

        ''' <summary>
        ''' Reads columns by position through PostInc: name, hardware, enabled, paused, COM port,
        ''' baud rate, data path, the two prefixes, extension, interval, 1130 port, Has1135, two TCP
        ''' columns skipped here, then the plugin flag; the query must return them in that order.
        ''' Setters that honour Updating skip their checks, and Update afterwards opens the port
        ''' with the loaded settings.
        ''' </summary>
        Public Overloads Shared Sub Load(Sender As SerialConnection, AReader As SQLiteDataReader)
            Dim I As Integer

            If Sender.Proxy Then
                Return
            End If

            BeginUpdate(Sender)
            Try
                I = 0
                Sender.Name = Db.DBStringDef(AReader, PostInc(I), "-")

                Sender.Hardware = CType(Db.DBInt32Def(AReader, PostInc(I), 0), eHardware)
                Sender.Enabled = IntegerToBoolean(Db.DBInt32Def(AReader, PostInc(I), Int32.MinValue))
                Sender.Paused = IntegerToBoolean(AReader.GetInt32(PostInc(I)))
                Sender.COMPort = Db.DBStringDef(AReader, PostInc(I), "")
                Sender.Baudrate = CType(Db.DBInt32Def(AReader, PostInc(I), 9600), Baudrate2537)
                Dim pathForNewConn As String = Path.Combine(DocumentsDir, Sender.Name)
                Sender.DataPath = Db.DBStringDef(AReader, PostInc(I), pathForNewConn)
                Sender.FilePrefix = Db.DBStringDef(AReader, PostInc(I), "TK")
                Sender.SensorFilePrefix = Db.DBStringDef(AReader, PostInc(I), "S")
                Sender.FileExtension = Db.DBStringDef(AReader, PostInc(I), "txt")
                Sender.ExportInterval = Db.DBInt32Def(AReader, PostInc(I), 1)
                Sender.FCOMPort1130 = Db.DBStringDef(AReader, PostInc(I), "-")
                Sender.FHas1135 = IntegerToBoolean(Db.DBInt32Def(AReader, PostInc(I), Int32.MinValue))
                PostInc(I)
                PostInc(I)
                Sender.FEnableDataComPlugin = IntegerToBoolean(Db.DBInt32Def(AReader, PostInc(I), Int32.MinValue))
            Finally
                EndUpdate(Sender)
            End Try

            Sender.Update()
        End Sub

        Public Overloads Sub Load(AReader As SQLiteDataReader)
            If Proxy Then
                Return
            End If
            Load(Me, AReader)
        End Sub

        ''' <summary>
        ''' Copies settings and shares the source's file streams and sensor device objects instead
        ''' of opening new ones; a live connection then runs Update.
        ''' </summary>
        Public Overrides Sub Assign(AConnection As Connection)
            Dim C2537 As SerialConnection
            MyBase.Assign(AConnection)
            BeginUpdate(Me)
            Try
                C2537 = CType(AConnection, SerialConnection)
                FCOMPort = C2537.COMPort
                FBaudrate = C2537.Baudrate
                FDataPath = C2537.DataPath
                FFilePrefix = C2537.FilePrefix
                FSensorFilePrefix = C2537.SensorFilePrefix
                FFileExtension = C2537.FileExtension
                FExportInterval = C2537.ExportInterval
                FCOMPort1130 = C2537.FCOMPort1130
                FHas1135 = C2537.FHas1135
                InternalDataFile = AConnection.InternalDataFile
                DataFile = AConnection.DataFile
                FSensorDevice = AConnection.FSensorDevice
                FEnableDataComPlugin = AConnection.FEnableDataComPlugin

            Finally
                EndUpdate(Me)
            End Try
            If Not Proxy Then Update()
        End Sub

        ''' <summary>
        ''' Rebuilds the hardware from scratch: close, a new SerialPort with the current settings,
        ''' sensor device refresh, then a reopen when enabled and not paused. Proxies return
        ''' immediately.
        ''' </summary>
        Public Overrides Sub Update()
            If Proxy Then
                Return
            End If
            ' Closing first means every Update reopens the port, even for a change such as the
            ' baud rate.
            Close()
            InitPort()
            MyBase.Update()

            If Enabled AndAlso Not Paused Then
                Open()
                ' FFaulted is taken from the port state after Open, overriding whatever Open set.
                FFaulted = Not Port.IsOpen
            End If

            ' The status handler is queued on the form thread, so Update can run from any thread.
            frmHgLoggerPlus.BeginInvoke(New ConnectionStatusChanged(AddressOf frmHgLoggerPlus.ConnectionStatusChangedHandler), Me)
        End Sub

        Public Overrides Sub ResetPort()
            Port.DiscardInBuffer()
        End Sub

        ''' <summary>
        ''' Creates a new SerialPort on each call. NewLine is CR LF to match the ReadLine calls in
        ''' DataReceived; an empty port name keeps the SerialPort default.
        ''' </summary>
        Public Sub InitPort()
            If Proxy Then
                Return
            End If

            Port = New SerialPort()
            Try
                Port.ReceivedBytesThreshold = 1
            Catch ex As NotImplementedException
                ' Mono has no setter for it; 1 is the default.
            End Try
            Port.DataBits = 8
            Port.Parity = Parity.None
            Port.StopBits = StopBits.One
            Port.ReadTimeout = 200
            Port.WriteTimeout = 200
            Port.ReadBufferSize = 102400
            Port.WriteBufferSize = 102400
            Port.DtrEnable = True
            Port.RtsEnable = True
            Port.NewLine = vbCrLf

            AddHandler Port.DataReceived, AddressOf DataReceived

            If Not String.IsNullOrEmpty(FCOMPort) Then
                Port.PortName = COMPort
            End If

            Port.BaudRate = Baudrate
        End Sub

        ''' <summary>
        ''' Opens the port, drops anything buffered from before, then starts the sensor device
        ''' through the base; any failure marks the connection faulted instead of throwing.
        ''' </summary>
        Public Overrides Sub Open()
            Try
                FFaulted = False
                Port.Open()
                Port.DiscardInBuffer()
                MyBase.Open()
            Catch e As Exception
                Trace("SerialConnection.Open failed")
                FFaulted = True
            End Try
        End Sub

        Public Overrides Function IsOpen() As Boolean
            Return Port.IsOpen
        End Function

        ''' <summary>
        ''' Port first, then files and sensor device; exceptions are swallowed so Update can always
        ''' continue.
        ''' </summary>
        Public Overrides Sub Close()
            Try
                DelayedClose(Port)
                MyBase.Close()
            Catch
            End Try
        End Sub

        Private ReadOnly comPortLockObj As New Object

        ''' <summary>
        ''' Runs on the SerialPort event thread. The lock keeps two events from reading at once, and
        ''' lines are read until a read times out, which ends the burst.
        ''' </summary>
        Private Sub DataReceived(Sender As Object, e As SerialDataReceivedEventArgs)
            SyncLock comPortLockObj
                Dim serPort = DirectCast(Sender, SerialPort)
                ' The shorter timeout stays on this port after the handler, so later ReadLine
                ' calls on it also give up after 10 ms.
                serPort.ReadTimeout = 10
                Dim noMoreData = False
                While Not noMoreData
                    Try
                        ProcessReceivedData(serPort.ReadLine())
                    Catch ex As TimeoutException
                        noMoreData = True
                    End Try
                End While
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Connection to an analyzer over TCP through Servers.TCPMaster; it adds address and port, an
    ''' AnalyzerDevice whose file ExportFile serves for the Analyzer type, a connect flag set by the
    ''' socket's connect event and a watchdog that restarts a dropped link.
    ''' </summary>
    <DefaultProperty("Name")>
    Public Class TCPConnection
        Inherits Connection

#Region "Variables used to initialize the TCP/IP connection"
        Public FIPAddress As IPAddress
        Public FTCPPort As UShort
        Public FAnalyzerDevice As uModbus.AnalyzerDevice = Nothing
        Public Port As Servers.TCPMaster
        Public FIsOpen As Boolean
        Public LastRx As Date
        Private ReadBuffer As Byte()
        Private ReceivedLine As String
#End Region

#Region "Watchdog code"

        Private _SaveAncillaryData As Boolean = True
        ''' <summary>
        ''' Counts CheckWatchDog calls since the last link check.
        ''' </summary>
        Private _watchDogTriggerTicker As Integer = 0
        ''' <summary>
        ''' The link is checked once the counter exceeds this, that is on every 21st call.
        ''' </summary>
        Private Const WatchDogMaxTimeInterval As Integer = 20

#End Region
#Region "TCP Connect"
        Private Function IsTCPConnected() As Boolean
            ' A live link also clears FFaulted.
            Dim isConnected = Port.CheckTCPConnectionStatus()
            If isConnected Then
                Me.FFaulted = False

            End If

            Return isConnected
        End Function
        ''' <summary>
        ''' Meant to be called periodically. Each call counts up; when the count exceeds
        ''' WatchDogMaxTimeInterval it resets and checks the socket, and a link that is down while
        ''' not paused is restarted. The ByRef flags report whether a check happened and whether it
        ''' found the link down.
        ''' </summary>
        Public Sub CheckWatchDog(ByRef watchDogTriggered As Boolean, ByRef tcpFaulted As Boolean)
            watchDogTriggered = False
            tcpFaulted = False
            Me._watchDogTriggerTicker += 1

            If Me._watchDogTriggerTicker > WatchDogMaxTimeInterval Then
                watchDogTriggered = True

                Me._watchDogTriggerTicker = 0
                ' A paused link is not restarted, so a deliberate pause is left alone.
                If IsTCPConnected() = False AndAlso Me.Paused = False Then
                    tcpFaulted = True
                    Me.ResetAllConnections()  'Independently reset all connections
                End If
            End If
        End Sub


        ''' <summary>
        ''' Pausing runs Update, which closes the link, and unpausing runs Update again, which
        ''' reopens it. The one-second Sleep blocks the calling thread.
        ''' </summary>
        Private Sub ResetAllConnections()
            Me.Paused = True
            System.Threading.Thread.Sleep(1000)
            Me.Paused = False
        End Sub

#End Region

        ''' <summary>
        ''' Reflects FIsOpen, which only the connect event sets, rather than just the presence of a
        ''' TCPMaster.
        ''' </summary>
        Public Overrides ReadOnly Property Connected() As Boolean
            Get
                Connected = False

                If Port Is Nothing Then
                    Return False
                End If

                Return Me.FIsOpen
            End Get
        End Property

#Region "TCP Properties"

        <CategoryAttribute("2537 TCP"),
         DescriptionAttribute("Set IP address of analyzer. ")>
        Public Property AnalyzerIPAddress As String
            Get
                ' With no address yet the getter assigns loopback, so InitPort always has a
                ' target.
                If IsNothing(FIPAddress) Then FIPAddress = IPAddress.Parse("127.0.0.1")
                Return FIPAddress.ToString()
            End Get
            Set(value As String)
                ' An IP literal is taken directly; anything else is resolved by DNS and the first
                ' returned address used. A live TCPMaster gets the new address but does not
                ' reconnect here. A failed lookup shows a message box and keeps the old address.
                If Servers.IsValidIPAddress(value) Then
                    IPAddress.TryParse(value, Me.FIPAddress)

                    If Not IsNothing(Me.Port) Then
                        Me.Port.FRemoteIPAddress = Me.FIPAddress
                    End If
                Else
                    Try
                        'Dns.GetHostByName() and Dns.Resolve() is deprecated!
                        Dim ipEntry As IPHostEntry = Nothing
                        ipEntry = Dns.GetHostEntry(value)

                        If Not IsNothing(ipEntry) AndAlso ipEntry.AddressList.Length > 0 Then
                            Me.FIPAddress = ipEntry.AddressList(0)

                            If Not IsNothing(Me.Port) Then
                                Me.Port.FRemoteIPAddress = Me.FIPAddress
                            End If
                        End If
                    Catch ex As System.Exception
                        MsgBox("Invalid IP Address or Domain name", MsgBoxStyle.Exclamation, "Invalid IP address")
                    End Try
                End If
            End Set
        End Property

        <CategoryAttribute("2537 TCP"),
         DescriptionAttribute("TCP port")>
        Public Property TCPPort As UShort
            Get
                Return FTCPPort
            End Get
            Set(value As UShort)
                ' Stored and passed to an existing TCPMaster without reconnecting.
                FTCPPort = value
                If Not IsNothing(Port) Then
                    Me.Port.FRemotePort = Me.FTCPPort
                End If
            End Set
        End Property

#Region "Property SaveAncialaryData As Boolean"

        <CategoryAttribute("Global"),
         DescriptionAttribute("Save Ancillary Data")>
        Public Property SaveAncillaryData() As Boolean
            Get
                Return _SaveAncillaryData
            End Get
            Set(value As Boolean)
                Me._SaveAncillaryData = value
            End Set
        End Property

#End Region 'Property SaveAncialaryData As Boolean

#End Region 'TCP Properties

        ''' <summary>
        ''' Proxies keep the default hardware and port but get no read buffer.
        ''' </summary>
        Private Sub Init()
            BeginUpdate(Me)
            Try

                FHardware = eHardware.hw2537TCP
                FTCPPort = Servers.DefaultReadingsServerPort ' default value
                If Proxy Then Return
                ReadBuffer = New Byte(4096) {}

            Finally
                EndUpdate(Me)
            End Try
        End Sub

        Public Sub New(AProxyFor As TCPConnection)
            ProxyFor = AProxyFor
            Proxy = True
            FIsOpen = False
            Init()
        End Sub

        Public Sub New()
            ProxyFor = Me
            FIsOpen = False
            Init()
        End Sub

        ''' <summary>
        ''' Uses the serial table; COMPort and Baudrate are written as empty and 0, and the TCP port
        ''' is stored as text.
        ''' </summary>
        Public Overloads Shared Sub Post(Sender As TCPConnection, Optional AConnection As SQLiteConnection = Nothing)
            If Sender.Proxy Then
                Return
            End If

            Db.PostConfig(AConnection, "SerialConnections",
                       {"Name", "Hardware",
                        "Enabled", "Paused",
                        "COMPort", "Baudrate", "IPAddress", "TCPPort",
                        "DataPath", "FilePrefix", "SensorFilePrefix", "FileExtension", "ExportInterval", "COMPort1130",
                        "Has1135", "EnableDataComPlugin"},
                       {Sender.Name, CInt(Sender.Hardware),
                        Sender.Enabled, Sender.Paused,
                        "", 0, Sender.FIPAddress.ToString, Sender.FTCPPort.ToString,
                        Sender.DataPath, Sender.FilePrefix, Sender.SensorFilePrefix, Sender.FileExtension, Sender.ExportInterval, Sender.FCOMPort1130,
                        Sender.FHas1135, Sender.FEnableDataComPlugin})
        End Sub

        Public Overloads Sub Post(Optional AConnection As SQLiteConnection = Nothing)
            If Proxy Then
                Return
            End If
            Post(Me, AConnection)
        End Sub

        ''' <summary>
        ''' Same column order as SerialConnection.Load: the COM port and baud rate columns are read
        ''' and discarded, and the two TCP columns supply the address and port. A failed TryParse
        ''' leaves the address Nothing or the port 0. No Update is run here.
        ''' </summary>
        Public Overloads Shared Sub Load(Sender As TCPConnection, AReader As SQLiteDataReader)
            Dim I As Integer

            If Sender.Proxy Then
                Return
            End If

            BeginUpdate(Sender)
            Try
                I = 0
                Sender.Name = Db.DBStringDef(AReader, PostInc(I), "-")

                Sender.Hardware = CType(Db.DBInt32Def(AReader, PostInc(I), 0), eHardware)
                Sender.Enabled = IntegerToBoolean(Db.DBInt32Def(AReader, PostInc(I), Int32.MinValue))
                Sender.Paused = IntegerToBoolean(AReader.GetInt32(PostInc(I)))
                Call Db.DBStringDef(AReader, PostInc(I), "")
                Call Db.DBInt32Def(AReader, PostInc(I), 9600)
                Dim pathForNewConn As String = Path.Combine(DocumentsDir, Sender.Name)
                Sender.DataPath = Db.DBStringDef(AReader, PostInc(I), pathForNewConn)
                Sender.FilePrefix = Db.DBStringDef(AReader, PostInc(I), "TK")
                Sender.SensorFilePrefix = Db.DBStringDef(AReader, PostInc(I), "S")
                Sender.FileExtension = Db.DBStringDef(AReader, PostInc(I), "txt")
                Sender.ExportInterval = Db.DBInt32Def(AReader, PostInc(I), 1)
                Sender.FCOMPort1130 = Db.DBStringDef(AReader, PostInc(I), "-")
                Sender.FHas1135 = IntegerToBoolean(Db.DBInt32Def(AReader, PostInc(I), Int32.MinValue))
                IPAddress.TryParse(Db.DBStringDef(AReader, PostInc(I), ""), Sender.FIPAddress)

                UShort.TryParse(Db.DBStringDef(AReader, PostInc(I), ""), Sender.FTCPPort)

                Sender.FEnableDataComPlugin = IntegerToBoolean(Db.DBInt32Def(AReader, PostInc(I), Int32.MinValue))
            Finally
                EndUpdate(Sender)
            End Try
        End Sub

        Public Overloads Sub Load(AReader As SQLiteDataReader)
            If Proxy Then
                Return
            End If
            Load(Me, AReader)
        End Sub

        ''' <summary>
        ''' Copies settings and shares the streams and sensor device of the source; FIsOpen is
        ''' cleared because this object has not connected. No Update is run.
        ''' </summary>
        Public Overrides Sub Assign(AConnection As Connection)
            Dim C2537 As TCPConnection
            MyBase.Assign(AConnection)
            BeginUpdate(Me)
            Try
                C2537 = CType(AConnection, TCPConnection)
                FIPAddress = C2537.FIPAddress
                FTCPPort = C2537.TCPPort
                FDataPath = C2537.DataPath
                FFilePrefix = C2537.FilePrefix
                FSensorFilePrefix = C2537.SensorFilePrefix
                FFileExtension = C2537.FileExtension
                FExportInterval = C2537.ExportInterval
                FCOMPort1130 = C2537.FCOMPort1130
                FHas1135 = C2537.FHas1135
                InternalDataFile = AConnection.InternalDataFile
                DataFile = AConnection.DataFile

                FSensorDevice = AConnection.FSensorDevice

                FEnableDataComPlugin = C2537.FEnableDataComPlugin
                Me.SaveAncillaryData = C2537.SaveAncillaryData


            Finally
                EndUpdate(Me)
            End Try
            FIsOpen = False
        End Sub

        ''' <summary>
        ''' Close clears FIsOpen, so an enabled, unpaused connection always reaches Open here; the
        ''' analyzer device is created once and kept across updates.
        ''' </summary>
        Public Overrides Sub Update()
            If Proxy Then
                Return
            End If
            Close()
            InitPort()
            MyBase.Update()

            If IsNothing(FAnalyzerDevice) Then FAnalyzerDevice = New uModbus.AnalyzerDevice(Me)

            If Enabled AndAlso Not Paused AndAlso Not IsOpen() Then Open()

            frmHgLoggerPlus.BeginInvoke(New ConnectionStatusChanged(AddressOf frmHgLoggerPlus.ConnectionStatusChangedHandler), Me)
        End Sub

        Public Overrides Sub ResetPort()
            Port.Reconnect()
        End Sub

        ''' <summary>
        ''' Closes any previous TCPMaster and makes a new one for the current address and port,
        ''' wiring the data and connect events.
        ''' </summary>
        Public Sub InitPort()
            If Proxy Then
                Return
            End If

            If Not IsNothing(Port) Then
                Port.Close()
            End If

            Port = New Servers.TCPMaster(AnalyzerIPAddress, TCPPort, Nothing, 0, 0)
            AddHandler Port.OnDataComing, AddressOf Me.DataReceived
            AddHandler Port.OnConnectSuccessful, AddressOf Me.SockectConnected
        End Sub

        ''' <summary>
        ''' Reconnect only starts the connection; FIsOpen stays False until SockectConnected fires,
        ''' so Connected can lag behind Open. Failures mark the connection faulted instead of
        ''' throwing.
        ''' </summary>
        Public Overrides Sub Open()
            Try
                FFaulted = False
                If IsNothing(Port) Then
                    Port = New Servers.TCPMaster(AnalyzerIPAddress, TCPPort, Nothing, 0, 0)
                End If
                If Not IsOpen() Then
                    FIsOpen = False
                    Port.Reconnect()

                    MyBase.Open()
                    If Enabled AndAlso Not Paused Then FAnalyzerDevice.Open()
                End If
            Catch ex As Exception
                FFaulted = True
            End Try
        End Sub

        Public Overrides Function IsOpen() As Boolean
            Return Me.FIsOpen
        End Function

        Public Overrides Sub Close()
            Try

                ' FIsOpen is cleared in Finally even when a close throws.
                If Not IsNothing(Me.Port) Then Me.Port.Close()
                MyBase.Close()
                If Not IsNothing(Me.FAnalyzerDevice) Then Me.FAnalyzerDevice.Close()

            Catch

            Finally
                FIsOpen = False
            End Try
        End Sub

        ''' <summary>
        ''' Copies the first e.Size bytes into a new array before processing, and an empty delivery
        ''' is skipped. A successful pass clears FFaulted, and any exception sets it.
        ''' </summary>
        Private Sub DataReceived(sender As Object, e As Servers.DataComingEventArgs)
            Try

                Dim avalue(e.Size - 1) As Byte
                Array.Copy(e.Data, avalue, e.Size)
                If e.Size > 0 Then
                    ProcessReceivedData(avalue)
                End If
                FFaulted = False

            Catch ex As Exception
                FFaulted = True
            End Try

        End Sub

        Private Sub SockectConnected(sender As Object, e As EventArgs)
            FIsOpen = True

        End Sub

        ''' <summary>
        ''' Unlike the base, a TCP link that is enabled, unpaused and not connected shows the
        ''' warning icon.
        ''' </summary>
        Public Overrides Function GetImageKey() As String

            'Yellow/red icon
            If Enabled = False Then
                GetImageKey = "NotOK"
            ElseIf Paused Then
                GetImageKey = "Pause"
            ElseIf Faulted() Then
                GetImageKey = "Warning"
            ElseIf Not Connected() Then
                GetImageKey = "Warning"
            Else
                If IsReady() Then
                    GetImageKey = "OK"
                Else
                    GetImageKey = "Config"
                End If
            End If
        End Function
    End Class

#End Region

End Module
