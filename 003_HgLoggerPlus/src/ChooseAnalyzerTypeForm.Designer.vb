<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ChooseAnalyzerTypeForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChooseAnalyzerTypeForm))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.labelConnectionType = New System.Windows.Forms.Label()
        Me.comboxConnectionType = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(48, 72)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(87, 27)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Ok"
        Me.btnOK.UseVisualStyleBackColor = True
        AddHandler Me.btnOK.Click, AddressOf Me.BtnOKClick
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(141, 72)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(87, 27)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.BtnCancelClick
        '
        'labelConnectionType
        '
        Me.labelConnectionType.AutoSize = True
        Me.labelConnectionType.Location = New System.Drawing.Point(12, 9)
        Me.labelConnectionType.Name = "labelConnectionType"
        Me.labelConnectionType.Size = New System.Drawing.Size(139, 15)
        Me.labelConnectionType.TabIndex = 2
        Me.labelConnectionType.Text = "Choose connection type:"
        '
        'comboxConnectionType
        '
        Me.comboxConnectionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboxConnectionType.FormattingEnabled = True
        Me.comboxConnectionType.Items.AddRange(New Object() {"Analyzer Serial", "Analyzer TCP"})
        Me.comboxConnectionType.Location = New System.Drawing.Point(12, 27)
        Me.comboxConnectionType.Name = "comboxConnectionType"
        Me.comboxConnectionType.Size = New System.Drawing.Size(140, 23)
        Me.comboxConnectionType.TabIndex = 3
        '
        'ChooseAnalyzerTypeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(240, 105)
        Me.Controls.Add(Me.comboxConnectionType)
        Me.Controls.Add(Me.labelConnectionType)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ChooseAnalyzerTypeForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create a connection"
        AddHandler Load, AddressOf Me.ChooseAnalyzerTypeFormLoad
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private btnOK As System.Windows.Forms.Button
    Private btnCancel As System.Windows.Forms.Button
    Private labelConnectionType As System.Windows.Forms.Label
    Private comboxConnectionType As System.Windows.Forms.ComboBox
End Class
