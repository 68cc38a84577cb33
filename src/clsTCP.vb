' Wraps a TCP server and a TCP client in one object that reports everything through events.
' Server_StartListen and Client_Connect each start a background thread and block on the shared
' ManualResetEvent until that thread has bound or connected, or has failed. On success the thread
' then runs a receive loop that turns each burst of incoming bytes into one message event, decoded
' with Encoding unless BinaryMode is set. The server keeps one m_clsAcceptedClient per connection
' in a dictionary keyed by remote endpoint, and each has its own receive thread. Disconnects
' half-close the socket and poll until the receive thread sees the peer's FIN and clears its
' client, or until CloseTimeOut passes and the socket is closed outright.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Text.RegularExpressions

Public Class clsTCP

    ''' <summary>
    ''' Both helpers keep a back-reference to this instance so they can read its settings and raise
    ''' its events.
    ''' </summary>
    Private m_objServer As New m_clsServer(Me)
    Private m_objClient As New m_clsClient(Me)
    Private m_thrServer As Thread
    Private m_thrClient As Thread
    ''' <summary>
    ''' Milliseconds a disconnect waits for the peer's FIN before closing the socket outright; it is
    ''' read on every poll, so a change affects a disconnect already under way.
    ''' </summary>
    Private m_intCloseTimeOut As Integer = 5000
    ''' <summary>
    ''' One handshake event shared by Server_StartListen, Client_Connect and Server_StopListen: each
    ''' resets it, and the worker code sets it when its step is done, so these calls should not run
    ''' at the same time from different threads.
    ''' </summary>
    Private m_mreSig As New ManualResetEvent(False)
    Private m_blClosingListen As Boolean
    ''' <summary>
    ''' Turns String messages into bytes on send, and received bytes into a String when BinaryMode
    ''' is False.
    ''' </summary>
    Private m_encEncode As Encoding = Encoding.GetEncoding(932)
    ''' <summary>
    ''' When True, message events carry the received Byte() as is instead of a decoded String.
    ''' </summary>
    Private m_blBinaryMode As Boolean = False

    ''' <summary>
    ''' VB allows RaiseEvent only inside the class that declares the event, so the nested classes
    ''' raise through these wrappers; every event therefore fires on the worker thread that called
    ''' the wrapper.
    ''' </summary>
    Private Sub m_fncRaiseMessageFromServer(ByVal message As Object, ByVal RemoteEP As IPEndPoint)
        RaiseEvent MessageFromServer(message, RemoteEP)
    End Sub

    Private Sub m_fncRaiseMessageFromClient(ByVal message As Object, ByVal RemoteEP As IPEndPoint)
        RaiseEvent MessageFromClient(message, RemoteEP)
    End Sub

    Private Sub m_fncRaiseConnectToServer(ByVal client As TcpClient)
        RaiseEvent ConnectToServer(client)
    End Sub

    Private Sub m_fncRaiseDisconnectFromServer(ByVal RemoteEP As IPEndPoint)
        RaiseEvent DisconnectFromServer(RemoteEP)
    End Sub

    Private Sub m_fncRaiseStartListen(ByVal LocalEP As IPEndPoint)
        RaiseEvent StartListen(LocalEP)
    End Sub

    Private Sub m_fncRaiseStopListen(ByVal LocalEP As IPEndPoint)
        RaiseEvent StopListen(LocalEP)
    End Sub

    Private Sub m_fncRaiseAccepted(ByVal client As TcpClient)
        RaiseEvent Accepted(client)
    End Sub

    Private Sub m_fncRaiseDisconnectClient(ByVal RemoteEP As IPEndPoint)
        ' The entry is removed before the event is raised, so handlers already see the updated
        ' AcceptedClients and IsConnectToClient. Locked, as the listening thread adds to it.
        SyncLock m_objServer.AcceptedClients
            m_objServer.AcceptedClients.Remove(RemoteEP)
        End SyncLock
        RaiseEvent DisconnectClient(RemoteEP)
    End Sub

    Private Sub m_fncRaiseIrregularDisconnectByClient(ByVal RemoteEP As IPEndPoint)
        RaiseEvent IrregularDisconnectByClient(RemoteEP)
    End Sub

    Private Sub m_fncRaiseNoFinResponseFromClient(ByVal RemoteEP As IPEndPoint)
        RaiseEvent NoFinResponseFromClient(RemoteEP)
    End Sub

    Private Sub m_fncRaiseIrregularDisconnectByServer(ByVal RemoteEP As IPEndPoint)
        RaiseEvent IrregularDisconnectByServer(RemoteEP)
    End Sub

    Private Sub m_fncRaiseNoFinResponseFromServer(ByVal RemoteEP As IPEndPoint)
        RaiseEvent NoFinResponseFromServer(RemoteEP)
    End Sub

    ''' <summary>
    ''' Handlers run on background threads (listening, connecting or per-client receive threads), so
    ''' UI code must marshal back itself, and a handler that blocks stalls that thread's receiving.
    ''' </summary>
    Public Event ConnectToServer(ByVal LocalClient As TcpClient)
    Public Event DisconnectFromServer(ByVal RemoteEP As IPEndPoint)
    Public Event StartListen(ByVal LocalEP As IPEndPoint)
    Public Event StopListen(ByVal LocalEP As IPEndPoint)
    Public Event Accepted(ByVal RemoteClient As TcpClient)
    Public Event DisconnectClient(ByVal RemoteEP As IPEndPoint)
    Public Event MessageFromServer(ByVal message As Object, ByVal RemoteEP As IPEndPoint)
    Public Event MessageFromClient(ByVal message As Object, ByVal RemoteEP As IPEndPoint)
    Public Event IrregularDisconnectByClient(ByVal RemoteEP As IPEndPoint)
    Public Event NoFinResponseFromClient(ByVal RemoteEP As IPEndPoint)
    Public Event IrregularDisconnectByServer(ByVal RemoteEP As IPEndPoint)
    Public Event NoFinResponseFromServer(ByVal RemoteEP As IPEndPoint)

    ''' <summary>
    ''' Returns the live dictionary, not a copy; it is changed by the listening thread and by
    ''' receive threads under SyncLock on itself, so enumerate it inside the same lock.
    ''' </summary>
    Public ReadOnly Property AcceptedClients() As Dictionary(Of IPEndPoint, m_clsAcceptedClient)
        Get

            Return m_objServer.AcceptedClients

        End Get
    End Property
    ''' <summary>
    ''' True while at least one accepted connection is still in the dictionary, whether or not
    ''' listening continues.
    ''' </summary>
    Public ReadOnly Property IsConnectToClient() As Boolean
        Get

            Return m_objServer.Connecting

        End Get
    End Property
    Public ReadOnly Property ConnectedClient() As TcpClient
        Get

            Return m_objClient.ConnectedClient

        End Get
    End Property
    Public ReadOnly Property IsConnectToServer() As Boolean
        Get
            Return m_objClient.Connecting
        End Get
    End Property
    Public Property CloseTimeOut() As Integer
        Get
            Return m_intCloseTimeOut
        End Get
        Set(ByVal Value As Integer)
            m_intCloseTimeOut = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, Connect binds the local socket to ClientPort before connecting; when False the
    ''' system picks the local port. Both values are read only when Connect runs.
    ''' </summary>
    Public Property ClientPortAssign() As Boolean
        Get
            Return m_objClient.AssignClientPort
        End Get
        Set(ByVal Value As Boolean)
            m_objClient.AssignClientPort = Value
        End Set
    End Property
    Public Property ClientPort() As Integer
        Get
            Return m_objClient.ClientPort
        End Get
        Set(ByVal Value As Integer)
            m_objClient.ClientPort = Value
        End Set
    End Property
    Public Property Encoding() As Encoding
        Get
            Return m_encEncode
        End Get
        Set(ByVal Value As Encoding)
            m_encEncode = Value
        End Set
    End Property
    Public Property BinaryMode() As Boolean
        Get
            Return m_blBinaryMode
        End Get
        Set(ByVal Value As Boolean)
            m_blBinaryMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first IPv4 address the local host name resolves to, skipping IPv6 entries, or an
    ''' empty string when there is none.
    ''' </summary>
    Public Shared Function GetMyIP() As String
        Dim aryIPs As IPAddress() = Dns.GetHostEntry(Dns.GetHostName).AddressList
        For Each objIP As IPAddress In aryIPs
            If objIP.AddressFamily = AddressFamily.InterNetwork Then
                Return objIP.ToString

            End If

        Next

        Return ""
    End Function

    ''' <summary>
    ''' Looks the pair up in the system's TCP connection table; both endpoints must match in address
    ''' and port, and TcpState.Unknown means no such connection was found.
    ''' </summary>
    Public Shared Function CheckPort(ByVal SrcEP As IPEndPoint, ByVal DstEP As IPEndPoint) As TcpState
        Dim objProps As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties
        Dim sessions As TcpConnectionInformation() = objProps.GetActiveTcpConnections
        For Each s As TcpConnectionInformation In sessions
            If s.LocalEndPoint.Equals(SrcEP) And s.RemoteEndPoint.Equals(DstEP) Then
                Return s.State
            End If

        Next

        Return TcpState.Unknown
    End Function

    ''' <summary>
    ''' Returns TcpState.Listen only when an active listener has exactly EP's address and port,
    ''' otherwise TcpState.Unknown.
    ''' </summary>
    Public Shared Function ChekListener(ByVal EP As IPEndPoint) As TcpState

        Dim objProps As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties
        Dim Listens As IPEndPoint() = objProps.GetActiveTcpListeners
        For Each l As IPEndPoint In Listens
            If l.Equals(EP) Then
                Return TcpState.Listen
            End If

        Next

        Return TcpState.Unknown
    End Function

    Public Shared Function GetAllPortInf() As TcpConnectionInformation()

        Dim objProps As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties
        Return objProps.GetActiveTcpConnections

    End Function

    ''' <summary>
    ''' StopListen runs on this calling thread and sets the event itself after disconnecting every
    ''' client, so WaitOne returns at once; the listener is stopped and StopListen raised afterwards
    ''' by the listening thread, once it sees the cleared flag. The final Reset leaves the event
    ''' clear for the next caller.
    ''' </summary>
    Public Sub Server_StopListen()
        m_mreSig.Reset()
        m_objServer.StopListen()
        m_mreSig.WaitOne()
        m_mreSig.Reset()
    End Sub

    ''' <summary>
    ''' Listens on LocalPort on its own background thread, and returns once the listener has
    ''' started or failed: False when the port cannot be bound.
    ''' </summary>
    Public Function Server_StartListen(ByVal LocalPort As Integer) As Boolean
        ' Cleared first because DisconnectClient sets the event with nobody waiting, which would
        ' otherwise release WaitOne before the listener has tried to bind.
        m_mreSig.Reset()
        m_thrServer = New Thread(AddressOf m_objServer.StartListen)
        m_thrServer.IsBackground = True
        m_thrServer.Start(LocalPort)
        m_mreSig.WaitOne()
        m_mreSig.Reset()
        ' True only when TcpListener.Start succeeded; on failure the thread set the event and
        ' exited without setting this flag.
        Return m_objServer.Listening
    End Function

    ''' <summary>
    ''' Blocks the caller until the peer answers the half-close or CloseTimeOut passes, while
    ''' Windows Forms messages keep being pumped.
    ''' </summary>
    Public Sub Server_DisconnectClient(ByVal RemoteEP As IPEndPoint)

        m_objServer.DisconnectClient(RemoteEP)

    End Sub

    ''' <summary>
    ''' Returns False when RemoteEP is not a current key of AcceptedClients, when Message is
    ''' Nothing, or when the write throws; True means the bytes were written to the stream, not that
    ''' the client has read them.
    ''' </summary>
    Public Function Server_SendMessageToClient(ByVal Message() As Byte, ByVal RemoteEP As IPEndPoint) As Boolean

        Return m_objServer.SendMessage(Message, RemoteEP)

    End Function

    Public Function Server_SendMessageToClient(ByVal Message As String, ByVal RemoteEP As IPEndPoint) As Boolean

        Return m_objServer.SendMessage(Message, RemoteEP)

    End Function

    ''' <summary>
    ''' Connects on its own background thread, and returns once the connect has succeeded or
    ''' failed: False when it is refused.
    ''' </summary>
    Public Function Client_Connect(ByVal RemoteEP As IPEndPoint) As Boolean
        ' Same reset-start-wait handshake as Server_StartListen; the thread sets the event after
        ' the connect attempt whether it worked or not, and on success stays in the receive loop.
        m_mreSig.Reset()
        m_thrClient = New Thread(AddressOf m_objClient.Connect)
        m_thrClient.IsBackground = True
        m_thrClient.Start(RemoteEP)
        m_mreSig.WaitOne()
        m_mreSig.Reset()
        Return m_objClient.Connecting
    End Function

    ''' <summary>
    ''' Does nothing when not connected; otherwise blocks like Server_DisconnectClient until the
    ''' receive thread drops the connection or CloseTimeOut passes.
    ''' </summary>
    Public Sub Client_Disconnect()
        m_objClient.DisconnectFromServer()
    End Sub

    ''' <summary>
    ''' The String is encoded with Encoding; both overloads return False when not connected or when
    ''' the write fails.
    ''' </summary>
    Public Function Clinet_SendMessageToServer(ByVal Message As String) As Boolean

        Return m_objClient.SendMessage(Message)

    End Function

    Public Function Clinet_SendMessageToServer(ByVal Message() As Byte) As Boolean

        Return m_objClient.SendMessage(Message)

    End Function

    ''' <summary>
    ''' Parses hex byte text separated by commas and/or spaces, silently skipping any token that is
    ''' not one or two hex digits. For example "0A, ff,1,zz" splits into 0A, an empty token, ff, 1
    ''' and zz, giving bytes 0x0A, 0xFF and 0x01. Blank input returns Nothing rather than an empty
    ''' array.
    ''' </summary>
    Public Function TextToBinary(ByVal BinaryString As String) As Byte()

        If BinaryString.Trim = "" Then
            Return Nothing
        End If
        Dim i As Integer
        Dim reg As New Regex("\A[0-9A-Fa-f]{1,2}\Z")
        Dim ms As New System.IO.MemoryStream
        Dim aryItem As String() = BinaryString.Trim.Split(","c, " "c)
        For i = 0 To aryItem.Length - 1
            If reg.Match(aryItem(i)).Success = True Then
                ' The &H prefix makes CByte read the token as hex; at most two hex digits means at
                ' most 255, so the value always fits in a Byte.
                ms.Write(New Byte() {CByte("&H" & aryItem(i))}, 0, 1)
            End If
        Next

        Return ms.ToArray

    End Function

    ''' <summary>
    ''' Listening side: one background thread accepts connections, and each accepted connection gets
    ''' its own receive thread through m_clsAcceptedClient.
    ''' </summary>
    Private Class m_clsServer

        Private m_objOwner As clsTCP
        Private m_blListening As Boolean
        Private m_objListener As TcpListener
        ''' <summary>
        ''' Keyed by the remote endpoint read at accept time; entries are added by the listening
        ''' thread and removed by the owner's m_fncRaiseDisconnectClient when a receive thread ends.
        ''' </summary>
        Private m_dicAcceptedClients As New Dictionary(Of IPEndPoint, m_clsAcceptedClient)
        Public ReadOnly Property Connecting() As Boolean
            Get
                If m_dicAcceptedClients.Count > 0 Then
                    Return True

                Else
                    Return False

                End If
            End Get
        End Property
        Public ReadOnly Property Listening() As Boolean
            Get
                Return m_blListening
            End Get
        End Property
        Public ReadOnly Property AcceptedClients() As Dictionary(Of IPEndPoint, m_clsAcceptedClient)
            Get
                Return m_dicAcceptedClients
            End Get
        End Property
        Public ReadOnly Property Owner() As clsTCP
            Get
                Return m_objOwner
            End Get
        End Property
        Public Sub New(ByVal Owner As clsTCP)
            m_objOwner = Owner
        End Sub

        Public Sub StopListen()
            ' Clients first: the listening thread raises StopListen as soon as this flag is cleared.
            Me.DisconnectClientAll()
            m_blListening = False

        End Sub

        Public Sub DisconnectClientAll()
            ' Keys are copied first because each disconnect removes its entry from the dictionary,
            ' and a Dictionary cannot be enumerated while it changes. With no clients this is an
            ' empty array. Locked, so no client is added or removed between the count and the copy.
            Dim Eps() As IPEndPoint

            SyncLock m_dicAcceptedClients
                ReDim Eps(m_dicAcceptedClients.Count - 1)
                m_dicAcceptedClients.Keys.CopyTo(Eps, 0)
            End SyncLock
            Me.m_objOwner.m_blClosingListen = True
            For Each ep As IPEndPoint In Eps
                Me.DisconnectClient(ep)

            Next
            Me.m_objOwner.m_blClosingListen = False
            ' Releases Server_StopListen's wait, also when there were no clients to disconnect.
            m_objOwner.m_mreSig.Set()

        End Sub

        Public Sub DisconnectClient(ByVal RemoteEP As IPEndPoint)

            ' An unknown endpoint falls through to the Set below without doing anything else.
            If Me.AcceptedClients.ContainsKey(RemoteEP) Then
                Dim objClient As m_clsAcceptedClient = AcceptedClients.Item(RemoteEP)
                If objClient.Connectiong Then
                    Dim ClientEP As IPEndPoint
                    Dim TimeStart As Date = Now()


                    ' Read before the half-close, because once the receive thread has closed the
                    ' socket its endpoint can no longer be read.
                    ClientEP = objClient.Client.Client.RemoteEndPoint

                    ' Sends FIN but keeps receiving, so the peer can finish sending; the receive
                    ' thread then gets a zero-byte Read, raises DisconnectClient and clears
                    ' Client, which ends this loop.
                    objClient.Client.Client.Shutdown(SocketShutdown.Send)

                    Do

                        ' With the default 5000, a peer that never answers is given up on after
                        ' just over five seconds; closing the socket also ends the receive
                        ' thread's blocked Read, which then cleans up in the usual way.
                        If Now.Subtract(TimeStart).TotalMilliseconds > m_objOwner.CloseTimeOut Then
                            m_objOwner.m_fncRaiseNoFinResponseFromClient(ClientEP)
                            ' Read once: the receive thread may clear Client at any moment.
                            Dim objTcpClient As TcpClient = objClient.Client
                            If Not objTcpClient Is Nothing Then

                                objTcpClient.Close()

                            End If
                            Exit Do

                        End If
                        ' Pumps the Windows Forms message queue so that a UI thread calling this
                        ' stays responsive during the wait.
                        Application.DoEvents()
                        Thread.Sleep(1)

                    Loop Until objClient.Client Is Nothing
                End If

            End If

            ' Sets the shared event for the caller of DisconnectClientAll; on a direct call
            ' nothing waits, which is why the start methods reset the event first.
            m_objOwner.m_mreSig.Set()

        End Sub

        Public Function SendMessage(ByVal Message As Object, ByVal RemoteEP As IPEndPoint) As Boolean
            If Me.AcceptedClients.ContainsKey(RemoteEP) And Not Message Is Nothing Then
                Try
                    Dim aryByteMessage() As Byte
                    ' Only an exact String or Byte() is accepted; the String case uses the owner's
                    ' current Encoding, so changing it mid-session changes the bytes sent.
                    Select Case Message.GetType
                        Case GetType(String)
                            aryByteMessage = m_objOwner.m_encEncode.GetBytes(CStr(Message))
                        Case GetType(Byte())
                            aryByteMessage = CType(Message, Byte())
                        Case Else
                            Return False
                    End Select
                    Dim objClient As m_clsAcceptedClient = Me.AcceptedClients.Item(RemoteEP)
                    objClient.NetworkStream.Write(aryByteMessage, 0, aryByteMessage.Length)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Runs on m_thrServer; LocalPort arrives as Object because a parameterized thread start
        ''' passes a single Object argument.
        ''' </summary>
        Public Sub StartListen(ByVal LocalPort As Object)
            Dim objNewClient As m_clsAcceptedClient
            Dim LocalEP As IPEndPoint
            Try

                ' IPAddress.Any binds every local interface on that port; a port that is out of
                ' range or already in use throws here or at Start, taking the failure path.
                m_objListener = New TcpListener(IPAddress.Any, CInt(LocalPort))

                m_objListener.Start()
                m_blListening = True

            Catch ex As Exception
                ' Releases any half-created socket, then signals without setting m_blListening, so
                ' Server_StartListen returns False and no StartListen event is raised.
                If Not m_objListener Is Nothing Then
                    m_objListener.Server.Close()
                End If
                m_objListener = Nothing
                m_objOwner.m_mreSig.Set()
                Exit Sub

            End Try
            ' Signalled before the StartListen event is raised, so the caller is released even if
            ' a handler is slow.
            m_objOwner.m_mreSig.Set()

            LocalEP = m_objListener.LocalEndpoint
            m_objOwner.m_fncRaiseStartListen(m_objListener.LocalEndpoint)

            Do

                ' Pending is polled instead of blocking in AcceptTcpClient, so the loop checks
                ' m_blListening about once per millisecond and can stop without waiting for an
                ' incoming connection.
                If m_objListener.Pending Then
                    objNewClient = New m_clsAcceptedClient(m_objListener.AcceptTcpClient, Owner)
                    SyncLock m_dicAcceptedClients
                        ' Added before Run, so the entry already exists when the receive thread
                        ' removes it on a quick disconnect.
                        m_dicAcceptedClients.Add(objNewClient.Client.Client.RemoteEndPoint, objNewClient)
                    End SyncLock
                    objNewClient.Run()
                End If

                Thread.Sleep(1)

            Loop Until m_blListening = False

            ' Stop only refuses new connections; accepted clients were already disconnected by
            ' StopListen before the flag was cleared.
            m_objListener.Stop()
            m_objListener.Server.Close()
            m_objListener = Nothing
            m_objOwner.m_fncRaiseStopListen(LocalEP)
        End Sub

    End Class

    ''' <summary>
    ''' Outgoing side: one connection at a time, whose receive loop runs on the same thread that
    ''' made the connection.
    ''' </summary>
    Private Class m_clsClient

        Private m_objOwner As clsTCP
        Private m_objConnectClient As TcpClient
        Private m_stNet As NetworkStream
        Private m_blConnecting As Boolean
        Private m_blAssignClientPort As Boolean
        Private m_intClientPort As Integer = 666
        Public ReadOnly Property Connecting() As Boolean
            Get
                Return m_blConnecting
            End Get
        End Property
        Public ReadOnly Property ConnectedClient() As TcpClient
            Get
                Return m_objConnectClient
            End Get
        End Property
        Public Property AssignClientPort() As Boolean
            Get
                Return m_blAssignClientPort
            End Get
            Set(ByVal Value As Boolean)
                m_blAssignClientPort = Value
            End Set
        End Property
        Public Property ClientPort() As Integer
            Get
                Return m_intClientPort
            End Get
            Set(ByVal Value As Integer)
                m_intClientPort = Value
            End Set
        End Property
        Public Sub New(ByVal Owner As clsTCP)
            m_objOwner = Owner
        End Sub

        Public Function SendMessage(ByVal Message As Object) As Boolean

            ' m_stNet is Nothing before a connect and after the receive loop has cleaned up, so it
            ' serves as the connected test here.
            If Not m_stNet Is Nothing And Not Message Is Nothing Then
                Try
                    Dim aryByteMessage() As Byte
                    Select Case Message.GetType
                        Case GetType(String)
                            aryByteMessage = m_objOwner.m_encEncode.GetBytes(CStr(Message))
                        Case GetType(Byte())
                            aryByteMessage = CType(Message, Byte())
                        Case Else
                            Return False
                    End Select
                    m_stNet.Write(aryByteMessage, 0, aryByteMessage.Length)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If

        End Function

        Public Sub DisconnectFromServer()

            If m_blConnecting Then
                Dim ServerEP As IPEndPoint
                Dim TimeStart As Date = Now()

                ' Taken before the FIN, because a server that answers at once lets the receive
                ' thread close the socket, and RemoteEndPoint cannot be read from a closed socket.
                ServerEP = m_objConnectClient.Client.RemoteEndPoint
                ' Half-close: the server sees FIN, and when it closes its own side the receive
                ' loop reads 0, cleans up and sets m_objConnectClient to Nothing, which ends the
                ' wait below.
                m_objConnectClient.Client.Shutdown(SocketShutdown.Send)

                Do

                    If Now.Subtract(TimeStart).TotalMilliseconds > m_objOwner.CloseTimeOut Then
                        m_objOwner.m_fncRaiseNoFinResponseFromServer(ServerEP)
                        ' Read once: the receive thread may clear m_objConnectClient at any moment.
                        Dim objTcpClient As TcpClient = m_objConnectClient
                        If Not objTcpClient Is Nothing Then

                            objTcpClient.Close()

                        End If
                        Exit Do

                    End If
                    Application.DoEvents()
                    Thread.Sleep(1)

                Loop Until m_objConnectClient Is Nothing
            End If
        End Sub

        ''' <summary>
        ''' Runs on m_thrClient and stays there for the whole connection: it connects, signals the
        ''' caller, then receives until the server closes or the socket fails.
        ''' </summary>
        Public Sub Connect(ByVal RemoteEP As Object)
            Dim aryBuffer(255) As Byte
            Dim ServerEP As IPEndPoint
            Dim Ms As MemoryStream
            Dim blConnecting As Boolean
            Dim intReceivedCount As Integer
            Dim strByteToString As String = Nothing
            Try
                If m_blAssignClientPort Then
                    ' Binding first fixes the local port; if that port is taken the constructor
                    ' throws and the connect counts as failed.
                    m_objConnectClient = New TcpClient(New IPEndPoint(IPAddress.Any, m_intClientPort))
                    m_objConnectClient.Connect(CType(RemoteEP, IPEndPoint).Address.ToString, CType(RemoteEP, IPEndPoint).Port)
                Else
                    ' This constructor resolves the address and connects in one step, with a
                    ' system-chosen local port.
                    m_objConnectClient = New TcpClient(CType(RemoteEP, IPEndPoint).Address.ToString, CType(RemoteEP, IPEndPoint).Port)
                End If
                m_stNet = m_objConnectClient.GetStream
                m_blConnecting = True
                blConnecting = True
                ' Kept so the disconnect events can still report the server after the socket is
                ' closed.
                ServerEP = m_objConnectClient.Client.RemoteEndPoint

            Catch ex As Exception
                ' m_blConnecting stays False, so Client_Connect returns False and no
                ' ConnectToServer event is raised.
                If Not m_objConnectClient Is Nothing Then
                    m_objConnectClient.Close()
                    m_objConnectClient = Nothing
                End If
                m_objOwner.m_mreSig.Set()
                Exit Sub

            End Try
            m_objOwner.m_mreSig.Set()
            m_objOwner.m_fncRaiseConnectToServer(m_objConnectClient)

            Do

                Ms = New MemoryStream
                strByteToString = ""

                ' Chunks are gathered until the stream reports no more data waiting, so one event
                ' carries whatever arrived together: 600 waiting bytes are read as 256, 256 and 88
                ' and raised as one 600-byte message, while a single write that arrives in two
                ' bursts gives two events.
                Do
                    Try
                        ' Blocks until data, FIN or an error arrives, and reads at most 256 bytes
                        ' per call.
                        intReceivedCount = m_stNet.Read(aryBuffer, 0, aryBuffer.Length)

                    Catch ex As Exception

                        ' The count is still 0 after this, because it is reset after every chunk,
                        ' so a failed read is handled like a closed connection and
                        ' DisconnectFromServer is raised as well.
                        m_objOwner.m_fncRaiseIrregularDisconnectByServer(ServerEP)

                    End Try

                    ' Read returns 0 only when the server has closed its sending side.
                    If intReceivedCount = 0 Then
                        blConnecting = False
                        Exit Do
                    Else
                        Ms.Write(aryBuffer, 0, intReceivedCount)
                        intReceivedCount = 0
                    End If

                Loop Until m_stNet.DataAvailable = False

                If blConnecting = False Then
                    Exit Do
                End If

                If m_objOwner.m_blBinaryMode Then
                    m_objOwner.m_fncRaiseMessageFromServer(Ms.ToArray, ServerEP)
                Else
                    ' Each burst is decoded on its own, so a multi-byte character split across two
                    ' bursts is not rejoined.
                    strByteToString = m_objOwner.m_encEncode.GetString(Ms.ToArray)

                    m_objOwner.m_fncRaiseMessageFromServer(strByteToString, ServerEP)
                End If
                Ms.Dispose()
            Loop
            Ms.Dispose()
            ' Order matters for DisconnectFromServer: m_objConnectClient is cleared only after the
            ' stream and socket are closed, and its wait loop polls that field.
            m_stNet.Close()
            m_stNet = Nothing
            m_objConnectClient.Close()
            m_blConnecting = False
            m_objConnectClient = Nothing
            m_objOwner.m_fncRaiseDisconnectFromServer(ServerEP)

        End Sub

    End Class

    ''' <summary>
    ''' Public so AcceptedClients can expose it; the constructor only prepares the receive thread,
    ''' and Run starts it after the listener has stored the entry.
    ''' </summary>
    Public Class m_clsAcceptedClient

        Private m_objOwner As clsTCP
        Private m_objClient As TcpClient
        Private m_stNet As NetworkStream
        Private m_blConnecting As Boolean
        Private m_thThread As Thread
        Public ReadOnly Property Connectiong() As Boolean
            Get
                Return m_blConnecting
            End Get
        End Property
        Public ReadOnly Property Client() As TcpClient
            Get
                Return m_objClient
            End Get
        End Property
        Public ReadOnly Property NetworkStream() As NetworkStream
            Get
                Return m_stNet
            End Get
        End Property

        Public Sub New(ByVal Client As TcpClient, ByVal Owner As clsTCP)
            m_objClient = Client
            m_objOwner = Owner
            m_stNet = Client.GetStream
            m_blConnecting = True
            m_thThread = New Thread(AddressOf Me.StartConnection)
            m_thThread.IsBackground = True

        End Sub

        Public Sub Run()
            m_thThread.Start()
        End Sub

        ''' <summary>
        ''' Receive loop for one accepted connection, run on its own thread; it follows
        ''' m_clsClient.Connect's loop but raises the client-side events.
        ''' </summary>
        Private Sub StartConnection()
            Dim aryBuffer(255) As Byte
            Dim ClientEP As IPEndPoint
            Dim Ms As MemoryStream
            Dim blConnecting As Boolean
            Dim intReceivedCount As Integer
            Dim strByteToString As String = Nothing


            m_blConnecting = True
            blConnecting = True

            ' Read up front because DisconnectClient may close the socket on timeout, after which
            ' the endpoint cannot be read, yet the later events still need it.
            ClientEP = m_objClient.Client.RemoteEndPoint

            m_objOwner.m_fncRaiseAccepted(m_objClient)

            Do

                Ms = New MemoryStream
                strByteToString = ""

                Do

                    Try
                        intReceivedCount = m_stNet.Read(aryBuffer, 0, aryBuffer.Length)

                    Catch ex As Exception

                        ' The count stays 0 after a failed read, so the branch below also raises
                        ' DisconnectClient and removes the entry.
                        m_objOwner.m_fncRaiseIrregularDisconnectByClient(ClientEP)

                    End Try

                    If intReceivedCount = 0 Then
                        blConnecting = False
                        ' Raised while the stream is still open; the socket is closed and Client
                        ' cleared only after the loop, and that clearing is what
                        ' DisconnectClient's wait checks.
                        m_objOwner.m_fncRaiseDisconnectClient(ClientEP)
                        Exit Do

                    Else

                        Ms.Write(aryBuffer, 0, intReceivedCount)
                        intReceivedCount = 0

                    End If

                Loop Until m_stNet.DataAvailable = False

                If blConnecting = False Then

                    Exit Do

                End If

                If m_objOwner.m_blBinaryMode Then
                    m_objOwner.m_fncRaiseMessageFromClient(Ms.ToArray, ClientEP)
                Else
                    strByteToString = m_objOwner.m_encEncode.GetString(Ms.ToArray)
                    m_objOwner.m_fncRaiseMessageFromClient(strByteToString, ClientEP)
                End If
                Ms.Dispose()
            Loop
            Ms.Dispose()
            m_stNet.Close()
            m_stNet = Nothing
            m_objClient.Close()
            ' Set to Nothing only after Close; DisconnectClient's wait loop ends when it sees
            ' this.
            m_objClient = Nothing
            m_blConnecting = False

        End Sub

    End Class

End Class
