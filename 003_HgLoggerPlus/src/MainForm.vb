Imports System.Data.SQLite
Imports System.IO
Imports HgLoggerPlus.uConnections

''' <summary>
''' The start window: the connection list with each connection's status, the system properties,
''' and the engine that drains every connection's received lines.
''' </summary>
Public Class MainForm

    Public Sub New()
        InitializeComponent()
        ' Plain coloured squares stand for the status images GetImageKey names.
        For Each Status As KeyValuePair(Of String, Color) In New Dictionary(Of String, Color) From {
            {"OK", Color.LimeGreen}, {"NotOK", Color.Red}, {"Pause", Color.Gray}, {"Warning", Color.Orange}, {"Config", Color.Yellow}}
            Dim Bmp As New Bitmap(16, 16)
            Using G As Graphics = Graphics.FromImage(Bmp)
                G.FillRectangle(New SolidBrush(Status.Value), 2, 2, 12, 12)
            End Using
            imlStatus.Images.Add(Status.Key, Bmp)
        Next
    End Sub

    ''' <summary>
    ''' The connection's window, made by MakeConnectionForm.
    ''' </summary>
    Public Shared Function FormByConnection(AMain As MainForm, AConnection As Connection) As ConnectionForm
        Return AConnection.FForm
    End Function

    Private Function ItemByConnection(AConnection As Connection) As ListViewItem
        For Each Item As ListViewItem In lvConnections.Items
            If Item.Tag Is AConnection Then Return Item
        Next
        Return Nothing
    End Function

    Public Sub ConnectionStatusChangedHandler(AConnection As Connection)
        Dim Item As ListViewItem = ItemByConnection(AConnection)
        If Item Is Nothing Then Return
        Item.ImageKey = AConnection.GetImageKey()
        Item.Text = AConnection.FullName()
        Item.SubItems(1).Text = AConnection.ShortPath()
        If AConnection.FForm IsNot Nothing Then AConnection.FForm.Text = AConnection.FullName()
    End Sub

    Public Sub RefreshSystemProperties()
        ppgSystem.Refresh()
    End Sub

    ''' <summary>
    ''' Makes the connection's window, lists the connection and shows the window where it was last.
    ''' </summary>
    Public Function MakeConnectionForm(AConnection As Connection) As ConnectionForm
        Dim Form As New ConnectionForm(AConnection)
        Dim Item As ListViewItem = lvConnections.Items.Add(AConnection.FullName())
        Item.Tag = AConnection
        Item.SubItems.Add(AConnection.ShortPath())
        Db.ReadForm(Form)
        Form.Show()
        ConnectionStatusChangedHandler(AConnection)
        Return Form
    End Function

    ''' <summary>
    ''' The serial or TCP connection of the reader's SerialConnections row, loaded and opened.
    ''' </summary>
    Public Shared Function LoadConnection(AReader As SQLiteDataReader) As Connection
        If Db.DBInt32Def(AReader, 1, 0) = eHardware.hw2537TCP Then
            Dim T As New TCPConnection()
            T.Load(AReader)
            ' The TCP Load does not open the connection.
            T.Update()
            Return T
        End If
        Dim S As New SerialConnection()
        S.Load(AReader)
        Return S
    End Function

    Private Sub MainFormLoad(sender As Object, e As EventArgs)
        AppStart = Now
        InitializeAppGlobals()
        BAKDir = Path.Combine(AppDataPath, "Backup")
        ConfigWALPath = ConfigPath & "-wal"
        ConfigSHMPath = ConfigPath & "-shm"
        DataWALPath = DataPath & "-wal"
        DataSHMPath = DataPath & "-shm"
        Db.InitializeDb()
        Db.BackUpDb()
        Db.ReadForm(Me)
        ppgSystem.SelectedObject = HgLoggerPlusProperties
        frmEditConnection = New EditConnection()

        ' Load reads the columns by position, in the table's own order.
        Dim Reader As SQLiteDataReader = Db.QueryConfig(Nothing, "SELECT * FROM " & Db.tblSerialConnections)
        If Reader IsNot Nothing Then
            While Reader.Read()
                Dim C As Connection = LoadConnection(Reader)
                Connections.Add(C)
                MakeConnectionForm(C)
            End While
            Db.CleanupReader(Reader, True)
        End If

        tmrEngine.Start()
        uModbus.StartPolling()
    End Sub

    ''' <summary>
    ''' The engine runs on the UI thread: LastRxTime is only set there.
    ''' </summary>
    Private Sub TmrEngineTick(sender As Object, e As EventArgs)
        EngineCounter += 1
        For Each C As Connection In Connections.ToArray()
            ' A batch of lines is handed on here, to the grid and the chart, as the form does a single line.
            If C.ProcessTransmissionLines() Then
                C.FForm.NewLineOf_Measurements_Coming()
                C.FForm.UpdateDataInGrid(C.FForm.grdConnection2537)
            End If
            If TypeOf C Is TCPConnection Then
                Dim WatchDogTriggered, TCPFaulted As Boolean
                CType(C, TCPConnection).CheckWatchDog(WatchDogTriggered, TCPFaulted)
            End If
            ConnectionStatusChangedHandler(C)
        Next
    End Sub

    Private Function SelectedConnection() As Connection
        If lvConnections.SelectedItems.Count = 0 Then Return Nothing
        Return CType(lvConnections.SelectedItems(0).Tag, Connection)
    End Function

    Private Sub BtnConnectionAddClick(sender As Object, e As EventArgs)
        Using Chooser As New ChooseAnalyzerTypeForm()
            If Chooser.ShowDialog(Me) <> DialogResult.OK Then Return
            frmEditConnection.BeginEdit(Nothing, Chooser.AHardwareType = eHardware.hw2537Serial)
        End Using
        ShowEditConnection()
    End Sub

    Private Sub BtnConnectionEditClick(sender As Object, e As EventArgs)
        Dim C As Connection = SelectedConnection()
        If C Is Nothing Then Return
        frmEditConnection.BeginEdit(C)
        ShowEditConnection()
    End Sub

    Private Sub LvConnectionsDoubleClick(sender As Object, e As EventArgs)
        Dim C As Connection = SelectedConnection()
        If C Is Nothing Then Return
        C.FForm.Show()
        C.FForm.Activate()
    End Sub

    ''' <summary>
    ''' Shows the edit dialog prepared by BeginEdit.
    ''' </summary>
    Private Sub ShowEditConnection()
        ApplyConnectionEdit(frmEditConnection.ShowDialog(Me))
    End Sub

    ''' <summary>
    ''' OK hands the proxy's values to the connection, which a new connection joins the list with;
    ''' Abort deletes it.
    ''' </summary>
    Public Sub ApplyConnectionEdit(Result As DialogResult)
        Dim C As Connection = frmEditConnection.EditedConnection
        Dim OldName As String = C.Name

        If Result = DialogResult.OK Then
            If frmEditConnection.IsSerial Then
                ' The serial Assign updates the connection itself.
                C.Assign(frmEditConnection.ProxySerialConnection)
                CType(C, SerialConnection).Post()
            Else
                C.Assign(frmEditConnection.ProxyTCPConnection)
                C.Update()
                CType(C, TCPConnection).Post()
            End If
            ' Post keys the row by name, so a renamed connection leaves its old row behind.
            If Not frmEditConnection.NewConnection AndAlso Not OldName.Equals(C.Name) Then C.Delete(OldName)
            If frmEditConnection.NewConnection Then
                Connections.Add(C)
                MakeConnectionForm(C)
            End If
            ConnectionStatusChangedHandler(C)
            C.FForm.UpdateDataInGrid(C.FForm.grdConnection2537)
        ElseIf Result = DialogResult.Abort Then
            C.Delete()
            C.Close()
            Connections.Remove(C)
            lvConnections.Items.Remove(ItemByConnection(C))
            C.FForm.Dispose()
        End If
        RefreshSystemProperties()
    End Sub

    Private Sub MainFormFormClosing(sender As Object, e As FormClosingEventArgs)
        AppClosing = True
        tmrEngine.Stop()
        uModbus.StopPolling()
        Db.WriteForm(Me)
        For Each C As Connection In Connections
            Db.WriteForm(C.FForm)
            C.Close()
        Next
        Db.CloseDB()
    End Sub
End Class
