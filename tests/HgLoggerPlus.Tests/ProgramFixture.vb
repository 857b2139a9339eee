Imports System.Data.SQLite

''' <summary>
''' The program, started once on its own UI thread with its config folder in a scratch folder,
''' and the 2537 stand-in (stubs/Analyzer2537) for the tests that need it.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' A GUID-named folder per fixture, so every run starts with no config or data.
    ''' </summary>
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "HgLoggerPlus.Tests." & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
    Public Main As MainForm
    Private ReadOnly UiThread As Thread

    Public Sub New()
        ' Set before MainForm is built, so the program's config lands under Home; the start-up
        ' test looks for its file there.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Home)
        ' Set from Shown, so the constructor returns only once the window's handle exists and
        ' Invoke can reach it.
        Dim Started As New ManualResetEventSlim()
        UiThread = New Thread(Sub()
                                  Main = New MainForm()
                                  AddHandler Main.Shown, Sub() Started.Set()
                                  Application.Run(Main)
                              End Sub)
        UiThread.Start()
        Assert.True(Started.Wait(60000), "The main window did not open.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form on its own thread ends Application.Run and with it the thread; Join
        ' waits at most ten seconds.
        Ui(Sub() Main.Close())
        UiThread.Join(10000)
    End Sub

    Public Sub Ui(AnAction As Action)
        Main.Invoke(AnAction)
    End Sub

    Public Function Ui(Of T)(AFunction As Func(Of T)) As T
        ' Invoke blocks the test thread until the delegate has run on the window's thread, and
        ' returns its result as Object, hence the cast.
        Return CType(Main.Invoke(AFunction), T)
    End Function

    Public Shared Sub WaitFor(ACondition As Func(Of Boolean))
        ' Polls every 200 ms for up to 30 seconds and returns quietly on timeout, so callers
        ' assert the condition again afterwards.
        Dim Deadline As Date = Now.AddSeconds(30)
        While Not ACondition() AndAlso Now < Deadline
            Thread.Sleep(200)
        End While
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused loopback port; stopping the listener releases it
        ' for the caller to bind.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Public Shared Function StartAnalyzer(APort As Integer, Optional AModbusPort As Integer = 0, Optional AnArgs As String = "") As Process
        Return Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" --port {2} --delay 20 --modbus-port {3} {4}",
            Path.Combine(Stubs, "Analyzer2537", "bin", "Debug", "net48", "Analyzer2537.exe"), Path.Combine(Stubs, "Analyzer2537", "sample.txt"), APort, If(AModbusPort = 0, FreePort(), AModbusPort), AnArgs)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    ''' <summary>
    ''' A connection added as the edit dialog's Apply and the main window do it.
    ''' </summary>
    Public Function AddConnection(AName As String, Optional ATCPPort As Integer = 0) As Connection
        ' Runs on the window's thread because it drives forms; ATCPPort 0 means a serial
        ' connection, any other value a TCP one on that port.
        Return Ui(Function()
                      Dim Proxy As Connection
                      frmEditConnection.BeginEdit(Nothing, ATCPPort = 0)
                      If ATCPPort = 0 Then
                          Proxy = frmEditConnection.ProxySerialConnection
                      Else
                          Proxy = frmEditConnection.ProxyTCPConnection
                          frmEditConnection.ProxyTCPConnection.TCPPort = CUShort(ATCPPort)
                      End If
                      Proxy.Name = AName
                      Proxy.DataPath = Path.Combine(Home, AName)
                      If ATCPPort = 0 Then frmEditConnection.ApplyASerialConnection() Else frmEditConnection.ApplyATCPConnection()
                      Main.ApplyConnectionEdit(DialogResult.OK)
                      Return ConnectionByName(AName)
                  End Function)
    End Function

    Public Shared Function DataScalar(ASQL As String, AName As String, Optional ADatabase As String = Nothing) As Object
        ' Opens its own connection on each call, to the data database unless another file is
        ' named; COUNT comes back as Long, and an aggregate over no rows as DBNull.
        Using Connection As New SQLiteConnection("Data Source=" & If(ADatabase, DataPath))
            Connection.Open()
            Using Command As New SQLiteCommand(ASQL, Connection)
                Command.Parameters.AddWithValue("@Name", AName)
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Shared Function RowCount(ATable As String, AName As String) As Integer
        ' The table name is spliced into the text because SQLite parameters stand only for values.
        Return CInt(DataScalar("SELECT COUNT(*) FROM " & ATable & " WHERE Name=@Name", AName))
    End Function
End Class

''' <summary>
''' All classes tagged Collection("Program") share this one fixture and program instance, and xUnit
''' runs their tests one after another.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
