''' <summary>
''' Edits one SQL condition through a property grid bound to Proxy rather than to the edited object.
''' On OK, both column and value are required and the value is trimmed. Unless the value names a
''' column, it is checked against that column's type from frmPresetEdit and rewritten: integers are
''' kept, reals are reformatted and anything else is quoted.
''' </summary>
Public Class ConditionEditor
    
    Public EditedObject As Db.SQLCondition
    
    Public Proxy As Db.SQLCondition = New Db.SQLCondition
    
    Public Sub New()
        MyBase.New
        InitializeComponent
        Proxy.FProxy = true
        ppg.SelectedObject = Proxy
    End Sub
    
    Public Sub ResetObject()
        ' Clearing the selection before reassigning it forces the grid to re-read the proxy's
        ' current values.
        ppg.SelectedObject = Nothing
        ppg.SelectedObject = Proxy
    End Sub
    
    Public Sub BtnOkClick(sender As Object, e As EventArgs)
        If (String.IsNullOrEmpty(Proxy.FColumn) OrElse String.IsNullOrEmpty(Proxy.FValue)) Then
            MessageBox.Show("Column and value must be assigned.", "HgLogger Plus", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Resetting DialogResult to None keeps the modal form open so the input can be
            ' corrected.
            Me.DialogResult = System.Windows.Forms.DialogResult.None
        Else
            Proxy.FValue = Proxy.FValue.Trim
            ' A value naming a column is a column reference and stays unquoted. Literals are
            ' checked against the column's type below.
            If (frmPresetEdit.ColumnByName(Proxy.Value) Is Nothing) Then
                Select Case frmPresetEdit.ColumnByName(Proxy.Column).DataType
                    Case PresetEdit.ColType.Int
                        Dim i As Int32
                        If (Not Int32.TryParse(Proxy.Value, i)) Then
                            MessageBox.Show("For this column, value must be an integer or a column name.", "HgLogger Plus", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Me.DialogResult = System.Windows.Forms.DialogResult.None
                        End If
                    Case PresetEdit.ColType.Float
                        Dim d As Double
                        ' The invariant form, in which the number is stored, is read first; else the
                        ' current culture's, so the accepted decimal separator follows system settings.
                        If (Not Double.TryParse(Proxy.Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d)) AndAlso (Not Double.TryParse(Proxy.Value, d)) Then
                            MessageBox.Show("For this column, value must be a real number or a column name.", "HgLogger Plus", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Me.DialogResult = System.Windows.Forms.DialogResult.None
                        Else
                            ' Round-trip format in the invariant culture. For example, "1,5" typed
                            ' under a comma-decimal culture fails the invariant parse, then parses
                            ' as 1.5 and is stored as "1.5".
                            Proxy.Value = d.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    Case Else 
                        ' Column types other than integer and real get the literal wrapped as a
                        ' quoted string.
                        Proxy.Value = uHgLoggerPlusGlobal.EnsureSingleQuote(Proxy.Value)
                End Select
            End If
        End If
    End Sub
End Class
