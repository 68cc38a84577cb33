Imports TcpTestTool.EventLog

''' <summary>
''' Jobs 7 to 10: a clsTCP client against a clsTCP server on loopback.
''' </summary>
Public Class ClientTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own server, client, event
    ''' logs and port.
    ''' </summary>
    Private m_objServer As New clsTCP
    Private m_objServerLog As New EventLog(m_objServer)
    Private m_objClient As New clsTCP
    Private m_objClientLog As New EventLog(m_objClient)
    ''' <summary>
    ''' Nothing listens on this port until Connect starts the server.
    ''' </summary>
    Private m_objServerEP As New IPEndPoint(IPAddress.Loopback, FreePort())

    Private Sub Connect()
        Assert.True(m_objServer.Server_StartListen(m_objServerEP.Port))
        Assert.True(m_objClient.Client_Connect(m_objServerEP))
        ' Waiting for Accepted makes sure the server holds the connection before a test sends to
        ' it.
        m_objServerLog.Take("Accepted")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test; the client is dropped before the listener stops.
        m_objClient.Client_Disconnect()
        m_objServer.Server_StopListen()
    End Sub

    <Fact>
    Public Sub ConnectUsesClientPortWhenAssignedAndFailsWithNoListener()
        ' With no listener on the port yet, Client_Connect is expected to return False.
        Assert.False(m_objClient.Client_Connect(m_objServerEP))
        ' With ClientPortAssign on, the client binds ClientPort locally, which the last assertion
        ' checks against the socket's local end point.
        m_objClient.ClientPortAssign = True
        m_objClient.ClientPort = FreePort()
        Connect()
        ' The event's argument must be the very object that ConnectedClient holds.
        Assert.Same(m_objClient.ConnectedClient, m_objClientLog.Take("ConnectToServer"))
        Assert.True(m_objClient.IsConnectToServer)
        Assert.Equal(m_objClient.ClientPort, CType(m_objClient.ConnectedClient.Client.LocalEndPoint, IPEndPoint).Port)
    End Sub

    <Fact>
    Public Sub SendMessageToServerArrivesOnlyWhenConnected()
        Assert.False(m_objClient.Clinet_SendMessageToServer("x"))
        Connect()
        Assert.True(m_objClient.Clinet_SendMessageToServer("こんにちは"))
        Assert.Equal("こんにちは", m_objServerLog.Take("MessageFromClient"))
        ' BinaryMode is set on the receiving server only, so the bytes arrive as a Byte array
        ' instead of text.
        m_objServer.BinaryMode = True
        Assert.True(m_objClient.Clinet_SendMessageToServer(New Byte() {1, 2, 3}))
        Assert.Equal(New Byte() {1, 2, 3}, CType(m_objServerLog.Take("MessageFromClient"), Byte()))
    End Sub

    <Fact>
    Public Sub MessagesFromServerAreTextOrBytes()
        Connect()
        ' The client's local end point is the key the server uses for this connection.
        Dim ClientEP As IPEndPoint = m_objClient.ConnectedClient.Client.LocalEndPoint
        m_objServer.Server_SendMessageToClient("こんにちは", ClientEP)
        Assert.Equal("こんにちは", m_objClientLog.Take("MessageFromServer"))
        m_objClient.BinaryMode = True
        m_objServer.Server_SendMessageToClient(New Byte() {1, 2, 3}, ClientEP)
        Assert.Equal(New Byte() {1, 2, 3}, CType(m_objClientLog.Take("MessageFromServer"), Byte()))
    End Sub

    <Fact>
    Public Sub DisconnectFromServerIsRaisedWhicheverSideCloses()
        Connect()
        m_objClient.Client_Disconnect()
        ' A close begun by the client reports the server's end point.
        Assert.Equal(m_objServerEP, m_objClientLog.Take("DisconnectFromServer"))
        Assert.False(m_objClient.IsConnectToServer)
        Assert.True(m_objClient.Client_Connect(m_objServerEP))
        m_objServerLog.Take("Accepted")
        ' A close begun by the server raises the same event on the client.
        m_objServer.Server_StopListen()
        Assert.Equal(m_objServerEP, m_objClientLog.Take("DisconnectFromServer"))
    End Sub

    <Fact>
    Public Sub AServerThatKeepsItsSocketOpenGetsNoFinResponseFromServer()
        ' The accepted socket stays open until the Using block ends, so the client's FIN gets no
        ' answering FIN within the short CloseTimeOut.
        Dim objListener As New TcpListener(m_objServerEP)
        objListener.Start()
        m_objClient.CloseTimeOut = 200
        Assert.True(m_objClient.Client_Connect(m_objServerEP))
        Using objAccepted As TcpClient = objListener.AcceptTcpClient()
            m_objClient.Client_Disconnect()
            Assert.Equal(m_objServerEP, m_objClientLog.Take("NoFinResponseFromServer"))
            m_objClientLog.Take("DisconnectFromServer")
        End Using
        objListener.Stop()
    End Sub

End Class
