' Holds the application-wide state, constants and helper routines shared by the rest of the
' program. InitializeAppGlobals must run once at startup, after the main form is open. It detects
' the platform, derives the per-version data folder and the config and data file paths, and
' creates the editor forms. Fixed-column parsers pull fields out of analyzer text lines. Other
' helpers cover serial-port naming and closing, autorun registry entries, conversions that fall
' back to the Invalid* sentinel values, and string, path and combo-box utilities. SystemProperties
' exposes a live read-only view of these globals with PropertyGrid attributes.
Option Compare Text
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Net.Sockets
Imports Db
Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Public Module uHgLoggerPlusGlobal

    Public Const Branded As Boolean = False
    Public Const Branding As String = " - Internal test version only. Not to be released."

    'Global variables
    Public EngineCounter As Long = 0
    Public Const EngineInterval As Double = 1000

    Public AppStart As Date = Date.MinValue
    Public OS As Integer = 0
    Public VerticalScrollBarButtonHeight As Integer = 14
    ''' <summary>
    ''' Read once when the module is first touched, so a culture change later in the run is not seen
    ''' by ParseDoubleDef or HardcodedDecimalPointToDouble, which both rely on this value.
    ''' </summary>
    Public DecimalSeparator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    Public DocumentsDir As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments
    Public AppFullName As String = "Syrelor HgLogger Plus"
    Public AppClosing As Boolean = False
    Public WrongCommonDir As String = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
    ''' <summary>
    ''' Two parent steps above the all-users application data folder. InitializeAppGlobals looks
    ''' here for the marker file that switches the program into full-screen embedded mode.
    ''' </summary>
    Public CommonDataDir As String = My.Computer.FileSystem.GetParentPath(My.Computer.FileSystem.GetParentPath(WrongCommonDir))

    Public AutorunKey As String = ""

    'Delegate declarations
    Public Delegate Sub delTrace(ByVal AMsg As String)
    Public Delegate Sub SerialDataReceived(AConnection As uConnections.Connection, AData() As Byte)

    ''' <summary>
    ''' Tick 0 is the same instant as Date.MinValue. So IsNullDateTime, DateTimeToStringDef and the
    ''' Date.MinValue fallback of StringToDateTime all agree on what counts as "no date".
    ''' </summary>
    Public InvalidDateTime As Date = New Date(InvalidDateTimeTicks)
    ''' <summary>
    ''' Built from InvalidLong, which is one tick above TimeSpan.MinValue, so TimeSpan.MinValue
    ''' itself is not reported as null by IsNullTimeSpan.
    ''' </summary>
    Public InvalidTimeSpan As TimeSpan = New TimeSpan(InvalidTimeSpanTicks)
    Public InvalidGuid As Guid = Guid.Empty
    Public UnixEpoch As Date = New Date(1970, 1, 1, 0, 0, 0, 0)
    ''' <summary>
    ''' Starts at tick 0, which SystemProperties.LastTransmission treats as "nothing received yet"
    ''' and shows as "-".
    ''' </summary>
    Public LastRxTime As Date = New Date(0)

    Public Enum PresetMode
        Mode2537 = 0
        Mode1130 = 1
        ModeChart = 2
    End Enum

    Public FullScreen As Boolean
    Public LittleEndian As Boolean

    ' Platform constants
    Public Const WindowsPC As Integer = 0
    ''' <summary>
    ''' InitializeAppGlobals stores one of these four codes in OS, and SystemProperties.OS turns it
    ''' back into text. There, any value other than the first three reads as embedded Linux.
    ''' </summary>
    Public Const LinuxPC As Integer = 1
    Public Const WindowsEmbedded As Integer = 2
    Public Const LinuxEmbedded As Integer = 3

    ' This program can work with several combinations of 2537 and sampler:
    '
    ' + Blank 2537 only: the user may enter their own sample values. Peak height
    '   values stored to the instrument output file.
    Public Const DefaultHardwareName As String = "Standard Syrelor 2537 analyzer"
    Public AppDataPath As String
    Public ConfigPath As String
    Public AppFullVersion As String
    Public ConfigWALPath As String
    Public ConfigSHMPath As String

    Public DataPath As String
    Public DataWALPath As String
    Public DataSHMPath As String

    Public BAKDir As String

    ''' <summary>
    ''' A single shared instance whose getters read the module globals on each access. Binding it
    ''' once is enough to show current values.
    ''' </summary>
    Public HgLoggerPlusProperties As New SystemProperties

    ''' <summary>
    ''' The main form reference is only set by InitializeAppGlobals. ControlDescription dereferences
    ''' it, so it must not be called earlier.
    ''' </summary>
    Public frmHgLoggerPlus As MainForm
    Public frmEditConnection As EditConnection
    Public frmPresetEdit As PresetEdit
    Public frmConditionEditor As ConditionEditor

    ''' <summary>
    ''' Plain objects that exist only as SyncLock targets. No routine in this module takes any of
    ''' them, so the locking rules are kept by the callers that share the matching data.
    ''' </summary>
    Public NameToPortLock As New Object
    Public ActivityLock As New Object
    Public CycleLock As New Object
    Public CartLock As New Object
    Public EvtLock As New Object
    Public AreaLock As New Object
    Public AreaStrLock As New Object
    Public ConcLock As New Object
    Public ConcStrLock As New Object
    Public AsciiLock As New Object
    Public CopyLock As New Object
    ''' <summary>
    ''' Objects currently marked as being updated by BeginUpdate. A plain List, so callers touching
    ''' it from several threads must coordinate themselves.
    ''' </summary>
    Public UpdatingList As New List(Of Object)
    Public sbTrace As New Text.StringBuilder

    ' Common database field options
    Public Const SuppressEventsBit As Integer = 8

    ''' <summary>
    ''' Type codes for IsValidInput. An unknown code makes IsValidInput accept any text.
    ''' </summary>
    Public Const edUnsignedInteger As Integer = 4
    Public Const edInteger As Integer = 2
    Public Const edReal As Integer = 1
    Public Const edText As Integer = 0

    ' Strings for quotes
    Public Const Quote As String = """"
    Public Const SingleQuote As String = "'"

    Public Const Timestamp As String = " yy-MM-dd, HH-mm-ss"

    ' Invalid values
    Public Const InvalidID As Integer = -1
    Public Const InvalidString As String = "-"
    ''' <summary>
    ''' One above Long.MinValue. IsNullLong therefore treats only this exact value as null, and
    ''' Long.MinValue counts as an ordinary number.
    ''' </summary>
    Public Const InvalidLong As Long = -9223372036854775807
    Public Const BooleanDivider As String = ","

    ' String tuplets for CultureInfo Compare/CompareString functions
    '
    ' SimpleNoCase: no culture information available; may be used to compare system keywords like file names
    Public Const SimpleNoCase As StringComparison = StringComparison.OrdinalIgnoreCase
    Public Const NoCase As StringComparison = StringComparison.CurrentCultureIgnoreCase

    ' CommStatus constants. They may not equal values from uConnections because we use a "case" block.
    Public Const CommStatusOpened As String = "Opened"
    Public Const CommStatusConnected As String = "Connected"
    Public Const CommStatusClosed As String = "Closed"
    Public Const CommStatusDisconnected As String = "Disconnected"
    Public Const CommStatusOpenError As String = "Error opening"
    Public Const CommStatusConnectError As String = "Error connecting"
    Public Const CommStatusDropped As String = "Connection dropped"

    Public Const StandardDateTimeFormat As String = "yyyy-MM-dd HH:mm:ss"
    Public Const StandardDateTimeFormatNoSec As String = "yyyy-MM-dd HH:mm"
    Public Const ColumnNotFound As String = "Column not found"

    ' Invalid values
    Public Const InvalidBoolean As Boolean = False
    ''' <summary>
    ''' Integer.MinValue. It is the default of ObjectToInt32, and ObjectToBoolean reads it as
    ''' "conversion failed", so a genuine Integer.MinValue input also falls back to the default
    ''' there.
    ''' </summary>
    Public Const InvalidInteger As Integer = -2147483648
    Public Const InvalidDouble As Double = Double.NaN
    Public Const InvalidSingle As Single = Single.NaN

    ''' <summary>
    ''' As ticks this is 0, the same sentinel as InvalidDateTime. ObjectToDateTime uses it both for
    ''' failed conversions and as its default.
    ''' </summary>
    Public Const InvalidDateTimeTicks As Long = 0
    Public Const InvalidTimeSpanTicks As Long = InvalidLong

    ' SQL representation of a column with no value in it.
    Public Const NULL As String = "NULL"
    Public Const strIDNull As String = "{DF5CA164-2F0B-496C-97ED-4810196077BF}"
    ''' <summary>
    ''' Parsed once from strIDNull. This is a different value from InvalidGuid (Guid.Empty), and
    ''' IsNullGuid only tests InvalidGuid.
    ''' </summary>
    Public ReadOnly IDNull As Guid = New Guid(strIDNull)

    ''' <summary>
    ''' Must run once, after the main form has been opened, because the last steps take the first
    ''' open form as frmHgLoggerPlus and create the editor forms. Everything that reads OS,
    ''' FullScreen, AppFullVersion, AppDataPath, ConfigPath or DataPath depends on this having run.
    ''' </summary>
    Public Sub InitializeAppGlobals()
        Dim s As String

        s = "SELECT Sensors.ComputerRxTimeLocal,Sensors.ExternalHeater,Measurements.InstrumentConcentration FROM Sensors LEFT JOIN Measurements ON Measurements.ID = Sensors.IDMeasurement WHERE Sensors.Name=[HgLoggerPlusConnectionName] ORDER BY Sensors.ComputerRxTimeLocal"
        Dim SQLFiltered As New Db.SQLStatement(s)

        Dim ScreenSize As Size = SystemInformation.PrimaryMonitorSize

        ' Detect embedded Linux platform
        FullScreen = File.Exists(Path.Combine(CommonDataDir, "SyrelorEmbeddedLinux"))

        ' Mono and .NET report Linux as PlatformID.Unix. Every other platform value is treated as
        ' Windows, and the marker file decides between the PC and embedded variants.
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Unix
                If FullScreen Then
                    OS = LinuxEmbedded
                Else
                    OS = LinuxPC
                End If
            Case Else
                If FullScreen Then
                    OS = WindowsEmbedded
                Else
                    OS = WindowsPC
                End If
        End Select

        AppFullVersion = Application.ProductVersion

        ' Prepare configuration file and folder paths
        AutorunKey = AppFullName
        Dim i As Integer = AppFullVersion.IndexOf(".")
        Dim ProductVerNum As String = AppFullVersion.Substring(0, i)

        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        ' Settings live in a folder per major version under the user's roaming application data.
        ' Minor releases share one folder, and a new major version starts with a fresh one.
        ' CreateDirectory does nothing if the folder already exists.
        AppDataPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            String.Format("Syrelor Instruments\HgLoggerPlus\{0}", ProductVerNum))
        Directory.CreateDirectory(AppDataPath)

        ' Combine and then ChangeExtension give "<AppDataPath>\HgLoggerPlus.config".
        ConfigPath = Path.Combine(AppDataPath, "HgLoggerPlus")
        ConfigPath = Path.ChangeExtension(ConfigPath, "config")

        ' Shares the config file's folder and base name; only the extension changes to
        ' ".readings".
        DataPath = Path.ChangeExtension(ConfigPath, "readings")

        LittleEndian = BitConverter.IsLittleEndian

        ' Assumes the main form is the first entry in OpenForms, which holds only while this runs
        ' from the main form's startup.
        frmHgLoggerPlus = Application.OpenForms.Item(0)
        frmPresetEdit = New PresetEdit()
        frmConditionEditor = New ConditionEditor()

    End Sub

    Public Function HasKeyboard() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Only an upper-case "COM" prefix matches, because String.StartsWith compares case-sensitively
    ''' here. "COM7" gives 7 and "com7" gives InvalidID. Non-numeric text after the prefix makes
    ''' Integer.Parse throw.
    ''' </summary>
    Public Function PortNameToPortNumber(ByVal AName As String) As Integer

        If AName.StartsWith("COM") Then
            Return Integer.Parse(AName.Substring(3))
        Else
            Return InvalidID
        End If

    End Function

    ''' <summary>
    ''' The SETUP/CALIBRATION test ignores case and works on the trimmed line. The fixed-column
    ''' branch reads the untrimmed line, because the column offsets count from its first character.
    ''' </summary>
    Public Function AnalyzerActivity(ByVal ALine As String) As String

        Dim s As String

        s = ALine.Trim

        If s.StartsWith("SETUP:", True, Globalization.CultureInfo.InvariantCulture) _
        OrElse s.StartsWith("CALIBRATION:", True, Globalization.CultureInfo.InvariantCulture) Then
            Return "setup_calibration"
        Else
            ' Takes the five characters starting at zero-based index 18, trimmed. A line shorter
            ' than 23 characters throws, because nothing here catches that.
            Return ALine.Substring(18, 5).Trim()
        End If

    End Function

    Public Function AnalyzerCycle(ByVal ALine As String) As Long

        Dim i As Integer

        Try
            ' Reads the four characters starting at index 32 and scales them by 10,000,000. A
            ' field of "  60" gives 600,000,000.
            i = Integer.Parse(ALine.Substring(32, 4).Trim())
            Return 10000000L * i
        Catch
            ' An exception happens when the current activity is SETUP or CALIBRATION.
            ' In those cases return a very large value so all data will still be logged
            ' in the data file, rather than make up a value that might hide actual
            ' measured data.
            Return 3000000000
        End Try

    End Function

    ''' <summary>
    ''' The single character at index 23, trimmed. A blank there or a shorter line gives "".
    ''' </summary>
    Public Function AnalyzerCart(ByVal ALine As String) As String

        Try
            Return ALine.Substring(23, 1).Trim()
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' The single character at index 29 read as a digit. Anything that is not a number, and any
    ''' line too short to reach it, gives 0.
    ''' </summary>
    Public Function AnalyzerEvt(ByVal ALine As String) As Integer

        Try
            Return Integer.Parse(ALine.Substring(29, 1))
        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Two line layouts are told apart by length. Longer than 83 characters takes ten characters
    ''' from index 67, otherwise seven from index 64. Parsing follows the current culture, and NaN
    ''' (InvalidDouble) marks a missing or unreadable value.
    ''' </summary>
    Public Function AnalyzerArea(ByVal ALine As String) As Double

        Try
            If ALine.Length > 83 Then
                Return Double.Parse(ALine.Substring(67, 10).Trim)
            Else
                Return Double.Parse(ALine.Substring(64, 7).Trim)
            End If
        Catch
            Return Double.NaN
        End Try

    End Function

    ''' <summary>
    ''' Same columns as AnalyzerArea, kept as text and right-aligned to 11 characters, so a field of
    ''' "123.4" becomes six spaces plus "123.4". Failure gives 11 spaces, which keeps fixed-width
    ''' output aligned.
    ''' </summary>
    Public Function AnalyzerAreaStr(ByVal ALine As String) As String

        Try
            If ALine.Length > 83 Then
                Return ALine.Substring(67, 10).Trim.PadLeft(11)
            Else
                Return ALine.Substring(64, 7).Trim.PadLeft(11)
            End If
        Catch
            Return Space(11)
        End Try

    End Function

    ''' <summary>
    ''' The concentration runs from index 78 (long layout) or 73 (short layout) to the end of the
    ''' line, with the same 83-character switch as AnalyzerArea.
    ''' </summary>
    Public Function AnalyzerConc(ByVal ALine As String) As Double

        Try
            If ALine.Length > 83 Then
                Return Double.Parse(ALine.Substring(78).Trim)
            Else
                Return Double.Parse(ALine.Substring(73).Trim)
            End If
        Catch
            Return Double.NaN
        End Try

    End Function

    ''' <summary>
    ''' Text form of AnalyzerConc, right-aligned to 8 characters. Failure gives 8 spaces, which
    ''' keeps the column width.
    ''' </summary>
    Public Function AnalyzerConcStr(ByVal ALine As String) As String

        Try
            If ALine.Length > 83 Then
                Return ALine.Substring(78).Trim.PadLeft(8)
            Else
                Return ALine.Substring(73).Trim.PadLeft(8)
            End If
        Catch
            Return Space(8)
        End Try

    End Function

    ''' <summary>
    ''' Returns one entry per port the serial API reports, in the same order. On Windows each entry
    ''' is replaced by its WMI display name where one matches; in LINUX builds the raw names are
    ''' returned.
    ''' </summary>
    Public Function COMPortNames() As List(Of String)

        Dim coms() As String
        Dim searcher As System.Management.ManagementObjectSearcher
        Dim coll As System.Management.ManagementObjectCollection
        Dim result As List(Of String)

        coms = SerialPort.GetPortNames()
