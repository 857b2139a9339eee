''' <summary>
''' Lets a user build a query preset: a set of instrument or sensor columns and SQL conditions,
''' shown in WinForms list boxes and copied into a Db.Preset. The constructor builds the column
''' catalogue and registers condition column names in Db. BeginEdit must run before the form is
''' shown: it sets the controls for the mode, loads or creates the preset, and fills the list boxes.
''' The button handlers then edit lbSelect and the condition list bound to
''' EditedPreset.ConditionList. BtnOkClick checks the input and writes the columns back, adding a
''' leading time column and a Name condition that depend on the mode and the timing combo.
''' </summary>
Public Class PresetEdit

    ''' <summary>
    ''' Data type of a column. List columns take their values from Allowed, and
    ''' GetCompatibleColumnNames returns no partners for them.
    ''' </summary>
    Public Enum ColType
        List
        Str
        Int
        Float
    End Enum

    ''' <summary>
    ''' Decides which check box offers a column in lbAll. Is2537NotChart columns are offered only
    ''' when the form is not in chart mode.
    ''' </summary>
    Public Enum PresetColumnCategory
        Is2537
        Is2537NotChart
        Is1130
        Is1135
    End Enum

    ''' <summary>
    ''' One selectable column. ToString returns Name, so the list boxes display the qualified column
    ''' name.
    ''' </summary>
    Public Class PresetColumn
        Public Name As String
        Public Category As PresetColumnCategory
        Public DataType As ColType
        Public Allowed As New List(Of String)
        ''' <summary>
        ''' Allowed gets a copy of each entry of AList. An empty array leaves Allowed empty, as for
        ''' the Str, Int and Float columns below.
        ''' </summary>
        Public Sub New(AName As String, AType As ColType, AList() As String, ACat As PresetColumnCategory)
            Name = AName
            DataType = AType
            Category = ACat
            For Each item In AList
                Allowed.Add(item)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' The column catalogue, filled once in the constructor. Its order sets the order of lbAll, and
    ''' every name lookup searches it.
    ''' </summary>
    Public PresetColumns As New List(Of PresetColumn)

    ''' <summary>
    ''' Set by BeginEdit, either to the loaded preset or to a new default one. BtnOkClick overwrites
    ''' its name, mode, columns and conditions.
    ''' </summary>
    Public EditedPreset As Db.Preset = Nothing
    Private FMode As uHgLoggerPlusGlobal.PresetMode
    ''' <summary>
    ''' True while BeginEdit sets the controls, so Chk2537CheckedChanged returns at once instead of
    ''' rebuilding lbAll partway through.
    ''' </summary>
    Private FUpdating As Boolean
    Private FConnection As String

    Public ConditionList As New List(Of Db.SQLCondition)

    Public Sub New()

        ' This call is required by designer.
        InitializeComponent()

        ' Add initialization after the InitializeComponent() call.
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentActivity", ColType.List, {"'Cleaning'", "'Zero'", "'Continuous'", "'Measuring'", "-"}, PresetColumnCategory.Is2537NotChart))
        ' Entries in Allowed are kept as written. Activity values carry their own SQL quotes, and
        ' cartridge and flag values have none.
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentCartridge", ColType.List, {"A", "B"}, PresetColumnCategory.Is2537NotChart))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentZeroSubtraction", ColType.List, {"0", "1"}, PresetColumnCategory.Is2537NotChart))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentDesorbtionFlag", ColType.Str, {}, PresetColumnCategory.Is2537NotChart))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentEventFlag", ColType.List, {"0", "1", "2", "3", "4", "5", "6", "7"}, PresetColumnCategory.Is2537NotChart))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentABCycle", ColType.Int, {}, PresetColumnCategory.Is2537NotChart))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentSampleVolume", ColType.Float, {}, PresetColumnCategory.Is2537))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentBaselineVoltage", ColType.Float, {}, PresetColumnCategory.Is2537))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentBaselineStdDev", ColType.Float, {}, PresetColumnCategory.Is2537))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentPeakMaxVoltage", ColType.Float, {}, PresetColumnCategory.Is2537))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentPeakArea", ColType.Float, {}, PresetColumnCategory.Is2537))
        PresetColumns.Add(New PresetColumn("Measurements.InstrumentConcentration", ColType.Float, {}, PresetColumnCategory.Is2537))

        PresetColumns.Add(New PresetColumn("Sensors.Denuder", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.DenuderSp1", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.DenuderSp2", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.SampleLine", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.SampleLineSp1", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.SampleLineSp2", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.ExternalHeater", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.ExternalHeaterSp1", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.ExternalHeaterSp2", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.Case1130", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.Case1130Sp1", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.Case1130Sp2", ColType.Float, {}, PresetColumnCategory.Is1130))
        PresetColumns.Add(New PresetColumn("Sensors.SampleFlow", ColType.Float, {}, PresetColumnCategory.Is1130))


        PresetColumns.Add(New PresetColumn("Sensors.Particulate", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.ParticulateSp1", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.ParticulateSp2", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.Pyrolizer", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.PyrolizerSp1", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.PyrolizerSp2", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.Case1135", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.Case1135Sp1", ColType.Float, {}, PresetColumnCategory.Is1135))
        PresetColumns.Add(New PresetColumn("Sensors.Case1135Sp2", ColType.Float, {}, PresetColumnCategory.Is1135))

        ' Db.ConditionColumns is cleared and rebuilt on each construction. Only names starting
        ' with "Readings." are skipped, so every column here, all Measurements. or Sensors., is
        ' registered.
        Db.ConditionColumns.Clear()
        For Each col In PresetColumns
            If Not col.Name.StartsWith("Readings.", StringComparison.OrdinalIgnoreCase) Then
                Db.ConditionColumns.Add(col.Name)
            End If
        Next

        ' Db.ConditionSensorColumns gets the Sensors. subset: the 13 Is1130 columns plus the 9
        ' Is1135 columns, 22 in all.
        Db.ConditionSensorColumns.Clear()
        For Each col In PresetColumns
            If col.Name.StartsWith("Sensors.", StringComparison.OrdinalIgnoreCase) Then
                Db.ConditionSensorColumns.Add(col.Name)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Case-insensitive lookup that returns the first match, or Nothing when the name is not in the
    ''' catalogue.
    ''' </summary>
    Public Function ColumnByName(AName As String) As PresetColumn
        For Each col In PresetColumns
            If col.Name.Equals(AName, StringComparison.OrdinalIgnoreCase) Then
                ColumnByName = col
                Exit Function
            End If
        Next
        ColumnByName = Nothing
    End Function

    ''' <summary>
    ''' Steps run in this order: control states, loading the preset, parsing, timing, lbSelect,
    ''' conditions, and last lbAll. The check boxes must hold their final values before
    ''' Chk2537CheckedChanged reads them.
    ''' </summary>
    Public Sub BeginEdit(AMode As uHgLoggerPlusGlobal.PresetMode, AConnection As String, APresetName As String)
        FMode = AMode
        FUpdating = True
        FConnection = AConnection
        txtPreset.Text = APresetName
        ' Mode2537 locks the 2537 box on and the sensor boxes off. Mode1130 locks 2537 off, and
        ' its timing combo is fixed at 0. Chart mode enables all three boxes. Any other mode
        ' leaves the controls as they are.
        Select Case AMode
            Case uHgLoggerPlusGlobal.PresetMode.Mode2537
                chk1130.Checked = False
                chk1130.Enabled = False
                chk1135.Checked = False
                chk1135.Enabled = False
                chk2537.Enabled = False
                chk2537.Checked = True
                cbbTiming.SelectedIndex = 1
                cbbTiming.Enabled = True
            Case uHgLoggerPlusGlobal.PresetMode.Mode1130
                chk1130.Checked = True
                chk1130.Enabled = True
                chk1135.Checked = True
                chk1135.Enabled = True
                chk2537.Enabled = False
                chk2537.Checked = False
                cbbTiming.SelectedIndex = 0
                cbbTiming.Enabled = False
            Case uHgLoggerPlusGlobal.PresetMode.ModeChart
                chk1130.Checked = True
                chk1130.Enabled = True
                chk1135.Checked = True
                chk1135.Enabled = True
                chk2537.Enabled = True
                chk2537.Checked = True
                cbbTiming.SelectedIndex = 0
                cbbTiming.Enabled = True
        End Select


        ' When no stored preset is found, a new one is built with a default SELECT for the mode.
        ' The chart default lists three Sensors columns.
        EditedPreset = Db.LoadPreset(AMode, APresetName)
        If EditedPreset Is Nothing Then
            EditedPreset = New Db.Preset
            EditedPreset.Mode = AMode
            Select Case AMode
                Case uHgLoggerPlusGlobal.PresetMode.Mode2537
                    EditedPreset.SQL = "SELECT Measurements.InstrumentActivity,Measurements.InstrumentCartridge,Measurements.InstrumentDesorbtionFlag,Measurements.InstrumentEventFlag,Measurements.InstrumentSampleVolume,Measurements.InstrumentPeakArea,Measurements.InstrumentConcentration FROM Measurements"
                Case uHgLoggerPlusGlobal.PresetMode.Mode1130
                    EditedPreset.SQL = "SELECT Sensors.Denuder,Sensors.SampleLine,Sensors.ExternalHeater,Sensors.Case1130,Sensors.SampleFlow,Sensors.Particulate,Sensors.Pyrolizer,Sensors.Case1135 FROM Sensors"
                Case Else
                    EditedPreset.SQL = "SELECT Sensors.Denuder,Sensors.SampleLine,Sensors.ExternalHeater FROM Sensors"
            End Select

        End If
        ' Parse runs on both loaded and new presets, before Columns, ConditionList and FSQL are
        ' read below.
        EditedPreset.Parse()

        ' This reverses BtnOkClick, which prepends Measurements.InstrumentTime for timing index 1
        ' and Measurements.InstrumentRxTimeLocal for index 0. The result overrides the index set
        ' per mode above.
        If Db.FirstSQLColumn(EditedPreset.FSQL).Contains("InstrumentTime") Then
            cbbTiming.SelectedIndex = 1
        Else
            cbbTiming.SelectedIndex = 0
        End If
        lbSelect.Items.Clear()
        ' Names missing from the catalogue are dropped. This includes the time column BtnOkClick
        ' prepends, such as Sensors.ComputerRxTimeLocal, so it is not shown as a user column on
        ' reload.
        For Each col In EditedPreset.Columns
            Dim colX = ColumnByName(col)
            If colX IsNot Nothing Then
                lbSelect.Items.Add(colX)
            End If
        Next


        ' Removal runs backwards so that removing an item does not shift the next unchecked item
        ' into the current index. BtnOkClick does the same pass again.
        For ix = EditedPreset.ConditionList.Count - 1 To 0 Step -1
            Dim cc = EditedPreset.ConditionList(ix)
            If cc.IsSilent() Then
                EditedPreset.ConditionList.Remove(cc)
            End If
        Next

        ' The handlers cast this DataSource to BindingList(Of Db.SQLCondition), so ConditionList
        ' must be of that type for them to work.
        lbCondition.DataSource = EditedPreset.ConditionList


        ' The flag is cleared before the call, because Chk2537CheckedChanged returns at once while
        ' FUpdating is True. ManageTiming then applies the lock for sensor columns on top of the
        ' index chosen above.
        FUpdating = False
        Chk2537CheckedChanged(Nothing, Nothing)
        ManageTiming()
    End Sub

    ''' <summary>
    ''' Unlike ColumnByName, this compares with String.Equals(String), which is ordinal and
    ''' case-sensitive, and it searches only the list passed in.
    ''' </summary>
    Public Function FindPresetColumn(AList As List(Of PresetColumn), s As String) As PresetColumn
        For Each pc In AList
            If pc.Name.Equals(s) Then
                FindPresetColumn = pc
                Exit Function
            End If
        Next
        FindPresetColumn = Nothing
    End Function

    ''' <summary>
    ''' Returns a new list each call, in catalogue order, so callers can add to it without touching
    ''' PresetColumns.
    ''' </summary>
    Public Function FilteredColumns(ACat As PresetColumnCategory) As List(Of PresetColumn)
        Dim Columns As New List(Of PresetColumn)
        For Each Col In PresetColumns
            If Col.Category = ACat Then Columns.Add(Col)
        Next
        Return Columns
    End Function

    ''' <summary>
    ''' Partners share the DataType and are matched by reference, not by name.
    ''' Measurements.InstrumentABCycle is the only Int column, so it gets an empty list.
    ''' Measurements.InstrumentSampleVolume gets the other 27 of the 28 Float columns.
    ''' </summary>
    Public Function GetCompatibleColumnNames(AColumn As PresetColumn) As List(Of String)
        Dim Result As New List(Of String)
        If AColumn.DataType = ColType.List Then Return Result
        For Each Col In PresetColumns
            If (Col.DataType = AColumn.DataType) AndAlso Not (Col Is AColumn) Then
                Result.Add(Col.Name)
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Tests each name with Contains, not StartsWith, on the PresetColumn items in lbSelect.
    ''' </summary>
    Public Function HasMeasurementColumn() As Boolean
        For Each Col In lbSelect.Items
            If CType(Col, PresetColumn).Name.Contains("Measurements.") Then Return True
        Next
        Return False
    End Function

    Public Function HasSensorColumn() As Boolean
        For Each Col In lbSelect.Items
            If CType(Col, PresetColumn).Name.Contains("Sensors.") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when lbSelect holds at least one Measurements column and at least one Sensors column.
    ''' BtnAddColClick uses this to find mixes that conflict with Measurements conditions.
    ''' </summary>
    Public Function MixedMode() As Boolean
        Return HasMeasurementColumn() AndAlso HasSensorColumn()
    End Function

    Public Function HasMeasurementCondition() As Boolean
        For Each CC In CType(lbCondition.DataSource, ComponentModel.BindingList(Of Db.SQLCondition))
            If CC.Column.Contains("Measurements.") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' When any sensor column is selected, timing is forced to index 0 and locked. In chart mode a
    ''' disabled combo makes BtnOkClick use the Sensors time column and the Sensors.Name condition.
    ''' </summary>
    Public Sub ManageTiming()
        If HasSensorColumn() Then
            cbbTiming.SelectedIndex = 0
            cbbTiming.Enabled = False
        Else
            cbbTiming.Enabled = True
        End If
    End Sub

    Public Sub BtnAddColClick(sender As Object, e As EventArgs)
        Try
            ' The items in both list boxes are the same PresetColumn instances from the catalogue,
            ' so Contains finds a column that is already selected and no duplicate is added.
            For Each Item In lbAll.SelectedItems
                If Not lbSelect.Items.Contains(Item) Then
                    lbSelect.Items.Add(Item)
                End If
            Next

            ' Yes removes every condition whose column contains "Measurements". No instead removes
            ' every Measurements column from lbSelect, including ones selected before this click.
            ' Both loops run backwards so removals do not skip entries.
            If MixedMode() AndAlso HasMeasurementCondition() Then
                If MessageBox.Show(
    "When you combine 2537 data(Measurements) with 1130 data(Sensors), you cannot filter on Measurements columns. Remove the Measurement conditions to allow mixing the data?",
    "HgLogger Plus", MessageBoxButtons.YesNo, MessageBoxIcon.Question) =
        DialogResult.Yes Then
                    With CType(lbCondition.DataSource, ComponentModel.BindingList(Of Db.SQLCondition))
                        Dim SqlCondition As Db.SQLCondition
                        For Ix = .Count - 1 To 0 Step -1
                            SqlCondition = .Item(Ix)
                            If SqlCondition.Column.Contains("Measurements") Then .Remove(SqlCondition)
                        Next
                    End With
                Else
                    For ix = lbSelect.Items.Count - 1 To 0 Step -1
                        If CType(lbSelect.Items(ix), PresetColumn).Name.Contains("Measurements.") Then
                            lbSelect.Items.RemoveAt(ix)

                        End If
                    Next

                End If

            End If
            ManageTiming()
        Catch
        End Try
    End Sub

    Public Sub BtnRemoveColClick(sender As Object, e As EventArgs)
        If lbSelect.SelectedItem IsNot Nothing Then
            lbSelect.Items.Remove(lbSelect.SelectedItem)
            ManageTiming()
        End If
    End Sub

    ''' <summary>
    ''' Also handles btnDown, which is told apart by sender. Example: with A,B,C and A selected,
    ''' Down gives IX 1; removing A leaves B,C, and inserting at 1 gives B,A,C. Moving past either
    ''' end exits.
    ''' </summary>
    Public Sub BtnUpClick(sender As Object, e As EventArgs)
        If lbSelect.SelectedItem Is Nothing Then Exit Sub
        Dim Dir As Integer = -1
        If sender Is btnDown Then Dir = 1
        Dim IX = lbSelect.SelectedIndex + Dir
        If (IX < 0) OrElse (IX >= lbSelect.Items.Count) Then Exit Sub
        Dim x = lbSelect.SelectedItem
        lbSelect.Items.Remove(x)
        lbSelect.Items.Insert(IX, x)
        lbSelect.SetSelected(IX, True)
    End Sub

    Public Sub AddColumns(AList As List(Of PresetColumn))
        For Each Col In AList
            lbAll.Items.Add(Col)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds lbAll from the current check boxes in a fixed order: 2537-only columns (outside
    ''' chart mode), then 2537, then 1130, then 1135. lbSelect is left alone, so columns already
    ''' selected stay even after their box is unchecked.
    ''' </summary>
    Public Sub Chk2537CheckedChanged(sender As Object, e As EventArgs)
        If FUpdating Then Exit Sub
        lbAll.BeginUpdate()
        Try
            lbAll.Items.Clear()
            If chk2537.Checked Then
                If FMode <> uHgLoggerPlusGlobal.PresetMode.ModeChart Then AddColumns(FilteredColumns(PresetColumnCategory.Is2537NotChart))
                AddColumns(FilteredColumns(PresetColumnCategory.Is2537))
            End If
            If chk1130.Checked Then AddColumns(FilteredColumns(PresetColumnCategory.Is1130))
            If chk1135.Checked Then AddColumns(FilteredColumns(PresetColumnCategory.Is1135))
        Finally
            ' EndUpdate is in Finally, so drawing resumes even if filling lbAll throws.
            lbAll.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' The shared editor's Proxy is loaded from a new condition. The condition is copied back from
    ''' Proxy and added to the bound list only when the dialog returns OK.
    ''' </summary>
    Public Sub BtnWhereAddClick(sender As Object, e As EventArgs)
        Dim SqlCondition As New Db.SQLCondition
        uHgLoggerPlusGlobal.frmConditionEditor.Proxy.Assign(SqlCondition)
        If uHgLoggerPlusGlobal.frmConditionEditor.ShowDialog() = DialogResult.OK Then
            SqlCondition.Assign(uHgLoggerPlusGlobal.frmConditionEditor.Proxy)
            CType(lbCondition.DataSource, ComponentModel.BindingList(Of Db.SQLCondition)).Add(SqlCondition)
        End If
    End Sub

    Public Sub BtnWhereDeleteClick(sender As Object, e As EventArgs)
        If lbCondition.SelectedItem IsNot Nothing Then
            ' Removing the item through the BindingList also updates lbCondition and
            ' EditedPreset.ConditionList, since they are the same list.
            CType(lbCondition.DataSource, ComponentModel.BindingList(Of Db.SQLCondition)).Remove(CType(lbCondition.SelectedItem, Db.SQLCondition))
        End If
    End Sub

    ''' <summary>
    ''' The selected condition is changed in place. Setting DataSource to Nothing and back makes
    ''' lbCondition re-read its items, so the edited text appears even after Cancel.
    ''' </summary>
    Public Sub BtnEditConditionClick(sender As Object, e As EventArgs)
        If lbCondition.SelectedItem IsNot Nothing Then
            Dim SqlCondition = CType(lbCondition.SelectedItem, Db.SQLCondition)
            uHgLoggerPlusGlobal.frmConditionEditor.Proxy.Assign(SqlCondition)
            If uHgLoggerPlusGlobal.frmConditionEditor.ShowDialog() = DialogResult.OK Then
                SqlCondition.Assign(uHgLoggerPlusGlobal.frmConditionEditor.Proxy)
            End If
            'Update list
            lbCondition.DataSource = Nothing
            lbCondition.DataSource = EditedPreset.ConditionList
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult to None keeps the dialog open after a failed check or a declined
    ''' overwrite. EditedPreset is changed only after all three checks pass.
    ''' </summary>
    Public Sub BtnOkClick(sender As Object, e As EventArgs)
        If lbSelect.Items.Count = 0 Then
            MessageBox.Show("At least one column must be selected.", "HgLogger Plus", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.None
            Exit Sub
        End If
        If String.IsNullOrEmpty(txtPreset.Text) Then
            MessageBox.Show("Presets must have a name.", "HgLogger Plus", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.None
            Exit Sub
        End If
        ' Spaces are normalised before the existence check, so the name that is checked is the
        ' same name that gets stored.
        txtPreset.Text = uHgLoggerPlusGlobal.NormalizeSpaces(txtPreset.Text)
        If Db.PresetExists(FMode, txtPreset.Text) Then
            If MessageBox.Show("A preset with this name exists. Overwrite?", "HgLogger Plus", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                DialogResult = DialogResult.None
                Exit Sub
            End If
        End If
        EditedPreset.FName = txtPreset.Text
        EditedPreset.FMode = FMode
        EditedPreset.FSQL = ""

        ' Columns are rebuilt from lbSelect in its displayed order, which the Up and Down buttons
        ' control.
        EditedPreset.Columns.Clear()
        For Each col As PresetColumn In lbSelect.Items
            EditedPreset.Columns.Add(col.Name)
        Next
        For ix = EditedPreset.ConditionList.Count - 1 To 0 Step -1
            Dim cc = EditedPreset.ConditionList(ix)
            If cc.IsSilent() Then
                EditedPreset.ConditionList.Remove(cc)
            End If
        Next
        ' A time column and a Name = "[HgLoggerPlusConnectionName]" condition are put at index 0
        ' of each list. Timing index 0 maps to InstrumentRxTimeLocal and index 1 to
        ' InstrumentTime, which BeginEdit reads back.
        Select Case FMode
            Case uHgLoggerPlusGlobal.PresetMode.Mode2537
                If cbbTiming.SelectedIndex = 0 Then
                    EditedPreset.Columns.Insert(0, "Measurements.InstrumentRxTimeLocal")
                Else
                    EditedPreset.Columns.Insert(0, "Measurements.InstrumentTime")
                End If
                Dim SqlCondition = New Db.SQLCondition
                SqlCondition.FColumn = "Measurements.Name"
                SqlCondition.FCondition = "="
                SqlCondition.FValue = "[HgLoggerPlusConnectionName]"
                EditedPreset.ConditionList.Insert(0, SqlCondition)
            Case uHgLoggerPlusGlobal.PresetMode.Mode1130
                EditedPreset.Columns.Insert(0, "Sensors.ComputerRxTimeLocal")
                Dim SqlCondition = New Db.SQLCondition
                SqlCondition.FColumn = "Sensors.Name"
                SqlCondition.FCondition = "="
                SqlCondition.FValue = "[HgLoggerPlusConnectionName]"
                EditedPreset.ConditionList.Insert(0, SqlCondition)
            ' Chart mode. The combo is disabled only when ManageTiming found a sensor column. For
            ' example, selecting Sensors.Denuder gives Columns Sensors.ComputerRxTimeLocal,
            ' Sensors.Denuder and a Sensors.Name condition.
            Case Else
                If cbbTiming.Enabled Then
                    If cbbTiming.SelectedIndex = 0 Then
                        EditedPreset.Columns.Insert(0, "Measurements.InstrumentRxTimeLocal")
                    Else
                        EditedPreset.Columns.Insert(0, "Measurements.InstrumentTime")
                    End If
                    Dim SqlCondition = New Db.SQLCondition
                    SqlCondition.FColumn = "Measurements.Name"
                    SqlCondition.FCondition = "="
                    SqlCondition.FValue = "[HgLoggerPlusConnectionName]"
                    EditedPreset.ConditionList.Insert(0, SqlCondition)
                Else
                    EditedPreset.Columns.Insert(0, "Sensors.ComputerRxTimeLocal")
                    Dim SqlCondition = New Db.SQLCondition
                    SqlCondition.FColumn = "Sensors.Name"
                    SqlCondition.FCondition = "="
                    SqlCondition.FValue = "[HgLoggerPlusConnectionName]"
                    EditedPreset.ConditionList.Insert(0, SqlCondition)
                End If

        End Select


    End Sub
End Class
