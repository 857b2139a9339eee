''' <summary>
''' Dialog form for creating or editing one serial or TCP connection through a property grid.
''' BeginEdit picks the connection kind, copies the target's values into a proxy object built in the
''' constructor and shows that proxy in the grid, so user edits land on the proxy rather than on the
''' connection itself. The OK handler routes to the serial or TCP apply method, which normalizes and
''' validates the proxy's fields. On any failure the apply method shows a message and sets
''' DialogResult to None so the form stays open. The Delete handler only asks for confirmation, and
''' IsSerial, set by BeginEdit or SetPPG, decides which proxy and which apply path are used.
''' </summary>
Public Class EditConnection
    ''' <summary>
    ''' Points at whichever of the two typed fields below BeginEdit filled; only one of them is set
    ''' per call, and the other keeps whatever it held before.
    ''' </summary>
    Public EditedConnection As uConnections.Connection
    Public EditedSerialConnection As uConnections.SerialConnection
    Public EditedTCPConnection As uConnections.TCPConnection

    ''' <summary>
    ''' Working copies shown in the grid; nothing in this class writes their values back into the
    ''' edited connections.
    ''' </summary>
    Public ProxySerialConnection As New uConnections.SerialConnection
    Public ProxyTCPConnection As New uConnections.TCPConnection

    Public IsSerial As Boolean

    ''' <summary>
    ''' True when BeginEdit got no connection and made a fresh one; it also decides which of Delete
    ''' and OK start enabled.
    ''' </summary>
    Public NewConnection As Boolean = False

    Public Sub New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        ProxySerialConnection.Proxy = True
        ProxyTCPConnection.Proxy = True

        ' Marking the proxies and putting them in update state happens once per form instance, not
        ' on each BeginEdit.
        uHgLoggerPlusGlobal.BeginUpdate(ProxySerialConnection)
        uHgLoggerPlusGlobal.BeginUpdate(ProxyTCPConnection)
    End Sub

    Public Sub BeginEdit(Optional ByVal AConnection As uConnections.Connection = Nothing, Optional ByVal Serial As Boolean = True)
        ' Example: BeginEdit() with no arguments makes a new serial connection, disables Delete
        ' and enables OK; passing an existing connection enables Delete and leaves OK off until
        ' the grid reports a change.
        NewConnection = AConnection Is Nothing
        btnConnectionDelete.Enabled = Not NewConnection
        btnConnectionsOK.Enabled = NewConnection

        If NewConnection Then
            IsSerial = Serial
            If IsSerial Then
                EditedSerialConnection = New uConnections.SerialConnection
            Else
                EditedTCPConnection = New uConnections.TCPConnection
            End If
        Else
            ' Compares the exact runtime type, so only a SerialConnection itself counts as serial;
            ' every other type takes the TCP cast below.
            IsSerial = AConnection.GetType().Equals(GetType(uConnections.SerialConnection))
            If IsSerial Then
                EditedSerialConnection = CType(AConnection, uConnections.SerialConnection)
            Else
                EditedTCPConnection = CType(AConnection, uConnections.TCPConnection)
            End If
        End If

        If IsSerial Then
            EditedConnection = EditedSerialConnection
            ' The values are copied from the connection held by the global frmEditConnection
            ' instance, not read through Me.
            ProxySerialConnection.Assign(uHgLoggerPlusGlobal.frmEditConnection.EditedSerialConnection)
            ppgConnections.SelectedObject = ProxySerialConnection
        Else
            EditedConnection = EditedTCPConnection
            If NewConnection Then
                ProxyTCPConnection.Assign(uHgLoggerPlusGlobal.frmEditConnection.EditedTCPConnection)
            Else
                ProxyTCPConnection.Assign(uHgLoggerPlusGlobal.frmEditConnection.EditedTCPConnection)
            End If
            ppgConnections.SelectedObject = ProxyTCPConnection
        End If

        ' For a new connection the title shows whatever Name the fresh object starts with.
        Me.Text = "HgLogger Plus - Editing " & EditedConnection.Name
    End Sub

    Public Sub PpgConnectionsPropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs)
        ' Any grid edit enables OK, and nothing here disables it again until the next BeginEdit.
        btnConnectionsOK.Enabled = True
    End Sub

    Public Sub BtnConnectionsOKClick(sender As System.Object, e As System.EventArgs)
        If IsSerial Then
            ApplyASerialConnection()
        Else
            ApplyATCPConnection()
        End If
    End Sub

    Public Sub ApplyASerialConnection()
        ' Spaces are normalized before both name checks, so the checks and the stored name agree;
        ' the uniqueness test runs before the empty test, with the edited connection passed
        ' alongside the name.
        ProxySerialConnection.Name = uHgLoggerPlusGlobal.NormalizeSpaces(ProxySerialConnection.Name)
        If uConnections.IsConnectionNameUsed(ProxySerialConnection.Name, EditedSerialConnection) Then
            MessageBox.Show("Name must be unique.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Setting DialogResult to None keeps the modal form from closing so the user can
            ' correct the field; each failed check below does the same and stops at the first
            ' failure.
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If
        If String.IsNullOrEmpty(ProxySerialConnection.Name) Then
            MessageBox.Show("Connections must have a name.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

#If Not LINUX Then
        Try
            ' The port check is compiled only for non-LINUX builds and only blocks enabled
            ' connections, though IsCOMPortValid is called first either way; any exception it
            ' throws is swallowed and validation goes on.
            If (Not uConnections.IsCOMPortValid(ProxySerialConnection.COMPort, EditedSerialConnection)) AndAlso (ProxySerialConnection.Enabled) Then
                MessageBox.Show("Enabled connections must have a valid, free COM port.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.DialogResult = DialogResult.None
                Exit Sub
            End If
        Catch
        End Try
#End If

        Try
            ' GetFullPath turns a relative path into an absolute one based on the current
            ' directory and throws on an empty or malformed path, which is reported as an invalid
            ' path.
            ProxySerialConnection.DataPath = IO.Path.GetFullPath(ProxySerialConnection.DataPath)
        Catch
            MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End Try

        Try
            If (Not IO.Directory.Exists(ProxySerialConnection.DataPath)) Then
                ' A missing directory is tested by creating it and removing it again in Finally,
                ' so the path is proven creatable without being left on disk; Finally also runs on
                ' the Exit Sub branches.
                Try
                    IO.Directory.CreateDirectory(ProxySerialConnection.DataPath)
                    If (Not IO.Directory.Exists(ProxySerialConnection.DataPath)) Then
                        MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Me.DialogResult = DialogResult.None
                        Exit Sub
                    End If
                Catch
                    MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.DialogResult = DialogResult.None
                    Exit Sub
                Finally
                    IO.Directory.Delete(ProxySerialConnection.DataPath)
                End Try
            End If
        Catch
            ' Exceptions from Exists, or from the Delete in Finally, end up here.
            MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End Try

        ProxySerialConnection.FileExtension = uHgLoggerPlusGlobal.NormalizeSpaces(ProxySerialConnection.FileExtension)
        ' Only one leading dot is removed: ".csv" becomes "csv", while "..csv" becomes ".csv" and
        ' then fails the alphanumeric test.
        If ProxySerialConnection.FileExtension.StartsWith(".") Then ProxySerialConnection.FileExtension = ProxySerialConnection.FileExtension.Substring(1)
        If Not uHgLoggerPlusGlobal.IsAlphaNumeric(ProxySerialConnection.FileExtension) Then
            MessageBox.Show("Invalid file extension.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

        ' The message text fixes the upper bound at 120, so it has to be kept in step with
        ' MaxExportInterval.
        If Not uHgLoggerPlusGlobal.InRange(ProxySerialConnection.ExportInterval, 1, uConnections.MaxExportInterval) Then
            MessageBox.Show("Export interval must be between 1 and 120 days.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

        ' A disabled connection is never left paused.
        If Not ProxySerialConnection.Enabled Then ProxySerialConnection.Paused = False
    End Sub

    Public Sub ApplyATCPConnection()
        ' Same checks as the serial path in the same order, minus the COM port test.
        ProxyTCPConnection.Name = uHgLoggerPlusGlobal.NormalizeSpaces(ProxyTCPConnection.Name)
        If uConnections.IsConnectionNameUsed(ProxyTCPConnection.Name, EditedTCPConnection) Then
            MessageBox.Show("Name must be unique.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If
        If String.IsNullOrEmpty(ProxyTCPConnection.Name) Then
            MessageBox.Show("Connections must have a name.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

        Try
            ProxyTCPConnection.DataPath = IO.Path.GetFullPath(ProxyTCPConnection.DataPath)
        Catch
            MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End Try

        Try
            If (Not IO.Directory.Exists(ProxyTCPConnection.DataPath)) Then
                Try
                    IO.Directory.CreateDirectory(ProxyTCPConnection.DataPath)
                    If (Not IO.Directory.Exists(ProxyTCPConnection.DataPath)) Then
                        MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Me.DialogResult = DialogResult.None
                        Exit Sub
                    End If
                Catch
                    MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.DialogResult = DialogResult.None
                    Exit Sub
                Finally
                    IO.Directory.Delete(ProxyTCPConnection.DataPath)
                End Try
            End If
        Catch
            MessageBox.Show("Invalid data path.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End Try

        ProxyTCPConnection.FileExtension = uHgLoggerPlusGlobal.NormalizeSpaces(ProxyTCPConnection.FileExtension)
        If ProxyTCPConnection.FileExtension.StartsWith(".") Then ProxyTCPConnection.FileExtension = ProxyTCPConnection.FileExtension.Substring(1)
        If Not uHgLoggerPlusGlobal.IsAlphaNumeric(ProxyTCPConnection.FileExtension) Then
            MessageBox.Show("Invalid file extension.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

        If Not uHgLoggerPlusGlobal.InRange(ProxyTCPConnection.ExportInterval, 1, uConnections.MaxExportInterval) Then
            MessageBox.Show("Export interval must be between 1 and 120 days.", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If

        ' As in the serial path, a disabled connection is never left paused.
        If Not ProxyTCPConnection.Enabled Then ProxyTCPConnection.Paused = False
    End Sub

    Public Sub BtnConnectionDeleteClick(sender As System.Object, e As System.EventArgs)
        ' The default button is No, so pressing Enter keeps the connection; any answer but Yes
        ' keeps the form open, and Yes leaves DialogResult as the button set it.
        If MessageBox.Show("Delete this connection?", uHgLoggerPlusGlobal.AppFullName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Me.DialogResult = DialogResult.None
        End If
    End Sub

    Public Sub SetPPG(ByVal hwType As uConnections.eHardware)
        ' Switches the grid to the proxy for the given hardware type; for any other type the grid
        ' is emptied and IsSerial keeps its previous value.
        Select Case hwType
            Case uConnections.eHardware.hw2537Serial
                IsSerial = True
                ppgConnections.SelectedObject = ProxySerialConnection
            Case uConnections.eHardware.hw2537TCP
                IsSerial = False
                ppgConnections.SelectedObject = ProxyTCPConnection
            Case Else
                ppgConnections.SelectedObject = Nothing
        End Select
    End Sub
End Class