#If LINUX Then
        ' WMI is Windows-only: off Windows the ports are listed by their names alone.
        Return coms.ToList()
#End If
        ' A single WMI query is made for all ports and passed to COMPortFullNameByID, so the list
        ' does not cost one query per port.
        searcher = New System.Management.ManagementObjectSearcher("root\cimv2", "SELECT * FROM Win32_SerialPort")
        coll = searcher.Get

        result = New List(Of String)
        For Each com As String In coms
            result.Add(COMPortFullNameByID(coll, com))
        Next

        coll.Dispose()
        searcher.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Looks up the WMI entry whose DeviceID matches AnID, ignoring case, and returns its Name.
    ''' With no match the ID itself comes back, so callers always get something showable.
    ''' </summary>
    Public Function COMPortFullNameByID(ByVal AWMIObjects As System.Management.ManagementObjectCollection, ByVal AnID As String) As String

        Dim co As System.Management.ManagementObject

        ' A Nothing collection makes the function run its own query, so it can also be called on
        ' its own.
        If AWMIObjects Is Nothing Then
            AWMIObjects = New System.Management.ManagementObjectSearcher("root\cimv2", "SELECT * FROM Win32_SerialPort").Get
        End If

        For Each co In AWMIObjects
            If co("DeviceID").ToString.Equals(AnID, StringComparison.OrdinalIgnoreCase) Then
                Return co("Name").ToString
            End If
        Next

        Return AnID

    End Function

    ''' <summary>
    ''' The reverse of COMPortFullNameByID: turns a display name from COMPortNames back into a
    ''' device ID such as "COM3". An unknown name gives String.Empty.
    ''' </summary>
    Public Function COMPortID(ByVal AName As String) As String

        Dim searcher As System.Management.ManagementObjectSearcher
        Dim co As System.Management.ManagementObject

        searcher = New System.Management.ManagementObjectSearcher("root\cimv2", "SELECT * FROM Win32_SerialPort")

        For Each co In searcher.Get
            If co("Name").ToString.Equals(AName, StringComparison.OrdinalIgnoreCase) Then
                Return co("DeviceID").ToString
            End If
        Next

        Return String.Empty

    End Function

    ' Time functions
    Public Function Midnight(ByVal ATime As Date) As Date

        Return ATime.Date

    End Function

    ''' <summary>
    ''' Writes one line as ASCII, adding CRLF unless the text already ends with it. A Nothing stream
    ''' is ignored, and I/O errors are swallowed, so a failed write is silent to the caller.
    ''' </summary>
    Public Sub FileStreamWriteASCIILine(ByVal fs As FileStream, ByVal AVal As String, ByVal AFlush As Boolean)

        If IsNothing(fs) = False Then
            Try
                ' ASCIIEncoding replaces characters outside 7-bit ASCII with '?', so non-English
                ' text is not stored as written.
                Dim c() As Byte = (New System.Text.ASCIIEncoding).GetBytes(EnsureCrLf(AVal))
                fs.Write(c, 0, c.Length)
                If AFlush Then
                    ' Flush(True) also pushes the operating-system buffers to disk, so the line
                    ' survives a crash. This costs a disk write per call, which is why it is
                    ' optional.
                    fs.Flush(True)
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    Public Sub ShowMessage(ByVal AText As String)

        MessageBox.Show(AText)

    End Sub

    ''' <summary>
    ''' Any copy failure, including an existing target when AnOverwrite is False, is swallowed, so
    ''' the caller cannot tell whether the copy happened.
    ''' </summary>
    Public Sub SilentCopy(ByVal ASrc As String, ByVal ATarget As String, ByVal AnOverwrite As Boolean)

        Try
            File.Copy(ASrc, ATarget, AnOverwrite)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Normalises user input to upper case with every space removed, then adds "COM" if missing. "
    ''' com 3" and "3" both become "COM3".
    ''' </summary>
    Public Function EnsureValidSerialPortName(ByVal AName As String) As String

        Dim Result As String = AName.Trim
        Result = Result.ToUpper
        Result = Result.Replace(Space(1), String.Empty)
        If Result.StartsWith("COM") = False Then
            Result = "COM" + Result
        End If

        Return Result

    End Function

    ' This procedure allows disconnecting serial ports without
    ' blocking the user interface thread (on Windows; most likely
    ' occurs on Linux too).
    Public Sub COMPortDelayedCloseThreadProcedure(ByVal Data As Object)

        Dim serial As SerialPort

        serial = CType(Data, SerialPort)
        Try
            ' Runs on the worker thread started by COMPortDelayedClose. Any exception from closing
            ' or disposing is swallowed, because nobody is waiting for the result.
            HgLoggerPlusUtilities.Utilities.SafeCloseSerialPort(serial)
            serial.Dispose()
        Catch ex As Exception
        End Try

    End Sub

    ' This procedure is intended to kickstart a thread to close a serial port. This
    ' solves a problem where closing a serial port will block the calling thread. If
    ' the user interface thread attempts to close the port, the user interface will
    ' hang. Whether the application is closing or not, it is also a pain to wait for
    ' serial ports to close, when in fact it is better to just initiate the closing
    ' action without waiting for confirmation.
    Public Sub COMPortDelayedClose(ByVal APort As SerialPort)

        Dim t As Thread

        If APort IsNot Nothing AndAlso APort.IsOpen Then
            ' A foreground thread, so the process does not exit until the port has actually been
            ' closed and disposed, even while the application is shutting down. Ports that are
            ' Nothing or already closed are left alone and not disposed.
            t = New Thread(AddressOf COMPortDelayedCloseThreadProcedure) With {
                .IsBackground = False
            }
            t.Start(APort)
        End If

    End Sub


    ' ********************************************************************************
    '
    ' Updating lists - general purpose "being updated" placeholder
    '
    ' ********************************************************************************
    Public Sub BeginUpdate(ByVal AnObject As Object)

        ' Adding an object only once means a single EndUpdate clears it, however many times
        ' BeginUpdate was called.
        If UpdatingList.Contains(AnObject) = False Then
            UpdatingList.Add(AnObject)
        End If

    End Sub

    Public Function Updating(ByVal AnObject As Object) As Boolean

        Return UpdatingList.Contains(AnObject)

    End Function

    ''' <summary>
    ''' Removing an object that is not in the list simply returns False, so EndUpdate without a
    ''' matching BeginUpdate does nothing.
    ''' </summary>
    Public Sub EndUpdate(ByVal AnObject As Object)

        Try
            UpdatingList.Remove(AnObject)
        Catch
        End Try

    End Sub

    ' ********************************************************************************
    '
    ' Controls
    '
    ' ********************************************************************************
    Public Sub OwnerDrawComboBox(ByVal Sender As Object, ByVal e As DrawItemEventArgs,
        ByVal Alignment As StringAlignment, Optional ByVal DisabledFunction As Boolean = False)

        ' Handler body for DrawItem on owner-drawn combo boxes; Sender must be a ComboBox.
        Dim cb As ComboBox = Sender

        ' Index -1 is raised when there is no item to draw, such as an empty selection, so only
        ' the background is painted.
        If e.Index = InvalidID Then
            e.DrawBackground()
        Else
            Dim sHeight As Single = CType(cb.Font.Height, Single)

            ' Alignment
            Dim sf As StringFormat
            sf = New StringFormat
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = Alignment

            Dim s As String = cb.Items.Item(e.Index).ToString

            ' Colors
            Dim ForeColor As Brush

            If DisabledFunction Then
                ForeColor = SystemBrushes.GrayText
            Else
                ForeColor = SystemBrushes.WindowText
            End If

            e.DrawBackground()

            ' Selection wins over the disabled look: a selected item is drawn in highlight colours
            ' even when DisabledFunction asks for gray text.
            If (e.State And DrawItemState.Selected) > 0 Then
                e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
                ForeColor = SystemBrushes.HighlightText
            End If

            e.Graphics.DrawString(s, cb.Font, ForeColor, CType(e.Bounds, RectangleF), sf)
        End If

    End Sub

    ''' <summary>
    ''' Compares each item's ToString text ordinally, ignoring case, and returns the first match.
    ''' InvalidID means no item matched.
    ''' </summary>
    Public Function CbIndexOf(ByVal AVal As String, ByVal cb As ComboBox) As Integer

        For i As Integer = 0 To cb.Items.Count - 1
            If cb.Items.Item(i).ToString.Equals(AVal, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next

        Return InvalidID

    End Function

    Public Sub SuppressEvents(ByVal c As Control)

        ' Control.Tag is used as an integer bit set, and bit value 8 marks "events suppressed". A
        ' Tag of 1 becomes 9 here, and EnableEvents turns it back to 1. Tag must be Nothing, which
        ' counts as 0, or numeric, otherwise CInt throws.
        c.Tag = CInt(c.Tag) Or SuppressEventsBit

    End Sub

    Public Sub EnableEvents(ByVal c As Control)

        c.Tag = CInt(c.Tag) And Not SuppressEventsBit

    End Sub

    Public Function EventsSuppressed(ByVal c As Control) As Boolean

        ' Event handlers are expected to check this and return early, so that programmatic changes
        ' made between SuppressEvents and EnableEvents are not treated as user edits.
        Return (CInt(c.Tag) And SuppressEventsBit) <> 0

    End Function

    ''' <summary>
    ''' A name that is not found selects the first item rather than leaving the old selection. An
    ''' empty list is left untouched. Suppression is off by default here but on by default in
    ''' SetChk.
    ''' </summary>
    Public Sub CbSelectByName(ByVal AVal As String, ByVal cb As ComboBox, Optional ByVal Suppress As Boolean = False)

        Dim l As Integer

        If Suppress Then
            SuppressEvents(cb)
        End If

        If cb.Items.Count > 0 Then
            l = CbIndexOf(AVal, cb)
            If l = InvalidID Then
                cb.SelectedIndex = 0
            Else
                cb.SelectedIndex = l
            End If
        End If

        If Suppress Then
            EnableEvents(cb)
        End If

    End Sub

    ''' <summary>
    ''' Suppression is on by default, so setting a check box in code does not trigger its handlers
    ''' unless the caller asks for that.
    ''' </summary>
    Public Sub SetChk(ByVal Chk As CheckBox, ByVal AVal As Boolean, Optional ByVal Suppress As Boolean = True)

        If Suppress Then
            SuppressEvents(Chk)
        End If

        Chk.Checked = AVal

        If Suppress Then
            EnableEvents(Chk)
        End If

    End Sub

    Public Function ControlDescription(ByVal ACtrl As Control) As String

        ControlDescription = frmHgLoggerPlus.ttpHgLoggerPlus.GetToolTip(ACtrl)
        If String.IsNullOrEmpty(ControlDescription) Then
            ' Without a tooltip the control name minus its first three characters is used, so
            ' "txtPort" gives "Port". Names shorter than three characters throw.
            ControlDescription = ACtrl.Name.Substring(3)
        End If

    End Function

    ' ********************************************************************************
    '
    ' Autorun manipulation
    '
    ' ********************************************************************************
    Public Sub Autorun(ByVal AKey As String, ByVal APath As String)

        Dim k As Microsoft.Win32.RegistryKey

        ' CreateSubKey opens the per-user Run key for writing, creating it if absent. The value
        ' name is the key passed in and the data is the command line started at logon.
        k = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")

        k.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        k.SetValue(AKey, APath)
        k.Close()

    End Sub

    Public Sub StopAutorun(ByVal AKey As String)

        Dim k As Microsoft.Win32.RegistryKey

        k = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")

        k.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        ' The False argument means that deleting a value which does not exist is not an error.
        k.DeleteValue(AKey, False)
        k.Close()

    End Sub

    Public Function AutorunPath(ByVal AKey As String) As String

        Dim k As Microsoft.Win32.RegistryKey
        Dim s As String

        k = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")

        k.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        s = k.GetValue(AKey)
        k.Close()

        ' A missing value reads back as Nothing and is mapped to InvalidString ("-"). Autostart
        ' can then compare it against the executable path without a null check.
        If String.IsNullOrEmpty(s) Then
            Return InvalidString
        Else
            Return s
        End If

    End Function

    Public Function PostInc(ByRef i As Integer) As Integer

        Try
            Return i
        Finally
            i += 1
        End Try

    End Function

    ' ********************************************************************************
    '
    ' Ranges
    '
    ' ********************************************************************************
    Public Sub Swap(Of T)(ByRef v0 As T, ByRef v1 As T)

        Dim v As T

        v = v0
        v0 = v1
        v1 = v

    End Sub

    ''' <summary>
    ''' Uses Comparer(Of T).Default, so T must be comparable. After the call V0 is never greater
    ''' than V1.
    ''' </summary>
    Public Sub EnsureOrder(Of T)(ByRef V0 As T, ByRef V1 As T)

        If Comparer(Of T).Default.Compare(V0, V1) > 0 Then
            Swap(Of T)(V0, V1)
        End If

    End Sub

    Public Function InRange(Of T)(ByVal AVal As T, ByVal AMin As T, ByVal AMax As T) As Boolean

        ' The bounds are ByVal copies, so swapping reversed bounds here does not touch the
        ' caller's variables. Both ends count as in range: InRange(5, 10, 1) is True.
        EnsureOrder(AMin, AMax)

        If Comparer(Of T).Default.Compare(AVal, AMax) > 0 Then
            Return False
        End If

        If Comparer(Of T).Default.Compare(AVal, AMin) < 0 Then
            Return False
        End If

        Return True

    End Function

    Public Function NotInRange(Of T)(ByVal AVal As T, ByVal AMin As T, ByVal AMax As T) As Boolean

        Return InRange(Of T)(AVal, AMin, AMax) = False

    End Function

    Public Function EnsureRange(Of T)(ByVal AVal As T, ByVal AMin As T, ByVal AMax As T) As T

        ' Clamps into the range, reordering the bounds first. EnsureRange(15, 10, 0) returns 10
        ' and EnsureRange(-3, 0, 10) returns 0.
        EnsureOrder(AMin, AMax)

        If Comparer(Of T).Default.Compare(AVal, AMin) < 0 Then
            Return AMin
        End If

        If Comparer(Of T).Default.Compare(AVal, AMax) > 0 Then
            Return AMax
        End If

        Return AVal

    End Function

    '************************************************************************************
    '
    ' Hardware-related
    '
    '************************************************************************************

    Public Function BitLenToByteLen(AVal As UInt16) As UInt16

        Dim result As UInt16

        ' Integer division plus one for any leftover bits rounds up: 12 bits gives 1 + 1 = 2 bytes
        ' and 16 bits gives exactly 2.
        result = AVal \ 8
        If (AVal Mod 8) <> 0 Then
            result += 1
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns True when the text is not a usable "address:port" pair. It checks for emptiness, a
    ''' colon, a parseable IP address and a numeric port from 0 to 65535 inclusive.
    ''' </summary>
    Public Function InvalidTCPAddressPort(s As String) As Boolean

        Dim Addr As String
        Dim Port As String
        Dim Index As Integer
        Dim ip As System.Net.IPAddress
        Dim i As Integer

        If String.IsNullOrEmpty(s) Then
            Return True
        End If

        ' Splitting at the last colon lets IPv6 text work: "::1:502" splits into address "::1" and
        ' port "502".
        Index = s.LastIndexOf(":")
        If Index = -1 Then
            Return True
        End If

        Addr = s.Substring(0, Index)
        Port = s.Substring(Index + 1)

        ip = New System.Net.IPAddress(0L)
        If Not System.Net.IPAddress.TryParse(Addr, ip) Then
            Return True
        End If

        If Not Integer.TryParse(Port, i) Then
            Return True
        End If

        If Not InRange(Of Integer)(i, 0, &HFFFF) Then
            Return True
        End If

        Return False

    End Function

    Public Function BooleanToInteger(ByVal AVal As Boolean) As Integer

        Return CInt(IIf(AVal, 1, 0))

    End Function

    Public Function IntegerToBoolean(ByVal AVal As Integer) As Boolean

        Return (AVal <> 0)

    End Function

    ''' <summary>
    ''' AFormat holds the False text, a comma, then the True text. With "Off,On", False gives "Off"
    ''' and True gives "On". IIf evaluates both branches, so a format without a comma throws even
    ''' when AVal is True.
    ''' </summary>
    Public Function BooleanToString(ByVal AVal As Boolean, ByVal AFormat As String) As String

        Dim i As Integer

        i = AFormat.IndexOf(",")

        Return CType(IIf(AVal, AFormat.Substring(i + 1), AFormat.Substring(0, i)), String)

    End Function

    Public Function BooleanIntegerToString(ByVal AVal As Boolean) As String

        Return CType(IIf(AVal, "1", "0"), String)

    End Function

    Public Function ObjectToBoolean(AData As Object, Optional ADefault As Boolean = False) As Boolean

        Dim i As Integer

        If IsBoolean(AData) Then
            Return CBool(AData)
        Else
            i = ObjectToInt32(AData, InvalidInteger)
            ' Booleans pass straight through. Anything else goes through a numeric conversion
            ' where non-zero is True, and an unconvertible value, shown by InvalidInteger, gives
            ' ADefault. "5" is True and "abc" is ADefault.
            Return IIf(i = InvalidInteger, ADefault, i <> 0)
        End If

    End Function

    Public Function ObjectToDouble(ByVal AData As Object, Optional ByVal ADefault As Double = InvalidDouble) As Double

        Try
            Return CDbl(AData)
        Catch
            Return ADefault
        End Try

    End Function

    Public Function ObjectToInt32(ByVal AData As Object, Optional ByVal ADefault As Integer = InvalidInteger) As Integer

        Try
            Return CInt(AData)
        Catch
            Return ADefault
        End Try

    End Function

    Public Function ObjectToLong(ByVal AData As Object, Optional ByVal ADefault As Long = InvalidLong) As Long

        Try
            Return CLng(AData)
        Catch
            Return ADefault
        End Try

    End Function

    Public Function ObjectToString(ByVal AData As Object, Optional ByVal ADefault As String = InvalidString) As String

        Try
            Return CType(AData, String)
        Catch
            Return ADefault
        End Try

    End Function

    Public Function ObjectToDateTime(ByVal AData As Object, Optional ByVal ADefault As Long = InvalidDateTimeTicks) As Date

        Try
            ' AData is taken as a tick count. A failed long conversion yields tick 0, which is
            ' InvalidDateTime. ADefault is also a tick count and is used only when the tick value
            ' is outside the range Date accepts.
            Return New Date(ObjectToLong(AData, InvalidDateTimeTicks))
        Catch
            Return New Date(ADefault)
        End Try

    End Function

    ''' <summary>
    ''' A failed conversion yields InvalidLong ticks, which is exactly InvalidTimeSpan, so callers
    ''' can test the result with IsNullTimeSpan.
    ''' </summary>
    Public Function ObjectToTimeSpan(ByVal AData As Object, Optional ByVal ADefault As Long = InvalidTimeSpanTicks) As TimeSpan

        Try
            Return New TimeSpan(ObjectToLong(AData, InvalidLong))
        Catch
            Return New TimeSpan(ADefault)
        End Try

    End Function

    ''' <summary>
    ''' Numbers are checked with the current culture's TryParse. Text is valid when it is not empty,
    ''' and unknown type codes always pass.
    ''' </summary>
    Public Function IsValidInput(ByVal AVal As String, ByVal AType As Integer) As Boolean

        Select Case AType
            Case edInteger
                Dim i As Integer
                Return (Integer.TryParse(AVal, i))
            Case edReal
                Dim d As Double
                Return (Double.TryParse(AVal, d))
            Case edUnsignedInteger
                Dim u As UInteger
                Return (UInteger.TryParse(AVal, u))
            Case edText
                Return (String.IsNullOrEmpty(AVal) = False)
            Case Else
                Return True
        End Select

    End Function

    Public Function DateTimeToUnixTime(dt As Date) As Integer

        Try
            ' Seconds since UnixEpoch with the Kind of dt ignored. The Double result is narrowed
            ' to Integer, which rounds fractions. A date too far from the epoch to fit overflows
            ' and is caught, giving InvalidID.
            Return dt.Subtract(UnixEpoch).TotalSeconds
        Catch ex As Exception
            Return InvalidID
        End Try

    End Function

    Public Function UnixTimeToDateTime(ut As Integer) As Date

        Dim span As TimeSpan
        Dim dtLocalEpoch As Date

        ' The inverse of DateTimeToUnixTime: 86400 gives a date one day after UnixEpoch, with no
        ' time-zone shift applied.
        span = TimeSpan.FromSeconds(ut)
        dtLocalEpoch = New Date(UnixEpoch.Ticks())

        Return dtLocalEpoch.Add(span)

    End Function

    Public Function BooleanToOnOff(ByVal AVal As Boolean) As String

        If AVal Then
            Return "On"
        Else
            Return "Off"
        End If

    End Function

    Public Function BooleanToYesNo(ByVal AVal As Boolean) As String

        If AVal Then
            Return "Yes"
        Else
            Return "No"
        End If

    End Function

    ''' <summary>
    ''' Reinterprets the same 16 bits without range checks: -1 becomes 65535, and UShortToShort
    ''' turns 65535 back into -1. Byte order does not matter because the bytes are written and read
    ''' in the same order.
    ''' </summary>
    Public Function ShortToUShort(AIn As Int16) As UInt16

        Return BitConverter.ToUInt16(BitConverter.GetBytes(AIn), 0)

    End Function

    Public Function UShortToShort(AIn As UInt16) As Int16

        Return BitConverter.ToInt16(BitConverter.GetBytes(AIn), 0)

    End Function

    ' ********************************************************************************
    '
    ' Dates and times
    '
    ' ********************************************************************************

    Public Function StringToDateTime(ByVal AFormat As String, ByVal ADateString As String) As Date

        Dim dp As CultureInfo

        dp = CultureInfo.InvariantCulture
        Try
            ' Parsing always uses the invariant culture, so month names and separators do not
            ' depend on the user's settings.
            Return DateTime.ParseExact(ADateString, AFormat, dp)
        Catch
            ' On failure the year width is swapped once and parsing is retried. "dd/MM/yyyy" is
            ' retried as "dd/MM/yy" and the reverse. A second failure returns Date.MinValue, which
            ' IsNullDateTime reports as null.
            If AFormat.IndexOf("yyyy", StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Try again with a two digit year value
                AFormat = AFormat.Replace("yyyy", "yy")
            Else
                ' Try again with a four digit year value
                AFormat = AFormat.Replace("yy", "yyyy")
            End If
            Try
                Return DateTime.ParseExact(ADateString, AFormat, dp)
            Catch
                ' There are invalid dates in the calibration default data,
                ' such as 31 February, 31 November. They are most likely meant to be 28 Feb,
                ' 30 Nov. So, ignore this error. We cannot get any more cues from the source anyway.
                Return Date.MinValue
            End Try
        End Try

    End Function

    ' ********************************************************************************
    '
    ' Clipboard-related
    '
    ' ********************************************************************************
    Public Function ParseDoubleDef(ByVal AString As String, Optional ByVal ADefault As Double = Double.NaN) As Double

        Dim d As Double

        If Double.TryParse(AString, d) Then
            Return d
        Else
            ' Text that fails with the local separator is retried with every "." replaced by it. A
            ' value written with a point can then still be read on a comma-decimal system.
            If Double.TryParse(AString.Replace(".", uHgLoggerPlusGlobal.DecimalSeparator), d) Then
                Return d
            Else
                Return ADefault
            End If
        End If

    End Function

    ''' <summary>
    ''' The default is InvalidID, that is -1.
    ''' </summary>
    Public Function ParseIntegerDef(ByVal AString As String, Optional ByVal ADefault As Integer = InvalidID) As Integer

        Dim i As Integer

        If Integer.TryParse(AString, i) Then
            Return i
        Else
            Return ADefault
        End If

    End Function

    Public Function StringDef(ByVal AVal As String, Optional ByVal ADefault As String = InvalidString) As String

        ' Empty or whitespace-only text gives ADefault. Anything else is returned after
        ' NormalizeSpaces, so "  a__b " becomes "a b". A Nothing argument throws at Trim.
        If String.IsNullOrEmpty(AVal.Trim) Then
            Return ADefault
        Else
            Return NormalizeSpaces(AVal)
        End If

    End Function

    Public Function BooleanToStringDef(ByVal AVal As Boolean) As String

        If AVal Then
            Return "1"
        Else
            Return "0"
        End If

    End Function

    Public Function Int32ToStringDef(ByVal AVal As Integer, Optional ByVal ADefault As String = InvalidString) As String

        ' Only InvalidID (-1) maps to ADefault, not InvalidInteger, so Integer.MinValue is printed
        ' as a number.
        If AVal.Equals(InvalidID) Then
            Return ADefault
        Else
            Return CStr(AVal)
        End If

    End Function

    Public Function Int64StringDef(ByVal AVal As Long, Optional ByVal ADefault As String = InvalidString) As String

        If AVal.Equals(CLng(InvalidID)) Then
            Return ADefault
        Else
            Return CStr(AVal)
        End If

    End Function

    Public Function SingleToStringDef(ByVal AVal As Single, Optional ByVal ADefault As String = InvalidString,
                                      Optional ByVal Decimals As Integer = 4) As String

        If Single.IsNaN(AVal) Then
            Return ADefault
        Else
            ' Builds a format such as "{0:F4}", giving fixed decimals with the current culture's
            ' separator: 1.23456 becomes "1.2346". NaN gives ADefault.
            Return String.Format("{0:F" + Decimals.ToString + "}", AVal)
        End If

    End Function

    Public Function DoubleToStringDef(ByVal AVal As Double, Optional ByVal ADefault As String = InvalidString,
                                      Optional ByVal Decimals As Integer = 4) As String

        If Double.IsNaN(AVal) Then
            Return ADefault
        Else
            Return String.Format("{0:F" + Decimals.ToString + "}", AVal)
        End If

    End Function

    Public Function DateTimeToStringDef(ByVal AVal As Date, Optional ByVal ADefault As String = InvalidString) As String

        ' Date.MinValue equals InvalidDateTime, so an unset date prints as ADefault rather than as
        ' year 1.
        If AVal.Equals(Date.MinValue) Then
            Return ADefault
        Else
            Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", AVal)
        End If

    End Function

    ' ********************************************************************************
    '
    ' Invalid values
    '
    ' ********************************************************************************
    Public Function IsNullInteger(ByVal AVal As Integer) As Boolean

        Return AVal = InvalidInteger

    End Function

    Public Function IsNullLong(ByVal AVal As Long) As Boolean

        Return AVal = InvalidLong

    End Function

    Public Function IsNullDouble(ByVal AVal As Double) As Boolean

        Return AVal.Equals(InvalidDouble)

    End Function

    Public Function IsNullSingle(ByVal AVal As Single) As Boolean

        Return AVal.Equals(InvalidSingle)

    End Function

    Public Function IsNullString(ByVal AVal As String) As Boolean

        Return String.IsNullOrEmpty(AVal) OrElse AVal.Equals(InvalidDouble)

    End Function

    Public Function IsNullID(ByVal AVal As Integer) As Boolean

        Return (AVal = InvalidID)

    End Function

    Public Function IsNullIndex(ByVal AVal As Integer) As Boolean

        ' Any negative value counts, not just InvalidID, so it fits list indices where every value
        ' below zero means "none".
        Return (AVal < 0)

    End Function

    Public Function IsNullDateTime(ByVal AVal As Date) As Boolean

        Return DateTime.Compare(AVal, InvalidDateTime) = 0

    End Function

    Public Function IsNullDateTime(ByVal AVal As Long) As Boolean

        Return AVal = InvalidDateTimeTicks

    End Function

    Public Function IsNullTimeSpan(ByVal AVal As TimeSpan) As Boolean

        Return AVal = InvalidTimeSpan

    End Function

    Public Function IsNullTimeSpan(ByVal AVal As Long) As Boolean

        Return AVal = InvalidTimeSpanTicks

    End Function

    Public Function IsNullGuid(ByVal AVal As Guid) As Boolean

        Return AVal.Equals(InvalidGuid)

    End Function

    ''' <summary>
    ''' Chooses the Invalid* test by the exact runtime type of the boxed value. Types not listed,
    ''' such as Boolean or Byte, are never null.
    ''' </summary>
    Public Function IsNull(ByVal AVal As Object) As Boolean

        If IsInteger(AVal) Then
            Return IsNullInteger(DirectCast(AVal, Integer))
        End If

        If IsLong(AVal) Then
            Return IsNullLong(DirectCast(AVal, Long))
        End If

        If IsDouble(AVal) Then
            Return IsNullDouble(DirectCast(AVal, Double))
        End If

        If IsSingle(AVal) Then
            Return IsNullSingle(DirectCast(AVal, Single))
        End If

        If IsString(AVal) Then
            Return IsNullString(DirectCast(AVal, String))
        End If

        If IsDateTime(AVal) Then
            Return IsNullDateTime(DirectCast(AVal, Date))
        End If

        If IsTimeSpan(AVal) Then
            Return IsNullTimeSpan(DirectCast(AVal, TimeSpan))
        End If

        If IsGUID(AVal) Then
            Return IsNullGuid(DirectCast(AVal, Guid))
        End If

        Return False

    End Function

    ' ********************************************************************************
    '
    ' Types
    '
    ' ********************************************************************************
    Public Function IsType(ByVal AVal As Object, ByVal AType As Type) As Boolean

        ' Requires the exact type and does not accept derived types, so IsString and similar tests
        ' only match that very type.
        Return IIf(AVal Is Nothing, False, AVal.GetType().Equals(AType))

    End Function

    Public Function IsBoolean(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Boolean)))

    End Function

    Public Function IsInteger(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Integer)))

    End Function

    Public Function IsUInteger(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(UInteger)))

    End Function

    Public Function IsShort(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Int16)))

    End Function

    Public Function IsUShort(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(UInt16)))

    End Function

    Public Function IsByte(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Byte)))

    End Function

    Public Function IsSByte(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(SByte)))

    End Function

    Public Function IsLong(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Long)))

    End Function

    Public Function IsULong(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(ULong)))

    End Function

    Public Function IsDouble(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Double)))

    End Function

    Public Function IsSingle(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Single)))

    End Function

    Public Function IsString(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(String)))

    End Function

    Public Function IsChar(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Char)))

    End Function

    Public Function IsDateTime(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Date)))

    End Function

    Public Function IsTimeSpan(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(TimeSpan)))

    End Function

    Public Function IsGUID(ByVal AVal As Object) As Boolean

        Return (IsType(AVal, GetType(Guid)))

    End Function


    ' ********************************************************************************
    '
    ' Strings
    '
    ' ********************************************************************************
    Public Function KillSpaces(ByVal s As String) As String

        ' Removes every space character. Tabs and other whitespace stay.
        While s.Contains(Space(1))
            s = s.Replace(Space(1), String.Empty)
        End While

        Return s

    End Function

    ''' <summary>
    ''' Keeps the part after the last dot, so "Conn.Settings.Rate" gives "Rate". ObjectOnly keeps
    ''' the part before the first dot, giving "Conn".
    ''' </summary>
    Public Function PropertyOnly(ByVal AFullName As String) As String

        Dim Index As Integer

        Index = AFullName.LastIndexOf(".")
        If Index = -1 Then
            Return AFullName
        End If

        Return AFullName.Substring(Index + 1)

    End Function

    Public Function ObjectOnly(ByVal AFullName As String) As String

        Dim Index As Integer

        ' Without a dot there is no object part, so String.Empty is returned rather than the whole
        ' name.
        Index = AFullName.IndexOf(".")
        If Index = -1 Then
            Return String.Empty
        End If

        Return AFullName.Substring(0, Index)

    End Function

    Public Function EnsureCrLf(ByVal AString As String) As String

        If AString.EndsWith(vbCrLf) Then
            Return AString
        End If

        Return AString + vbCrLf

    End Function

    ''' <summary>
    ''' Joins the trimmed parts with dots and skips empty ones, so ("", "Conn", "", "Rate") gives
    ''' "Conn.Rate" with no stray dots.
    ''' </summary>
    Public Function MakeObjectName(ByVal ParamArray Strings() As String) As String

        Dim i As Integer
        Dim s As String
        Dim HaveFirstValidComponent As Boolean

        MakeObjectName = String.Empty

        i = 0
        HaveFirstValidComponent = False

        While i <= Strings.GetUpperBound(0)
            s = Strings(i).Trim
            ' The dot goes before the next non-empty part, only once a non-empty part has already
            ' been written. This is what keeps empty leading parts from producing a leading dot.
            If HaveFirstValidComponent AndAlso Not String.IsNullOrEmpty(s) Then
                MakeObjectName += "."
            End If
            MakeObjectName += s
            If Not String.IsNullOrEmpty(s) Then
                HaveFirstValidComponent = True
            End If
            i += 1
        End While

    End Function

    Public Function ShortPath(ByVal APath As String) As String

        Dim FolderRegEx As String
        Dim Replacement As String

        ' Keeps the drive or leading backslash, the first two folders and the last two parts,
        ' replacing the middle with "...". "C:\a\b\c\d\e\f.txt" becomes "C:\a\b\...\e\f.txt".
        ' Shorter paths do not match and are returned unchanged.
        FolderRegEx = "^(\w+:|\\)(\\[^\\]+\\[^\\]+\\).*(\\[^\\]+\\[^\\]+)$"
        Replacement = "$1$2...$3"

        If Regex.IsMatch(APath, FolderRegEx) Then
            Return Regex.Replace(APath, FolderRegEx, Replacement)
        End If

        Return APath

    End Function

    Public Function IsAlphaNumeric(ByVal s As String) As Boolean

        ' An empty string has no failing character and so passes, in both IsAlphaNumeric and
        ' IsAlpha.
        For Each chHere As Char In s
            If Not Char.IsLetterOrDigit(chHere) Then
                Return False
            End If
        Next

        Return True

    End Function

    Public Function IsAlpha(ByVal s As String) As Boolean

        For Each chHere As Char In s
            If Not Char.IsLetter(chHere) Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Uses the same "false,true" format as BooleanToString. An empty format falls back to "0" here
    ''' and "1" in BooleanTrueToString. A non-empty format without a comma throws here, but in
    ''' BooleanTrueToString the whole string is returned.
    ''' </summary>
    Public Function BooleanFalseToString(ByVal AFormat As String) As String

        Dim Index As Integer

        If String.IsNullOrEmpty(AFormat) Then
            Return "0"
        End If

        Index = AFormat.IndexOf(",")
        Return AFormat.Substring(0, Index)

    End Function

    Public Function BooleanTrueToString(ByVal AFormat As String) As String

        Dim Index As Integer

        If String.IsNullOrEmpty(AFormat) Then
            Return "1"
        End If

        Index = AFormat.IndexOf(",")
        Return AFormat.Substring(Index + 1)

    End Function

    Public Function DoubleQuoted(ByVal s As String) As String

        Return Quote + s + Quote

    End Function

    Public Function EnsureQuote(ByVal s As String) As String

        ' Each end is checked separately, so only a missing quote is added. A one-character string
        ' holding just a quote already counts as quoted at both ends.
        If s.StartsWith(Quote) = False Then
            s = Quote + s
        End If

        If s.EndsWith(Quote) = False Then
            s += Quote
        End If

        Return s

    End Function

    Public Function EnsureSingleQuote(ByVal s As String) As String

        If s.StartsWith(SingleQuote) = False Then
            s = SingleQuote + s
        End If

        If s.EndsWith(SingleQuote) = False Then
            s += SingleQuote
        End If

        Return s

    End Function

    Public Function CutString(ByRef ALine As String, ByVal AStart As Integer, ByVal ALength As Integer) As String

        ' ALine keeps only what follows the cut piece, and any characters before AStart are
        ' dropped as well. With "ABCDEF", 1 and 2 the result is "BC" and ALine becomes "DEF".
        CutString = ALine.Substring(AStart, ALength)
        ALine = ALine.Substring(AStart + ALength)

    End Function

    Public Function IntegerToYesNo(ByVal AVal As Integer) As String

        If AVal = 0 Then
            Return "No"
        Else
            Return "Yes"
        End If

    End Function

    '******************************************************************************************************
    '
    ' Files and directories
    '
    '******************************************************************************************************

    Public Function TimeStamped(ByVal s As String) As String

        Dim sExt As String

        ' Only the file name survives: the folder part of s is dropped by
        ' GetFileNameWithoutExtension. The time stamp, with its leading space, goes between the
        ' name and the original extension.
        sExt = Path.GetExtension(s)
        s = Path.GetFileNameWithoutExtension(s)
        Return Path.ChangeExtension(s + Date.Now.ToString(Timestamp), sExt)

    End Function

    Public Function PrefixedTimeStamped(ByVal s As String) As String

        Dim sExt As String

        sExt = Path.GetExtension(s)
        s = Path.GetFileNameWithoutExtension(s)
        ' Same as TimeStamped, with a fixed application-name prefix added in front of the file
        ' name.
        Return Path.ChangeExtension("Syrelor HgLogger Plus " + s + Date.Now.ToString(Timestamp), sExt)

    End Function

    ''' <summary>
    ''' For a one-character Divider, ALine loses everything up to and including the first Divider.
    ''' When Trim is set, the token and the rest are trimmed. With "a, b" and "," the result is "a" and ALine becomes "b". A
    ''' missing Divider throws.
    ''' </summary>
    Public Function NextToken(ByRef ALine As String, ByVal Divider As String, ByVal Trim As Boolean) As String

        Dim i As Integer

        i = ALine.IndexOf(Divider)
        NextToken = ALine.Substring(0, i)
        ALine = ALine.Substring(i + 1)
        If Trim Then
            NextToken = NextToken.Trim
            ALine = ALine.Trim
        End If

    End Function

    Public Function HardcodedDecimalPointToDouble(ByVal AVal As String) As Double

        ' Turns text that always uses "." as decimal point into the local form before
        ' Double.Parse. Unparseable text throws.
        If uHgLoggerPlusGlobal.DecimalSeparator <> "." Then
            AVal = AVal.Replace(".", uHgLoggerPlusGlobal.DecimalSeparator)
        End If

        Return Double.Parse(AVal)

    End Function

    Public Function HexToBytes(ByVal Hex As String) As Byte()

        Dim Result() As Byte
        Dim i As Integer

        If Hex Is Nothing Then
            Return Nothing
        End If

        ' Two hex digits per byte, so "0A1F" gives 10 and 31. An odd trailing digit is ignored,
        ' and non-hex text throws FormatException.
        ReDim Result(Hex.Length \ 2 - 1)

        For i = 0 To Result.Length - 1
            Result(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
        Next i

        Return Result

    End Function

    Public Sub SaveText(ByVal APath As String, ByVal AText As String)

        Try
            ' Overwrites any existing file, using StreamWriter's default UTF-8 encoding. Write
            ' failures are swallowed.
            Using f As New StreamWriter(APath)
                f.Write(AText)
            End Using
        Catch
        End Try

    End Sub

    Public Function NormalizeSpaces(ByVal AVal As String) As String

        Dim Result As String

        ' Underscores count as spaces. After trimming, the loop repeats until no double space is
        ' left, because one Replace pass can leave a pair behind when there are three or more
        ' spaces in a row.
        Result = AVal.Replace("_", Space(1))
        Result = Result.Trim()

        While Result.IndexOf(Space(2)) > -1
            Result = Result.Replace(Space(2), Space(1))
        End While

        Return Result

    End Function

    Public Function IsValidPath(ByVal APath As String) As Boolean

        Try
            If Not Regex.IsMatch(APath, "^(([a-zA-Z]:|\\)\\)?(((\.)|(\.\.)|([^\\/:\*\?" + Quote + "\|<>\. ](([^\\/:\*\?" + Quote + "\|<>\. ])|([^\\/:\*\?" + Quote + "\|<>]*[^\\/:\*\?" + Quote + "\|<>\. ]))?))\\)*[^\\/:\*\?" + Quote + "\|<>\. ](([^\\/:\*\?" + Quote + "\|<>\. ])|([^\\/:\*\?" + Quote + "\|<>]*[^\\/:\*\?" + Quote + "\|<>\. ]))?$") Then
                Return False
            Else
                ' The pattern allows an optional drive or root, folder names without reserved
                ' characters that do not end in a dot or space, and the "." and ".." parts.
                ' Passing paths must also be shorter than 248 characters. Any exception, such as a
                ' Nothing path, counts as invalid.
                Return (APath.Length < 248)
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function RemoveQuotes(ByVal s As String) As String

        RemoveQuotes = s
        ' Strips exactly one pair of matching double or single quotes from the ends. Mixed or
        ' unbalanced quotes leave the text unchanged.
        If (s.StartsWith(Quote) AndAlso s.EndsWith(Quote)) _
        OrElse (s.StartsWith("'") AndAlso s.EndsWith("'")) Then
            RemoveQuotes = s.Substring(1, s.Length - 2)
        End If

    End Function

    Public Sub Trace(ByVal AMsg As String)
    End Sub

    ' ********************************************************************************
    '
    ' Classes
    '
    ' ********************************************************************************
    Public Class SystemProperties

        ' The version number is from the code. It must match the current version number as recorded on the RD publication.
        <Category("HgLogger Plus"), [ReadOnly](True),
        [Description]("Full version number of this release.")>
        Public ReadOnly Property Version As String
            Get
                ' The Category, Description and ReadOnly attributes on these properties are what a
                ' PropertyGrid uses to group and label them. Each getter reads module state at the
                ' moment it is called. Version is Nothing until InitializeAppGlobals has set
                ' AppFullVersion.
                Return AppFullVersion
            End Get
        End Property

        <Category("System"), [ReadOnly](True),
        [Description]("The current operating system.")>
        Public ReadOnly Property OS As String
            Get
                ' The module-level OS must be qualified, because the name OS inside this class
                ' refers to the property itself.
                Select Case uHgLoggerPlusGlobal.OS
                    Case WindowsPC
                        Return "Windows"
                    Case LinuxPC
                        Return "Linux PC"
                    Case WindowsEmbedded
                        Return "Embedded Windows"
                    Case Else
                        Return "Embedded Linux"
                End Select
            End Get
        End Property

        <Category("System"), [ReadOnly](True),
        [Description]("How the OS stores values in memory.")>
        Public ReadOnly Property LittleEndian As Boolean
            Get
                Return uHgLoggerPlusGlobal.LittleEndian
            End Get
        End Property

        <Category("System"), [ReadOnly](True),
        [Description]("How numeric values are represented based on the local culture settings.")>
        Public ReadOnly Property DecimalSeparator As String
            Get
                Return uHgLoggerPlusGlobal.DecimalSeparator
            End Get
        End Property

        <Category("Connections"),
        [Description]("All defined connections.")>
        Public ReadOnly Property ConnectionCount As Integer
            Get
                Return uConnections.Connections.Count
            End Get
        End Property

        <Category("Connections"),
        [Description]("All enabled connections.")>
        Public ReadOnly Property EnabledConnections As Integer
            Get
                Dim count As Integer

                count = 0
                ' Counts the connections whose Enabled flag is set, walking the whole collection
                ' on every read.
                For Each c As uConnections.Connection In uConnections.Connections
                    If c.Enabled Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        <Category("Connections"),
        [Description]("The last time data was received.")>
        Public ReadOnly Property LastTransmission As String
            Get
                If LastRxTime.Ticks = 0 Then
                    Return "-"
                End If

                Return LastRxTime.ToString(StandardDateTimeFormat)
            End Get
        End Property

        <Category("Startup")>
        <[Description]("Start when the operating system boots up.")>
        Public Property Autostart As Boolean
            Get
                ' The program counts as autostarting only if the Run entry holds exactly this
                ' executable's path. A path written by another copy or build of the program reads
                ' as False.
                Return (AutorunPath(AutorunKey).Equals(Application.ExecutablePath))
            End Get
            Set(ByVal bAutostart As Boolean)
                ' Setting True writes the current executable path under AutorunKey. False removes
                ' the entry, and removing an entry that is absent is not an error.
                If bAutostart Then
                    Autorun(AutorunKey, Application.ExecutablePath)
                Else
                    StopAutorun(AutorunKey)
                End If
            End Set
        End Property

    End Class
End Module
