Imports HgLoggerPlus.uConnections

''' <summary>
''' One window per connection. Its grid shows the connection's rows in virtual mode, paged from
''' the data database by the connection's grid preset.
''' </summary>
Public Class ConnectionForm

    Public FConnection As Connection
    Public FGridPreset As String = "Transmission lines"
    Public Cache2537 As Db.VirtualDbCache

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(AConnection As Connection)
        Me.New()
        FConnection = AConnection
        FConnection.FForm = Me
        ' The window's saved position is kept under this name.
        Name = MakeObjectName(Name, AConnection.Name)
        Text = AConnection.FullName()
        Cache2537 = New Db.VirtualDbCache(AConnection.Name, grdConnection2537, Db.tblGridPreset, 500)
        UpdateDataInGrid(grdConnection2537)
    End Sub

    ''' <summary>
    ''' Reloads the grid from its cache, so new rows and a renamed connection show.
    ''' </summary>
    Public Sub UpdateDataInGrid(AGrid As DataGridView)
        Dim Cache As Db.VirtualDbCache = CType(AGrid.Tag, Db.VirtualDbCache)
        Cache.FConnection = FConnection.Name
        Cache.SetPreset(If(AGrid Is grdConnection2537, FGridPreset, Cache.FPreset))
        AGrid.Invalidate()
    End Sub

    ''' <summary>
    ''' A single measurement line was stored; the grid is refreshed by UpdateDataInGrid.
    ''' </summary>
    Public Sub NewLineOf_Measurements_Coming()
    End Sub

    Public Sub NewLineOf_1130_1135_Coming()
    End Sub

    Public Sub UpdateSensorView(i As Integer, Changed As Boolean)
    End Sub

    Public Sub SensorDataReceivedHandler(Sender As Connection, sensorDevice As uModbus_11301135_Sensors.SensorDevice)
    End Sub

    Private Sub GrdConnection2537CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
        e.Value = Cache2537.RetrieveElement(e.ColumnIndex, e.RowIndex)
    End Sub

    ''' <summary>
    ''' Closing the window only hides it while the program runs; the main window shows it again.
    ''' </summary>
    Private Sub ConnectionFormFormClosing(sender As Object, e As FormClosingEventArgs)
        If Not AppClosing AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub
End Class
