Option Compare Text

#Region "Imports"

Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

#End Region

Public Module Servers

    'When a TCP Server receives a connection from a client, the client object is created from the class HardwareClient, that is based on a socket. A TCP client, class TCPMaster is based on a socket too.


    Public Const DefaultServerPort As UShort = &HFDE9US
    ''' <summary>
    ''' &amp;HFDE9 is 65001, so this string must be changed together with DefaultServerPort.
    ''' </summary>
    Public Const DefaultServerPortString As String = "65001"
    Public Const DefaultModBusServerPort As UShort = 502US
    Public Const DefaultReadingsServerPort As UShort = 65003US
    Public Const DefaultFirmwareUpdateServerPort As UShort = 65004US
    Public Const DefaultBufferSize = 16 * 1024
    Public Const DefaultBufferSizeForRemoteControl = 6 * 1024 * 1024
    Public Const DefaultMaxConnections = 1000
    Public EmbeddedTestInternalIP As IPAddress = IPAddress.Parse("192.168.0.28")
    Public EmbeddedInternalIP As IPAddress = IPAddress.Parse("203.0.113.1")

    Public EmbeddedTestIP As IPAddress = IPAddress.Parse("192.168.0.27")
    Public EmbeddedIP As IPAddress = IPAddress.Parse("203.0.113.2")

    Public Function GetNetadapter(Internal As Boolean) As ManagementObject
        Dim netList As New List(Of ManagementObject)

        Try 'https://docs.microsoft.com/en-us/windows/desktop/cimwin32prov/setdynamicdnsregistration-method-in-class-win32-networkadapterconfiguration
            Dim objMC As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapterConfiguration")
            For Each objMO As ManagementObject In objMC.Get
                netList.Add(objMO)
            Next
        Catch ex As Exception

        End Try

        If Internal Then
            ' Adapters are chosen by enumeration position: index 0 when Internal is True,
            ' index 2 otherwise. A failed query or too few entries give Nothing, which
            ' SetNetworking reports as a failure.
            Return If(netList.Count > 0, netList(0), Nothing)
        Else
            Return If(netList.Count > 2, netList(2), Nothing)
        End If

    End Function

    ''' <summary>
    ''' Returns False only when an exception occurs in the static-address or DHCP branch.
    ''' Rename failures are swallowed and still return True. When DHCP is False, Gateways and DNS
    ''' must not be Nothing, because their Length is read.
    ''' </summary>
    Public Function SetNetworking(AName As String, IP As String, NETSubmask As String, Gateways() As String, DNS() As String, WINS1 As String, WINS2 As String, Optional DHCP As Boolean = False) As Boolean
        Dim resp As Boolean = True
        Dim setIP As ManagementBaseObject
        Dim setWINS As ManagementBaseObject


        Dim oWmi As ManagementObject = GetNetadapter(False)

        Try 'Rename
            'https://docs.microsoft.com/en-us/windows/desktop/cimwin32prov/setdnsdomain-method-in-class-win32-networkadapterconfiguration
            Dim obj As New Management.ManagementObject("root\CIMV2", "Win32_ComputerSystem.Name='" & Environment.MachineName & "'", Nothing)
            Dim inParams = obj.GetMethodParameters("Rename")
            Dim outParams As Management.ManagementBaseObject
            inParams("Name") = AName
            outParams = obj.InvokeMethod("Rename", inParams, Nothing)

        Catch ex As Exception

        End Try

        If DHCP Then
            Try
                setIP = oWmi.GetMethodParameters("SetGateways")
                ' The gateways are reset first and DHCP is enabled second. The DHCP call is
                ' skipped if SetGateways throws.
                setIP("DefaultIPGateway") = {""}
                setIP("GatewayCostMetric") = {500}
                oWmi.InvokeMethod("SetGateways", setIP, Nothing)

                setIP = oWmi.GetMethodParameters("EnableDHCP")
                oWmi.InvokeMethod("EnableDHCP", setIP, Nothing)
            Catch ex As Exception
                resp = False
            End Try
        Else


            Try

                'Set IP
                'https://social.msdn.microsoft.com/Forums/en-US/b07f9c84-71dc-4bcd-a12a-0debc5e7d8fc/change-network-settings-for-a-network-adapter-with-powershell?forum=winserverpowershell
                If Not String.IsNullOrWhiteSpace(IP) Then
                    setIP = oWmi.GetMethodParameters("EnableStatic")
                    ' WMI expects string arrays, so the single address and mask are each
                    ' wrapped in a one-element array.
                    setIP("IPAddress") = {IP}
                    setIP("SubnetMask") = {NETSubmask}
                    ' The WMI return code is not read, so only an exception changes resp to
                    ' False.
                    oWmi.InvokeMethod("EnableStatic", setIP, Nothing)

                End If

                'Set Gateway
                If Gateways.Length > 0 Then
                    setIP = oWmi.GetMethodParameters("SetGateways")
                    setIP("DefaultIPGateway") = Gateways
                    setIP("GatewayCostMetric") = {500}
                    oWmi.InvokeMethod("SetGateways", setIP, Nothing)
                End If

                'Set DNS 
                If DNS.Length > 0 Then
                    setIP = oWmi.GetMethodParameters("SetDNSServerSearchOrder")
                    setIP("DNSServerSearchOrder") = DNS
                    oWmi.InvokeMethod("SetDNSServerSearchOrder", setIP, Nothing)
                End If

                'Set WINS
                If Not String.IsNullOrWhiteSpace(WINS1) Then


                    setWINS = oWmi.GetMethodParameters("SetWINSServer")
                    setWINS.SetPropertyValue("WINSPrimaryServer", WINS1)
                    If String.IsNullOrWhiteSpace(WINS2) Then
                        setWINS.SetPropertyValue("WINSSecondaryServer", "") 'This value can be set to NULL or to a zero-length string, "". 
                    Else

                        setWINS.SetPropertyValue("WINSSecondaryServer", WINS2)
                    End If

                    oWmi.InvokeMethod("SetWINSServer", setWINS, Nothing)
                End If

            Catch ex As Exception
                resp = False
            End Try
        End If

        Return resp
    End Function

    ''' <summary>
    ''' ByRef makes the caller's field become Nothing in every case, because of Finally, even
    ''' when Shutdown or Close throws.
    ''' </summary>
    Public Sub CloseASocket(ByRef socket As System.Net.Sockets.Socket)
        Try
            If Not IsNothing(socket) Then
                Try
                    socket.Shutdown(SocketShutdown.Both)
                Catch ex As SocketException
                End Try
                socket.Close()
                socket.Dispose()
            End If
        Catch ex As Exception 'This will launch a ObjectDisposedException if the socket is already closed or Exception of socket is not created.
        Finally
            socket = Nothing
        End Try
    End Sub

    Public Sub CloseAServer(ByRef serverSocket As Server)
        Try
            serverSocket.CloseAll()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    '''     Determines whether the string is a possible IPAddress format.
    ''' </summary>
    ''' <param name="s">The string with the IP address.</param>
    ''' <returns>True if the string represents a formatable string of an IP address.</returns>
    Public Function IsValidIPAddress(s As String) As Boolean
        ' Nothing and "" return False without parsing. Any other string is judged by
        ' IPAddress.TryParse, which also accepts IPv6 forms.
        If String.IsNullOrEmpty(s) Then
            Return False
        Else
            Dim ip = New System.Net.IPAddress(0)

            Return System.Net.IPAddress.TryParse(s, ip)
        End If
    End Function


    Public Class NewConnectionComingEventArgs
        Inherits EventArgs

        Public FClientSocket As HardwareClient

        Public Property ClientSocket() As HardwareClient
            Get
                Return FClientSocket
            End Get
            Set
                FClientSocket = Value
            End Set
        End Property 'ClientSocket 
    End Class '"NewConnectionComingEventArgs"

    <Serializable()>
    Public Class Server

        ' Event Declarations 

        Public Event OnStartServerSuccessful As EventHandler

        Public Event OnBeginAcceptFailed As EventHandler

        Public Event OnNewConnection As NewConnectionComingEventHandler

        Public ServerSocket As Socket
        Public Clients As New List(Of HardwareClient)
        ''' <summary>
        ''' Each accepted client allocates a receive buffer of this size: 6 * 1024 * 1024 =
        ''' 6,291,456 bytes, so 10 clients hold about 60 MiB.
        ''' </summary>
        Public BufferSizeOfClientSocket As Integer = DefaultBufferSizeForRemoteControl

        Private FPort As UShort = 0

        Private FLocalIPAdress As IPAddress = Nothing

        Private FMaxConnections As Integer = DefaultMaxConnections

        Sub New(LocalIP As IPAddress, Port As UShort, Optional ClientSocketBufferSize As Integer = DefaultBufferSizeForRemoteControl, Optional MaxConnections As Integer = DefaultMaxConnections)
            FPort = Port
            FLocalIPAdress = LocalIP
            FMaxConnections = MaxConnections
            BufferSizeOfClientSocket = ClientSocketBufferSize
        End Sub

        'Function to get the ListSocket used
        'https://docs.microsoft.com/es-es/dotnet/visual-basic/developing-apps/programming/computer-resources/how-to-implement-a-socket-server
        'We use a manual implementation
        Public Function Open() As Boolean
            Dim resp As Boolean = True

            ' An existing listener is closed before the port check, so Open with port 0 leaves
            ' the server closed and returns False.
            If Not IsNothing(ServerSocket) Then
                CloseASocket(ServerSocket)
            End If

            If FPort = 0 Then
                Return False
            End If

            Try
                'Open Socket 2
                ServerSocket = New Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Stream, Sockets.ProtocolType.IP)

                'Check if no local IP in the extensions, then assing any
                If IsNothing(FLocalIPAdress) Then
                    ' Stored back into the field, so later calls to Open or Reset also bind to
                    ' every interface.
                    FLocalIPAdress = IPAddress.Any
                End If

                'Bind the server socket to the specified IPAdress n Port
                Dim ipEndPoint As IPEndPoint
                ipEndPoint = New IPEndPoint(FLocalIPAdress, FPort)
                ServerSocket.Bind(ipEndPoint)

                'Start listen. Ready for the request (Backlog)
                ServerSocket.Listen(FMaxConnections)


                'Done the events in a MT safe application
                RaiseEvent OnStartServerSuccessful(Me, New EventArgs)

                'Run the BeginAccept method to wait for connections
                ServerSocket.BeginAccept(New AsyncCallback(AddressOf OnClientConnected), ServerSocket)

            Catch ex As Exception
                resp = False
            End Try

            Return resp
        End Function

        Private Sub OnClientConnected(ByVal ar As IAsyncResult)
            'Seguir escuchando por si hay más clientes
            'The ServerSocket was already listenintg, look for more connections
            Try
                ' When CloseASocket disposes ServerSocket, EndAccept throws and the outer
                ' Catch ends the accept loop, so no further BeginAccept is posted.
                Dim acceptedSocket As Socket = ServerSocket.EndAccept(ar)   'Aqui se activa el thread en el evento del SERVER

                'Completar la recepción del evento en el Servidor Original
                'Assign the client to the Hardware List
                Dim newClient As New HardwareClient(acceptedSocket, BufferSizeOfClientSocket) 'Start the ReceiveData
                ' This runs on a thread-pool thread, not on the thread that calls the Close
                ' methods or on the UI thread. Windows Forms handlers of OnNewConnection must
                ' marshal before touching controls.
                SyncLock Clients
                    Clients.RemoveAll(Function(c) c.ClientSocket Is Nothing)
                    Clients.Add(newClient)
                End SyncLock

                'NewConnectionComing

                Dim E As New NewConnectionComingEventArgs
                E.ClientSocket = newClient
                Try
                    RaiseEvent OnNewConnection(Me, E)
                Catch ex As Exception
                End Try
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.OperationAborted
                Return
            Catch ex As SocketException
                ' One connection failed before it was accepted: accepting goes on below.
            Catch ex As Exception
                Return
            End Try

            'Rehacer el accept
            Try
                ' Accepting is re-armed only after the OnNewConnection handlers return, so
                ' slow handlers delay the next accept.
                ServerSocket.BeginAccept(New AsyncCallback(AddressOf OnClientConnected), Nothing)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub CloseServerSocket()
            CloseASocket(ServerSocket)
        End Sub

        Public Sub CloseAll()
            CloseAllClients()
            CloseASocket(ServerSocket)
        End Sub

        Public Sub CloseAllClients()

            ' Client.Close does not remove the client from Clients, so iterating the live list
            ' here is fine before Clear.
            SyncLock Clients
                For Each Client In Clients
                    Client.Close()
                Next

                Clients.Clear()
            End SyncLock
        End Sub

        Public Sub CloseClient(AnID As Guid)
            SyncLock Clients
                Dim MyClient As HardwareClient
                MyClient = HardwareClientByID(AnID)
                If Not IsNothing(MyClient) Then
                    MyClient.Close()
                    Clients.Remove(MyClient)
                End If
            End SyncLock
        End Sub

        Public Sub CloseClientsByIP(ip As IPAddress)
            ' ToList iterates over a copy, so removing clients inside the loop does not
            ' invalidate the enumerator.
            For Each client In Clients.ToList()
                If ip.ToString = client.IPFrom.ToString Then
                    client.Close()
                    Clients.Remove(client)
                End If
            Next
        End Sub

        Public Sub Reset()
            ' Only the listener is recreated. Connected clients stay open and stay in Clients,
            ' unlike ResetAll.
            CloseServerSocket()
            Open()
        End Sub

        Public Sub ResetAll()
            CloseAll()
            Open()
        End Sub

        Public Function HardwareClientByID(AnID As Guid) As HardwareClient
            For Each client In Clients
                ' DeviceID starts as Guid.Empty, so a lookup with Guid.Empty returns the first
                ' client that has not been given an ID. Only the first match is returned.
                If client.DeviceID.Equals(AnID) Then
                    Return client
                End If
            Next
            Return Nothing
        End Function

        Public Function Send(AnID As Guid, AData As Byte()) As Boolean
            Dim resp As Boolean = True
            Try
                ' An unknown ID yields Nothing, and the resulting NullReferenceException makes
                ' this return False.
                resp = HardwareClientByID(AnID).Send(AData)
            Catch ex As Exception
                resp = False
            End Try
            Return resp
        End Function


    End Class

    <Serializable()>
    Public Class HardwareClient
        ' Event Declarations 

        Public Event OnDataComing As DataComingEventHandler

        Public Event OnDataSendSuccessful As EventHandler

        'Propiedades que indicarán al controlador a que sondeo de ESTE CLIENTE pertenece.
        Public SocketDevice As Object
        Public DeviceID As Guid = Guid.Empty

        'Propiedades sobre la red y Puerto de 
        Public IPFrom As IPAddress
        Public PortFrom As UShort
        Public ClientSocket As Socket = Nothing


        ' Buffer object.
        Public BufferSize As Integer = DefaultBufferSize
        Public Buffer As Byte() = New Byte(BufferSize - 1) {}

        Sub New(ASocket As Socket, Optional BuffSize As Integer = 0)
            If BuffSize > 0 Then
                BufferSize = BuffSize
                ' The field initializer has already created a 16,384-byte buffer. A BuffSize
                ' of 0 or less keeps that size.
                ReDim Preserve Buffer(BufferSize - 1)
            End If

            ClientSocket = ASocket
            ' An accepted TCP socket always has an IPEndPoint as its remote endpoint, so the
            ' cast holds.
            IPFrom = CType(ASocket.RemoteEndPoint, System.Net.IPEndPoint).Address()
            PortFrom = CUShort(CType(ASocket.RemoteEndPoint, System.Net.IPEndPoint).Port())

            Try
                ClientSocket.BeginReceive(Buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf OnClientDataComing), Me)
            Catch ex As Exception
            End Try

        End Sub

        Private Sub OnClientDataComing(ByVal ar As IAsyncResult)

            Try
                ' 1. Get the size of the received data
                Dim size As Integer
                size = ClientSocket.EndReceive(ar)

                ' 2. If any bytes received
                If (size > 0) Then

                    ' 2.1 Create a new array that will contain the received data
                    Dim dataReceived As Byte() = New Byte(size - 1) {}

                    ' 2.2 Copy the received data from the Buffer to the new array
                    Array.Copy(Buffer, 0, dataReceived, 0, size)

                    ' 2.3 Process the dataReceived object
                    Dim E As New DataComingEventArgs
                    E.Size = size
                    E.Data = dataReceived
                    RaiseEvent OnDataComing(Me, E)

                    ' Receive more data
                    Try
                        ' The next receive is posted only after the OnDataComing handlers
                        ' return, so one client's chunks are delivered one at a time and in
                        ' order.
                        ClientSocket.BeginReceive(Buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf OnClientDataComing), Me)
                    Catch ex As Exception
                        'IGNORE
                    End Try

                Else
                    Close()
                End If

            Catch ex As Exception

            End Try
        End Sub

        Public Function Send(AData As Byte()) As Boolean
            Try
                ' Returns True once the send is queued, not when the bytes are delivered. The
                ' outcome is reported later through OnDataSendSuccessful.
                ClientSocket.BeginSend(AData, 0, AData.Length, SocketFlags.None, New AsyncCallback(AddressOf OnSendComplete), Me)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        Private Sub OnSendComplete(ByVal ar As IAsyncResult)
            Try
                ClientSocket.EndSend(ar)
                RaiseEvent OnDataSendSuccessful(Me, New EventArgs)
            Catch ex As Exception
            End Try

        End Sub

        Public Sub Close()
            CloseASocket(ClientSocket)
        End Sub

    End Class

    Public Delegate Sub ClientDataReceived(AClient As HardwareClient, AMsg As Byte())

    Public Delegate Sub MasterDataReceived(AMaster As TCPMaster, AMsg As Byte())

    Public Class DataComingEventArgs
        Inherits EventArgs

        Public Size As Integer
        Public Data As Byte()

    End Class '"DataComingEventArgs"


    <Serializable()>
    Public Class TCPMaster

        ' Event Declarations 

        Public Event OnDataComing As DataComingEventHandler

        Public Event OnDataSendFailed As EventHandler

        Public Event OnConnectSuccessful As EventHandler

        Public MasterSocket As Socket = Nothing


        ' Buffer object.
        Public BufferSize As Integer = DefaultBufferSize
        Public Buffer As Byte() = New Byte(BufferSize - 1) {}

        Private _OpenConnected As Boolean = False

        Public ReadOnly Property OpenConnected() As Boolean
            Get
                Return _OpenConnected
            End Get
        End Property

        ''' <summary>
        ''' Nothing assigned to a UShort is 0. A local port of 0 lets Windows pick an ephemeral
        ''' port when binding.
        ''' </summary>
        Public FLocalPort As UShort = Nothing
        Public FLocalIPAddress As IPAddress = Nothing
        Public FRemotePort As UShort = Nothing
        Public FRemoteIPAddress As IPAddress = Nothing

        Sub New(RemoteIP As String, RemotePort As UShort, Optional LocalIP As IPAddress = Nothing, Optional LocalPort As UShort = Nothing, Optional BuffSize As Integer = 0)
            'Set Remote Info
            FRemotePort = RemotePort
            'Set Local Binding info
            If Not IsNothing(LocalIP) Then
                If LocalIP.Equals(IPAddress.Any) Then
                    ' This clears only the parameter. FLocalIPAddress stays Nothing, so
                    ' Reconnect skips Bind, which has the same effect as binding to Any.
                    LocalIP = Nothing 'The same behavior 
                Else
                    FLocalIPAddress = LocalIP
                End If
            End If
            FLocalPort = LocalPort
            'Set Send/Receive Buffer size
            If BuffSize > 1 Then
                BufferSize = BuffSize
                ReDim Buffer(BufferSize - 1)
            End If
            ' An unparsable RemoteIP leaves FRemoteIPAddress as Nothing. The IPEndPoint
            ' constructor in Reconnect then throws, and _OpenConnected stays False.
            IPAddress.TryParse(RemoteIP, FRemoteIPAddress)
        End Sub

        Sub New(RemoteIP As IPAddress, RemotePort As UShort, Optional LocalIP As IPAddress = Nothing, Optional LocalPort As UShort = Nothing, Optional BuffSize As Integer = 0)
            'Set Remote Info
            FRemoteIPAddress = RemoteIP
            FRemotePort = RemotePort
            'Set Local Binding info
            If Not IsNothing(LocalIP) Then
                If LocalIP.Equals(IPAddress.Any) Then
                    LocalIP = Nothing 'The same behavior
                Else
                    FLocalIPAddress = LocalIP
                End If
            End If
            FLocalPort = LocalPort
            'Set Send/Receive Buffer size
            If BuffSize > 1 Then
                BufferSize = BuffSize
                ReDim Buffer(BufferSize - 1)
            End If
        End Sub


        Private Sub OnConnected(ByVal ar As IAsyncResult)
            ' A refused or failed connect throws here and raises nothing.
            Try
                DirectCast(ar.AsyncState, Socket).EndConnect(ar)
            Catch ex As Exception
                Return
            End Try
            ' Handlers run before _OpenConnected is updated, so inside this event
            ' OpenConnected still shows its previous value.
            RaiseEvent OnConnectSuccessful(Me, New EventArgs)

            Try
                _OpenConnected = False
                MasterSocket?.BeginReceive(Buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf OnServerDataComing), MasterSocket)
                ' Reached only if BeginReceive did not throw. Otherwise the flag stays False.
                _OpenConnected = True
            Catch ex As Exception
            End Try
        End Sub

        Private Sub OnServerDataComing(ByVal ar As IAsyncResult)

            Try
                ' 1. Get the size of the received data
                Dim size As Integer
                ' EndReceive runs on the socket passed as state, so a callback from a socket
                ' replaced by Reconnect still ends its own operation. Re-arming uses the
                ' current MasterSocket field.
                size = DirectCast(ar.AsyncState, Socket).EndReceive(ar)

                ' 2. If any bytes received
                If (size > 0) Then

                    ' 2.1 Create a new array that will contain the received data
                    Dim dataReceived As Byte() = New Byte(size - 1) {}

                    ' 2.2 Copy the received data from the Buffer to the new array
                    Array.Copy(Buffer, 0, dataReceived, 0, size)

                    ' 2.3 Process the dataReceived object
                    Dim E As New DataComingEventArgs
                    E.Size = size
                    E.Data = dataReceived
                    RaiseEvent OnDataComing(Me, E)

                    ' Receive more data
                    Try
                        MasterSocket.BeginReceive(Buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf OnServerDataComing), MasterSocket)
                    Catch ex As Exception
                    End Try

                End If

            Catch ex As Exception
            End Try
        End Sub

        Public Function CheckTCPConnectionStatus() As Boolean
            Dim resp As Boolean = False
            If Not IsNothing(MasterSocket) Then
                Try
                    Dim blockingState As Boolean = MasterSocket.Blocking
                    MasterSocket.Blocking = False
                    Dim sendError As SocketError
                    ' Sends one real data byte of value zero, so the device receives it on the
                    ' stream: a zero-byte send reports success on a lost or never-made connection.
                    ' The previous Blocking mode is restored after the call.
                    ' Success and WouldBlock both count as still connected.
                    MasterSocket.Send(New Byte(0) {}, 0, 1, SocketFlags.None, sendError)
                    MasterSocket.Blocking = blockingState
                    If sendError = 0 OrElse sendError = SocketError.WouldBlock Then
                        resp = True
                    End If
                Catch ex As SocketException
                    ' This native code is given the same meaning as the WouldBlock result
                    ' checked above.
                    If ex.NativeErrorCode = 10035 Then
                        resp = True
                    End If
                Catch ex As Exception
                End Try

            End If

            Return resp 'Disconnected
        End Function

        Public Sub Send(master As System.Net.Sockets.Socket, AData As Byte())
            Try
                MasterSocket.BeginSend(AData, 0, AData.Length, SocketFlags.None, New AsyncCallback(AddressOf OnSendComplete), MasterSocket)
            Catch ex As Exception
                RaiseEvent OnDataSendFailed(Me, New EventArgs)
            End Try
        End Sub

        Private Sub OnSendComplete(ByVal ar As IAsyncResult)
        End Sub

        Public Sub Close()
            CloseASocket(MasterSocket)
        End Sub

        Public Sub Connect()
            Reconnect()
        End Sub

        Public Sub Reconnect()
            ' Any previous socket is closed first, so Connect and Reconnect always start a
            ' fresh connection.
            If Not IsNothing(MasterSocket) Then
                'close socket
                CloseASocket(MasterSocket)

            End If
            'reconnect
            Try
                Dim ipEndPoint As IPEndPoint
                ipEndPoint = New IPEndPoint(FRemoteIPAddress, FRemotePort)

                MasterSocket = New Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Stream, Sockets.ProtocolType.Tcp)
                If Not IsNothing(MasterSocket) Then

                    'dynamically assign the port given by windows unless the user specifies a port.
                    If Not IsNothing(FLocalIPAddress) Then
                        Dim ipEndPoint2 As IPEndPoint
                        ' Binding happens only when a specific local IP was given. FLocalPort
                        ' may be 0 for an OS-chosen port.
                        ipEndPoint2 = New IPEndPoint(FLocalIPAddress, FLocalPort)
                        MasterSocket.Bind(ipEndPoint2) 'Client Mode, attached to a port of this computer
                    End If
                    ' OnConnected runs on a thread-pool thread, so its events are raised off
                    ' the UI thread.
                    MasterSocket.BeginConnect(ipEndPoint, New AsyncCallback(AddressOf OnConnected), MasterSocket) 'Connect as Client, raise an event when the connect is made correctly.
                Else
                    _OpenConnected = False
                End If
            Catch ex As Exception
                _OpenConnected = False
            End Try
        End Sub
    End Class

    Public Delegate Sub DataComingEventHandler(sender As Object, e As DataComingEventArgs)

    Public Delegate Sub NewConnectionComingEventHandler(sender As Object, e As NewConnectionComingEventArgs)

End Module
