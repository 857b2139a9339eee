Imports HgLoggerPlus.uConnections
Imports HgLoggerPlus.uModbus_11301135_Sensors

''' <summary>
''' The connection window's 1130/1135 part, below the 2537 grid: the sensor view (each sensor's
''' value and its two setpoints, which the user sets there) and the 1130 grid, paged from the
''' Sensors table by a GridPreset1130 preset. It shows once sensor data arrives.
''' </summary>
Partial Class ConnectionForm

    Public Cache1130 As Db.VirtualDbCache
    Public pnlSensors As Panel
    Public grdSensorView As DataGridView
    Public grdConnection1130 As DataGridView
    Public cboPreset1130 As ComboBox
    ''' <summary>
    ''' The device whose SensorList the sensor view shows: the polled one or the merge-output one.
    ''' </summary>
    Public FSensorViewDevice As SensorDevice

    Private Sub InitSensorViews()
        ' The panel starts hidden unless the connection already has a sensor device.
        ' SensorDataReceivedHandler makes it visible on the first reading.
        pnlSensors = New Panel With {.Dock = DockStyle.Bottom, .Height = 220, .Visible = FConnection.FSensorDevice IsNot Nothing}
        Dim Split As New SplitContainer With {.Dock = DockStyle.Fill, .SplitterDistance = 380}
        ' In virtual mode the grid holds no values. It asks CellValueNeeded for each cell and
        ' reports typed values through CellValuePushed. Its RowCount is set by
        ' SensorDataReceivedHandler.
        grdSensorView = New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .RowHeadersVisible = False,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        For Each Header As String In {"Sensor", "Value", "Setpoint 1", "Setpoint 2", "Last transmission"}
            grdSensorView.Columns.Add(Header, Header)
        Next
        ' Only the two setpoint columns stay editable here, and GrdSensorViewCellBeginEdit narrows
        ' that further for each row.
        grdSensorView.Columns(0).ReadOnly = True
        grdSensorView.Columns(1).ReadOnly = True
        grdSensorView.Columns(4).ReadOnly = True
        grdSensorView.Columns(4).DefaultCellStyle.Format = "HH:mm:ss"
        AddHandler grdSensorView.CellValueNeeded, AddressOf GrdSensorViewCellValueNeeded
        AddHandler grdSensorView.CellBeginEdit, AddressOf GrdSensorViewCellBeginEdit
        AddHandler grdSensorView.CellValuePushed, AddressOf GrdSensorViewCellValuePushed

        grdConnection1130 = New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .ReadOnly = True, .RowHeadersVisible = False,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells}
        ' The lambda reads the Cache1130 field when a cell is drawn, so it works even though the
        ' cache is created a few steps later.
        AddHandler grdConnection1130.CellValueNeeded, Sub(sender, e) e.Value = Cache1130.RetrieveElement(e.ColumnIndex, e.RowIndex)
        cboPreset1130 = New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboPreset1130.Items.AddRange(Db.LoadPresets(PresetMode.Mode1130).Select(Function(P) P.Name).ToArray())
        Cache1130 = New Db.VirtualDbCache(FConnection.Name, grdConnection1130, Db.tblGridPreset1130, 500)
        ' The chosen preset is stored on the cache. UpdateDataInGrid then passes Cache.FPreset to
        ' SetPreset for this grid, while the 2537 grid uses FGridPreset instead.
        AddHandler cboPreset1130.SelectedIndexChanged, Sub()
                                                           Cache1130.FPreset = cboPreset1130.Text
                                                           UpdateDataInGrid(grdConnection1130)
                                                       End Sub

        Split.Panel1.Controls.Add(grdSensorView)
        Split.Panel2.Controls.Add(grdConnection1130)
        Split.Panel2.Controls.Add(cboPreset1130)
        pnlSensors.Controls.Add(Split)
        Controls.Add(pnlSensors)
        ' Selecting the first preset after the handler is attached and Cache1130 exists fires
        ' SelectedIndexChanged, which gives the 1130 grid its first preset. With no presets, the
        ' grid gets none.
        If cboPreset1130.Items.Count > 0 Then cboPreset1130.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A row of the Sensors table was stored: the 1130 grid shows it.
    ''' </summary>
    Public Sub NewLineOf_1130_1135_Coming()
        chart.ANewSensorsLineComing()
        UpdateDataInGrid(grdConnection1130)
    End Sub

    Public Sub UpdateSensorView(i As Integer, Changed As Boolean)
        ' An index past RowCount is ignored, for example before SensorDataReceivedHandler has
        ' sized the view to the device's sensor list.
        If i < grdSensorView.RowCount Then grdSensorView.InvalidateRow(i)
    End Sub

    ''' <summary>
    ''' The sensor device saved a reading: the sensor view shows that device's sensors.
    ''' </summary>
    Public Sub SensorDataReceivedHandler(Sender As Connection, sensorDevice As SensorDevice)
        ' The rows are reset when the view switches devices (polled or merge output), even if the
        ' count is equal, or when the sensor list length changes. Otherwise rows repaint through
        ' UpdateSensorView.
        If FSensorViewDevice IsNot sensorDevice OrElse grdSensorView.RowCount <> sensorDevice.SensorList.Count Then
            FSensorViewDevice = sensorDevice
            grdSensorView.RowCount = sensorDevice.SensorList.Count
        End If
        pnlSensors.Visible = True
    End Sub

    Private Sub GrdSensorViewCellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
        ' The cell stays empty while no device is shown or the row lies past the device's list.
        If FSensorViewDevice Is Nothing OrElse e.RowIndex >= FSensorViewDevice.SensorList.Count Then Return
        Dim Item As SensorItem = FSensorViewDevice.SensorList(e.RowIndex)
        Dim Value As Double
        Select Case e.ColumnIndex
            Case 0 : e.Value = Item.Name : Return
            Case 1 : Value = Item.Value
            ' A sensor without a setpoint datapoint yields NaN. The final check turns that into an
            ' empty cell instead of the text NaN.
            Case 2 : Value = If(Item.FSPDtp1 Is Nothing, Double.NaN, Item.Setpoint1)
            Case 3 : Value = If(Item.FSPDtp2 Is Nothing, Double.NaN, Item.Setpoint2)
            Case Else
                ' Date.MinValue means nothing was ever transmitted, so the cell stays empty.
                If Item.LastTransmission > Date.MinValue Then e.Value = Item.LastTransmission
                Return
        End Select
        If Not Double.IsNaN(Value) Then e.Value = Value
    End Sub

    ''' <summary>
    ''' Only the polled device's setpoints can be set; sample flow has none.
    ''' </summary>
    Private Sub GrdSensorViewCellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        Dim Item As SensorItem = FSensorViewDevice.SensorList(e.RowIndex)
        ' The If picks FSPDtp1 for column 2 and FSPDtp2 otherwise, since only column 3 can be the
        ' other editable column. Editing is cancelled for the merge-output device or a missing
        ' setpoint datapoint.
        e.Cancel = FSensorViewDevice IsNot FConnection.FSensorDevice OrElse If(e.ColumnIndex = 2, Item.FSPDtp1, Item.FSPDtp2) Is Nothing
    End Sub

    Private Sub GrdSensorViewCellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs)
        Dim Value As Double
        ' Text that does not parse as a Double in the current culture is dropped, and the setpoint
        ' keeps its old value.
        If Not Double.TryParse(CStr(e.Value), Value) Then Return
        Dim Item As SensorItem = FSensorViewDevice.SensorList(e.RowIndex)
        ' Column 2 sets Setpoint1; any other column, which can only be column 3, sets Setpoint2.
        If e.ColumnIndex = 2 Then Item.Setpoint1 = Value Else Item.Setpoint2 = Value
    End Sub
End Class
