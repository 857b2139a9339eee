Partial Class PresetEdit
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(PresetEdit))
        btnCancel = New Button()
        btnOk = New Button()
        cbbTiming = New ComboBox()
        chk2537 = New CheckBox()
        chk1135 = New CheckBox()
        chk1130 = New CheckBox()
        btnUp = New Button()
        btnDown = New Button()
        labColumns = New Label()
        labWhere = New Label()
        btnWhereDelete = New Button()
        btnWhereAdd = New Button()
        lbAll = New ListBox()
        lbSelect = New ListBox()
        btnAddCol = New Button()
        btnRemoveCol = New Button()
        txtPreset = New TextBox()
        lbCondition = New ListBox()
        btnEditCondition = New Button()
        labName = New Label()
        SuspendLayout()
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(970, 572)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 5
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnOk
        ' 
        btnOk.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOk.DialogResult = DialogResult.OK
        btnOk.Location = New Point(889, 572)
        btnOk.Name = "btnOk"
        btnOk.Size = New Size(75, 23)
        btnOk.TabIndex = 6
        btnOk.Text = "Ok"
        btnOk.UseVisualStyleBackColor = True
        AddHandler btnOk.Click, AddressOf BtnOkClick
        ' 
        ' cbbTiming
        ' 
        cbbTiming.DropDownStyle = ComboBoxStyle.DropDownList
        cbbTiming.FormattingEnabled = True
        cbbTiming.Items.AddRange(New Object() {"Use computer time", "Use Analyzer time"})
        cbbTiming.Location = New Point(490, 6)
        cbbTiming.Name = "cbbTiming"
        cbbTiming.Size = New Size(147, 23)
        cbbTiming.TabIndex = 7
        ' 
        ' chk2537
        ' 
        chk2537.AutoSize = True
        chk2537.Checked = True
        chk2537.CheckState = CheckState.Checked
        chk2537.Location = New Point(3, 33)
        chk2537.Name = "chk2537"
        chk2537.Size = New Size(50, 19)
        chk2537.TabIndex = 9
        chk2537.Text = "2537"
        chk2537.UseVisualStyleBackColor = True
        AddHandler chk2537.CheckedChanged, AddressOf Chk2537CheckedChanged
        ' 
        ' chk1135
        ' 
        chk1135.AutoSize = True
        chk1135.Checked = True
        chk1135.CheckState = CheckState.Checked
        chk1135.Location = New Point(122, 33)
        chk1135.Name = "chk1135"
        chk1135.Size = New Size(50, 19)
        chk1135.TabIndex = 10
        chk1135.Text = "1135"
        chk1135.UseVisualStyleBackColor = True
        AddHandler chk1135.CheckedChanged, AddressOf Chk2537CheckedChanged
        ' 
        ' chk1130
        ' 
        chk1130.AutoSize = True
        chk1130.Checked = True
        chk1130.CheckState = CheckState.Checked
        chk1130.Location = New Point(63, 33)
        chk1130.Name = "chk1130"
        chk1130.Size = New Size(50, 19)
        chk1130.TabIndex = 11
        chk1130.Text = "1130"
        chk1130.UseVisualStyleBackColor = True
        AddHandler chk1130.CheckedChanged, AddressOf Chk2537CheckedChanged
        ' 
        ' btnUp
        ' 
        btnUp.Image = CType(resources.GetObject("btnUp.Image"), Image)
        btnUp.Location = New Point(255, 134)
        btnUp.Name = "btnUp"
        btnUp.Size = New Size(29, 23)
        btnUp.TabIndex = 12
        btnUp.UseVisualStyleBackColor = True
        AddHandler btnUp.Click, AddressOf BtnUpClick
        ' 
        ' btnDown
        ' 
        btnDown.AutoSize = True
        btnDown.Image = CType(resources.GetObject("btnDown.Image"), Image)
        btnDown.Location = New Point(255, 163)
        btnDown.Name = "btnDown"
        btnDown.Size = New Size(29, 25)
        btnDown.TabIndex = 13
        btnDown.UseVisualStyleBackColor = True
        AddHandler btnDown.Click, AddressOf BtnUpClick
        ' 
        ' labColumns
        ' 
        labColumns.AutoSize = True
        labColumns.Location = New Point(290, 37)
        labColumns.Name = "labColumns"
        labColumns.Size = New Size(38, 15)
        labColumns.TabIndex = 14
        labColumns.Text = "Select"
        ' 
        ' labWhere
        ' 
        labWhere.AutoSize = True
        labWhere.Location = New Point(542, 36)
        labWhere.Name = "labWhere"
        labWhere.Size = New Size(65, 15)
        labWhere.TabIndex = 16
        labWhere.Text = "Conditions"
        ' 
        ' btnWhereDelete
        ' 
        btnWhereDelete.AutoSize = True
        btnWhereDelete.Image = CType(resources.GetObject("btnWhereDelete.Image"), Image)
        btnWhereDelete.Location = New Point(614, 54)
        btnWhereDelete.Name = "btnWhereDelete"
        btnWhereDelete.Size = New Size(28, 25)
        btnWhereDelete.TabIndex = 18
        btnWhereDelete.UseVisualStyleBackColor = True
        AddHandler btnWhereDelete.Click, AddressOf BtnWhereDeleteClick
        ' 
        ' btnWhereAdd
        ' 
        btnWhereAdd.Image = CType(resources.GetObject("btnWhereAdd.Image"), Image)
        btnWhereAdd.Location = New Point(577, 55)
        btnWhereAdd.Name = "btnWhereAdd"
        btnWhereAdd.Size = New Size(31, 24)
        btnWhereAdd.TabIndex = 17
        btnWhereAdd.UseVisualStyleBackColor = True
        AddHandler btnWhereAdd.Click, AddressOf BtnWhereAddClick
        ' 
        ' lbAll
        ' 
        lbAll.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        lbAll.FormattingEnabled = True
        lbAll.ItemHeight = 15
        lbAll.Location = New Point(3, 55)
        lbAll.Name = "lbAll"
        lbAll.SelectionMode = SelectionMode.MultiExtended
        lbAll.Size = New Size(246, 544)
        lbAll.TabIndex = 19
        ' 
        ' lbSelect
        ' 
        lbSelect.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        lbSelect.FormattingEnabled = True
        lbSelect.ItemHeight = 15
        lbSelect.Location = New Point(290, 56)
        lbSelect.Name = "lbSelect"
        lbSelect.Size = New Size(246, 544)
        lbSelect.TabIndex = 20
        ' 
        ' btnAddCol
        ' 
        btnAddCol.Image = CType(resources.GetObject("btnAddCol.Image"), Image)
        btnAddCol.Location = New Point(255, 56)
        btnAddCol.Name = "btnAddCol"
        btnAddCol.Size = New Size(29, 23)
        btnAddCol.TabIndex = 21
        btnAddCol.Text = "+"
        btnAddCol.UseVisualStyleBackColor = True
        AddHandler btnAddCol.Click, AddressOf BtnAddColClick
        ' 
        ' btnRemoveCol
        ' 
        btnRemoveCol.Image = CType(resources.GetObject("btnRemoveCol.Image"), Image)
        btnRemoveCol.Location = New Point(255, 85)
        btnRemoveCol.Name = "btnRemoveCol"
        btnRemoveCol.Size = New Size(29, 23)
        btnRemoveCol.TabIndex = 22
        btnRemoveCol.Text = "-"
        btnRemoveCol.UseVisualStyleBackColor = True
        AddHandler btnRemoveCol.Click, AddressOf BtnRemoveColClick
        ' 
        ' txtPreset
        ' 
        txtPreset.Location = New Point(90, 6)
        txtPreset.Name = "txtPreset"
        txtPreset.Size = New Size(394, 23)
        txtPreset.TabIndex = 23
        ' 
        ' lbCondition
        ' 
        lbCondition.FormattingEnabled = True
        lbCondition.ItemHeight = 15
        lbCondition.Location = New Point(542, 85)
        lbCondition.Name = "lbCondition"
        lbCondition.Size = New Size(503, 289)
        lbCondition.TabIndex = 24
        ' 
        ' btnEditCondition
        ' 
        btnEditCondition.Image = CType(resources.GetObject("btnEditCondition.Image"), Image)
        btnEditCondition.Location = New Point(542, 55)
        btnEditCondition.Name = "btnEditCondition"
        btnEditCondition.Size = New Size(29, 24)
        btnEditCondition.TabIndex = 25
        btnEditCondition.Text = "+"
        btnEditCondition.UseVisualStyleBackColor = True
        AddHandler btnEditCondition.Click, AddressOf BtnEditConditionClick
        ' 
        ' labName
        ' 
        labName.AutoSize = True
        labName.Location = New Point(3, 9)
        labName.Name = "labName"
        labName.Size = New Size(72, 15)
        labName.TabIndex = 26
        labName.Text = "Preset name"
        ' 
        ' PresetEdit
        ' 
        AcceptButton = btnOk
        AutoScaleMode = AutoScaleMode.None
        CancelButton = btnCancel
        ClientSize = New Size(1057, 607)
        Controls.Add(labName)
        Controls.Add(btnEditCondition)
        Controls.Add(lbCondition)
        Controls.Add(txtPreset)
        Controls.Add(btnRemoveCol)
        Controls.Add(btnAddCol)
        Controls.Add(lbSelect)
        Controls.Add(lbAll)
        Controls.Add(btnWhereDelete)
        Controls.Add(btnWhereAdd)
        Controls.Add(labWhere)
        Controls.Add(labColumns)
        Controls.Add(btnDown)
        Controls.Add(btnUp)
        Controls.Add(chk1130)
        Controls.Add(chk1135)
        Controls.Add(chk2537)
        Controls.Add(cbbTiming)
        Controls.Add(btnOk)
        Controls.Add(btnCancel)
        Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "PresetEdit"
        StartPosition = FormStartPosition.CenterParent
        Text = "PresetEdit"
        TopMost = True
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private components As ComponentModel.IContainer
    Private labName As Label
    Private btnEditCondition As Button
    Private lbCondition As ListBox
    Private txtPreset As TextBox
    Private btnRemoveCol As Button
    Private btnAddCol As Button
    Private lbSelect As ListBox
    Private lbAll As ListBox
    Private btnWhereAdd As Button
    Private btnWhereDelete As Button
    Private labWhere As Label
    Private labColumns As Label
    Private btnDown As Button
    Private btnUp As Button
    Private chk1130 As CheckBox
    Private chk1135 As CheckBox
    Private chk2537 As CheckBox
    Private cbbTiming As ComboBox
    Private btnOk As Button
    Private btnCancel As Button
End Class
