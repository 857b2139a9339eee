' Runs Modbus RTU requests over a serial port for a sensor device. Open and Reopen build a
' SerialPort from the owner's port name and baud rate, with 8 data bits, no parity, one stop bit
' and 500 ms timeouts. Each records its outcome in FComm and in the owner's fail flag. Send frames
' a request, writes it, reads back a reply of the length expected for the function code and checks
' it, while Close releases the port. Send reports NotConnected until a port is open and again
' after Close.
Imports System.Threading
Imports System.IO.Ports

Public Module uModbusSerial

	Public Const InitialTimeout As Integer = 500

	Public Class ModbusMasterSerial
		Inherits uModbus.ModbusMaster

		Public SerialOwner As uModbus_11301135_Sensors.SensorDevice = Nothing

		Public COMPort As New SerialPort
		Private ReadBuffer(2048 * 2) As Byte

		Public Overrides Property Port() As String
			Get
				If COMPort Is Nothing Then Return ""
				Return COMPort.PortName
			End Get
			Set(Value As String)
				' Setting the name is ignored while no port object exists or the name is empty.
				If COMPort Is Nothing Then Exit Property
				If String.IsNullOrEmpty(Value) Then Exit Property
				COMPort.PortName = Value
			End Set
		End Property

		Public Overrides Function IsConnected() As Boolean
			Return (COMPort IsNot Nothing) AndAlso (COMPort.IsOpen)
		End Function

		Private Function ModbusServerConnected() As Boolean
			Return (COMPort IsNot Nothing) AndAlso (COMPort.DsrHolding)
		End Function

		Public Sub New(AnOwner As uModbus_11301135_Sensors.HardwareDevice)
			MyBase.New(AnOwner)
			SerialOwner = AnOwner
		End Sub

		Overrides Function ToString() As String
			Return "Modbus master(serial)"
		End Function

		''' <summary>
		''' The inner Try lets a port that fails to open mark the owner as failed and still continue
		''' into MyBase.Open. The outer Try catches errors raised while configuring, such as an
		''' unusable baud rate.
		''' </summary>
		Public Overrides Sub Open()
			Try

				SerialOwner.FPort = uHgLoggerPlusGlobal.EnsureValidSerialPortName(SerialOwner.FPort)

				'COM port configuration
				COMPort = New SerialPort With {
					.PortName = SerialOwner.FPort,
					.BaudRate = SerialOwner.FBaudRate,
					.DataBits = 8,
					.Parity = Parity.None,
					.StopBits = StopBits.One,
					.ReadTimeout = InitialTimeout,
					.WriteTimeout = InitialTimeout
				}

				'COM port opening.
				Try
					COMPort.Open()
					FComm = uModbus.CommResult.Ok
					FOwner.ClearFail
				Catch
					FComm = uModbus.CommResult.NotConnected
					FOwner.SetFail
				End Try

				MyBase.Open()

			Catch ex As Exception
				FComm = uModbus.CommResult.NotConnected
				FOwner.SetFail
			End Try
		End Sub
		''' <summary>
		''' Uses the same configuration as Open, but takes FPort as it stands, without
		''' EnsureValidSerialPortName, and does not call MyBase.Open.
		''' </summary>
		Public Overrides Sub Reopen()
			Try

				'COM port configuration
				COMPort = New SerialPort With {
					.PortName = SerialOwner.FPort,
					.BaudRate = SerialOwner.FBaudRate,
					.DataBits = 8,
					.Parity = Parity.None,
					.StopBits = StopBits.One,
					.ReadTimeout = InitialTimeout,
					.WriteTimeout = InitialTimeout
				}

				'Open port
				COMPort.Open()
				FComm = uModbus.CommResult.Ok
				FOwner.ClearFail

			Catch ex As Exception
				FComm = uModbus.CommResult.NotConnected
				FOwner.SetFail
			End Try

		End Sub
		Public Overrides Sub Close()
			MyBase.Close()
			uHgLoggerPlusGlobal.COMPortDelayedClose(COMPort)
			' Clearing the field makes IsConnected return False, so later Sends return
			' NotConnected.
			COMPort = Nothing
		End Sub

		Protected Overrides Function Send(SlaveID As Byte, Func As Byte, Start As UShort, Count As UShort, ByteLen As UShort, ByRef Values() As Byte) As uModbus.CommResult
			Dim PDU As Byte()
			Dim CRC As Byte()
			Dim Land As Boolean
			Dim Answer As Byte()
			Dim AnswerLen As Integer

			' Requests to an invalid address are skipped and reported as Ok without touching the
			' port.
			If uModbus.IsInvalidModbusAddress(Start) Then
				Return uModbus.CommResult.Ok
			End If

			If Not IsConnected() Then
				Return uModbus.CommResult.NotConnected
			End If

			PDU = uModbus.PDUToRTU(uModbus.PDU(SlaveID, Func, Start, Count, Values))

			' AnswerLen is the last index of the reply buffer, one less than the frame size. For
			' reads, ByteLen 4 gives AnswerLen 8 and a 9-byte buffer: slave, function, byte count,
			' 4 data bytes and 2 CRC bytes. Multiple-write replies are taken as 8 bytes.
			Select Case Func
			Case &H01, &H02, &H03, &H04
				AnswerLen = ByteLen + 4
			Case &H05, &H06
				AnswerLen = ByteLen + 6
			Case &H0F
				AnswerLen = 7
			Case &H10
				AnswerLen = 7
			End Select

			ReDim Answer(AnswerLen)

			'Reads response from adapter MetPak -> PC.
			Try

				Land = False
				COMPort.Write(PDU, 0, PDU.Length)

				Dim Len As Integer = 0
				Dim Offset As Integer = 0
				Dim DesiredRead As Integer = AnswerLen + 1
				Dim TotalRead As Integer = 0
				' SerialPort.Read may return fewer bytes than asked, so the loop keeps reading at
				' the next offset. Silence longer than ReadTimeout throws and is reported as
				' PortTimeout.
				Do
					Len = COMPort.Read(Answer, Offset, DesiredRead)
					Offset += Len
					TotalRead += Len
					DesiredRead -= Len
				Loop While ((DesiredRead > 0) AndAlso (Len > 0))

				PDU = Nothing
				System.Threading.Thread.Sleep(1)

			Catch ex As Exception
				Answer = Nothing
				PDU = Nothing
				Return uModbus.CommResult.PortTimeout
			End Try

			If Land Then
				Return uModbus.CommResult.Ok
			End If

			' A function byte with the high bit set marks a Modbus exception reply, and its third
			' byte is returned as the result code.
			If Answer(1) > 128 Then
				Return CType(Answer(2), uModbus.CommResult)
			End If

			CRC = uModbus.GetCrc(Answer)

			' The last two buffer bytes carry the received CRC.
			If CRC(0) <> Answer(Answer.Length - 2) OrElse CRC(1) <> Answer(Answer.Length - 1) Then
				Answer = Nothing
				CRC = Nothing
				Return uModbus.CommResult.CRC
			End If

			' Function codes 1 to 4 are reads. Their data bytes begin after slave, function and
			' byte count, hence offset 3.
			If Func < 5 Then
				ReDim Values(ByteLen - 1)
				Array.Copy(Answer, 3, Values, 0, ByteLen)
			End If

			Answer = Nothing
			CRC = Nothing

			Return uModbus.CommResult.Ok
		End Function

	End Class

End Module
