''' <summary>
''' Dialog for choosing how the analyzer is connected. After it closes with OK, the caller reads
''' AHardwareType. The first combo entry maps to serial and the second to TCP, and the field
''' defaults to serial.
''' </summary>
Public Class ChooseAnalyzerTypeForm
    
    Public AHardwareType As uConnections.eHardware
               
    Public Sub New()
        MyBase.New
        AHardwareType = uConnections.eHardware.hw2537Serial
        InitializeComponent
    End Sub
    
    Public Sub ChooseAnalyzerTypeFormLoad(sender As Object, e As EventArgs)
        comboxConnectionType.SelectedIndex = 0
    End Sub
    
    Public Sub BtnOKClick(sender As Object, e As EventArgs)
        ' Any other selected index sets no DialogResult.
        If comboxConnectionType.SelectedIndex = 0 Then
            AHardwareType = uConnections.eHardware.hw2537Serial
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        ElseIf comboxConnectionType.SelectedIndex = 1 Then
            AHardwareType = uConnections.eHardware.hw2537TCP
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub
    
    Public Sub BtnCancelClick(sender As Object, e As EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
End Class
