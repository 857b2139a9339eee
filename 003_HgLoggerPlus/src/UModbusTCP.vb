' Implements the client side of Modbus over TCP for an analyzer device. Open starts an
' asynchronous connect, and OnConnected records the result in Opened. Send only talks to the slave
' once Opened is set; until then it returns NotConnected. Each request gets its own transaction ID
' and is sent as one TCP frame. The reply is gathered into the shared TCPBuffer, checked against
' the request's ID and decoded, while socket errors and timeouts are returned as CommResult
' values.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net
Imports System.Net.Sockets
Imports System.String
Imports System.Threading
Imports WelmeTia
Imports HgLoggerPlus.uConnections
Imports HgLoggerPlus.uModbus


Public Module uModbusTCP

    ' Default buffer size when receiving or handling data.
    Public Const DefaultModbusTCPBufferSize As Integer = 2048

    Public Class ModbusTCPMaster ' AKA TCP client
        Inherits ModbusMaster

        ''' <summary>
        ''' Last ID used; NextTransactionID advances it before every request.
        ''' </summary>
        Private TransactionID As UInt16 = 0
        Public TCPClient As Socket
        ''' <summary>
        ''' One receive buffer shared by the stale-data drain and the reply loop in Send, so its
        ''' contents only stay valid until the next Send.
        ''' </summary>
        Private TCPBuffer(DefaultModbusTCPBufferSize - 1) As Byte
        ' Outside properties
        Public LocalIPAddress As IPAddress = Nothing
        Public RemoteIPAddress As IPAddress = Nothing
        Public RemoteTCPPort As UInt16 ' Normally 502
        Public LocalTCPPort As UInt16 ' Allways 0.

        ''' <summary>
        ''' Copied to the socket's timeouts on each Open, in milliseconds.
        ''' </summary>
        Public SendTimeout As UInt16 = 500
        Public ReceiveTimeout As UInt16 = 500
        ''' <summary>
        ''' Set only by OnConnected and cleared by Close or by a failed Send; Send refuses to run
        ''' while it is False.
        ''' </summary>
        Public Opened As Boolean = False

        ''' <summary>
        ''' IDs run from 1 to 65535 and never use 0: after 65535 the counter is reset to 0 and then
        ''' incremented, so the next ID is 1.
        ''' </summary>
        Private Function NextTransactionID() As UInt16
            If TransactionID = 65535 Then
                TransactionID = 0
            End If
            TransactionID += 1US
            Return TransactionID
        End Function

        ''' <summary>
        ''' The setter ignores its value, and the getter reports the remote endpoint as
        ''' "address:port".
        ''' </summary>
        Public Overrides Property Port As String
            Get
                Return RemoteIPAddress.ToString + ":" + CStr(RemoteTCPPort)
            End Get
            Set
            End Set
        End Property

        Public Overrides Function IsConnected() As Boolean
            If Not (IsNothing(TCPClient)) Then Return (TCPClient.Connected)
            Return False
        End Function

        Public Sub New(AnOwner As AnalyzerDevice)
            MyBase.New(AnOwner)
            ' The cast throws if the owner's connection is not a TCPConnection.
            RemoteIPAddress = CType(AnOwner.FConnection, TCPConnection).FIPAddress
            RemoteTCPPort = Servers.DefaultModBusServerPort
        End Sub


        '----------------------------------------------------------------
        ' Procedure : Reopen
        ' Purpose   : Close und Open Socket
        '----------------------------------------------------------------
        Public Overrides Sub Reopen()
            Close()
            Open()
        End Sub

        '----------------------------------------------------------------
        ' Procedure : Open
        ' Purpose   : Open connection
        '----------------------------------------------------------------
        Public Overrides Sub Open()
            If FOwner.CanBeActive Then
                Try
                    ' A new socket is made on every Open, and the address and port are read again
                    ' so changed connection settings take effect on Reopen.
                    TCPClient = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    RemoteIPAddress = CType(FOwner.FConnection, TCPConnection).FIPAddress
                    RemoteTCPPort = Servers.DefaultModBusServerPort
                    TCPClient.SendTimeout = SendTimeout
                    TCPClient.ReceiveTimeout = ReceiveTimeout
                    ' BeginConnect returns at once, so Opened is still False when Open returns,
                    ' and Send fails with NotConnected until OnConnected has run.
                    TCPClient.BeginConnect(New IPEndPoint(RemoteIPAddress, RemoteTCPPort), New AsyncCallback(AddressOf OnConnected), TCPClient)
                Catch ex As Exception
                    Trace("uModBusTCP.TCPMaster.Open " + ex.Message)
                End Try
            End If
        End Sub

        Private Sub OnConnected(ByVal ar As IAsyncResult)
            If Not (IsNothing(TCPClient)) Then
                Opened = TCPClient.Connected
            End If
            ' The base Open is called whether or not the connect succeeded; Opened carries the
            ' actual outcome.
            MyBase.Open
        End Sub

        '----------------------------------------------------------------
        ' Procedure : OpenPort
        ' Purpose   : Reopen port
        '----------------------------------------------------------------
        Public Sub OpenPort()
            Me.Reopen()
        End Sub

        Public Overrides Sub Close()
            MyBase.Close
            Opened = False
            ' Opened is cleared before the socket is handed to Servers.CloseASocket, so a Send
            ' that starts afterwards returns NotConnected instead of using the closed socket.
            Servers.CloseASocket(TCPClient)
        End Sub

        Protected Overrides Function Send(SlaveID As Byte, Func As Byte, Start As UInt16, Count As UInt16, ByteLen As UInt16, ByRef Values() As Byte) As CommResult
            If Opened AndAlso Not (IsNothing(TCPClient)) Then
                Try
                    ' Prepare data to be sent.
                    Dim PDUData() As Byte = PDU(SlaveID, Func, Start, Count, Values)
                    Dim TCPBufferOut() As Byte = PDUToTCP(NextTransactionID, PDUData)

                    Dim Len As Integer = ModbusResponseLength(Func, ByteLen, True)


                    ' Data might be left in the incomming TCP port from earlier communication attempts.
                    If TCPClient.Available > 0 Then
                        Try
                            ' A single read discards leftover bytes, so a late reply to an earlier
                            ' request is not taken for this one.
                            TCPClient.Receive(TCPBuffer, 0, TCPBuffer.Length, SocketFlags.None)
                        Catch ex As Exception
                            Trace("uModBusTCP.TCPMaster.Send 1 " + ex.Message)
                        End Try
                    End If

                    ' Send
                    If TCPClient.Send(TCPBufferOut, 0, TCPBufferOut.Length, SocketFlags.None) = 0 Then
                        Opened = False ' seems to be a closed connection response.
                        Return CommResult.ConnectionLost
                    End If

                    ' Receive
                    Dim Total As Integer = 0
                    Dim Received As Integer = 0
                    ' The loop gathers Len + 1 bytes in total, reading at offset Total only as
                    ' many bytes as are still missing.
                    Dim Remain As Integer = Len + 1
                    ' The 400 ms deadline is checked only between attempts, so a blocked Receive
                    ' can stretch the wait up to ReceiveTimeout.
                    Dim Timer As DateTime = DateTime.Now.AddMilliseconds(400)
                    Do
                        Thread.Sleep(10)
                        Try
                            Received = TCPClient.Receive(TCPBuffer, Total, Remain, SocketFlags.None)
                            If Received = 0 Then
                                Close() ' the remote side closed the connection; the poll loop opens it again.
                                Return CommResult.ConnectionLost
                            End If
                            Total += Received
                            Remain -= Received
                        Catch ex As Exception
                            ' Receive errors, including socket timeouts, are only traced, and the
                            ' loop keeps trying until the deadline.
                            Trace("uModBusTCP.TCPMaster.Send 2 " + ex.Message)
                        End Try
                    Loop Until (Remain <= 0) OrElse (DateTime.Compare(DateTime.Now, Timer) >= 0)

                    ' Bytes 0 and 1 of a Modbus TCP frame hold the transaction ID and must match
                    ' the request's.
                    If (Remain <= 0) AndAlso ((TCPBuffer(0) <> TCPBufferOut(0)) OrElse (TCPBuffer(1) <> TCPBufferOut(1))) Then
                        ' The reply belongs to another transaction.
                        Trace("Modbus TCP transaction ID mismatch.")
                        Return CommResult.Timeout
                    End If

                    TCPBufferOut = Nothing

                    If Remain > 0 Then
                        ' A respons didn't arrive in time, the slave is probaly unavailable.
                        Trace("Modbus TCP timeout.")
                        Return CommResult.Timeout
                    End If

                    'Validate the command
                    Func = TCPBuffer(7)
                    ' Exception replies set the high bit of the function code. For example,
                    ' function 3 comes back as 131, and its exception code in byte 8 is returned
                    ' as a CommResult.
                    If Func > 128 Then
                        Return CType(TCPBuffer(8), CommResult)
                    End If

                    If Func < 5 Then
                        ' Read functions 1 to 4 carry a byte count at offset 8 and the data from
                        ' offset 9. For example, a count of 4 gives a four-byte Values filled from
                        ' offsets 9 to 12.
                        Values = New Byte(TCPBuffer(8) - 1) {}
                        Array.Copy(TCPBuffer, 9, Values, 0, TCPBuffer(8))
                        Return CommResult.Ok
                    End If

                    ' Other function codes count as success without changing Values.
                    Return CommResult.Ok
                Catch ex As Exception
                    Trace("uModBusTCP.TCPMaster.Send 3 " + ex.Message)
                    ' Any unexpected error is reported as a timeout.
                    Return CommResult.Timeout
                End Try
            Else
                Opened = False
                Return CommResult.NotConnected
            End If
        End Function
    End Class
End Module
