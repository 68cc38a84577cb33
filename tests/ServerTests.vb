Imports TcpTestTool.EventLog

''' <summary>
''' Jobs 1 to 6: a clsTCP server on loopback, with a plain TcpClient as its peer.
''' </summary>
Public Class ServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own server, log and free port.
    ''' </summary>
    Private m_objServer As New clsTCP
    Private m_objLog As New EventLog(m_objServer)
    Private m_intPort As Integer = FreePort()

    ''' <summary>
    ''' The wait for Accepted makes sure the server has registered the plain client.
    ''' </summary>
    Private Function Connect() As TcpClient
        Connect = New TcpClient("127.0.0.1", m_intPort)
        m_objLog.Take("Accepted")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objServer.Server_StopListen()
    End Sub

    <Fact>
    Public Sub StartListenBindsAFreePortOnly()
        Assert.True(m_objServer.Server_StartListen(m_intPort))
        ' The event reports the Any address, so the server listens on every interface at that
        ' port.
        Assert.Equal(New IPEndPoint(IPAddress.Any, m_intPort), m_objLog.Take("StartListen"))
        ' A second instance cannot bind a port the first already holds.
        Assert.False(New clsTCP().Server_StartListen(m_intPort))
    End Sub

    <Fact>
    Public Sub AcceptedClientsAreKeyedByTheirEndPoint()
        m_objServer.Server_StartListen(m_intPort)
        Dim objPeer As TcpClient = Connect()
        ' CloseOnFin answers the server's FIN, so a close from the server side needs no timeout.
        CloseOnFin(objPeer)
        ' Entries are keyed by the peer's local end point, which is the server's remote end point
        ' for it.
        Assert.True(m_objServer.AcceptedClients.ContainsKey(objPeer.Client.LocalEndPoint))
        Assert.True(m_objServer.IsConnectToClient)
        ' Many clients leave at once while others come, so entries are added and removed on several
        ' threads together.
        Dim aryPeers As TcpClient() = Enumerable.Range(0, 1000).Select(Function(i) Connect()).ToArray
        Parallel.ForEach(aryPeers, Sub(objShortPeer) objShortPeer.Close())
        ' 2000 peers leave in total: the 1000 accepted ones plus 1000 that connect and close at
        ' once. Only the first peer stays open, so exactly one entry must remain.
        Parallel.For(0, 1000, Sub(i) Call New TcpClient("127.0.0.1", m_intPort).Close())
        For i As Integer = 1 To 2000
            m_objLog.Take("DisconnectClient")
        Next
        Assert.Equal(1, m_objServer.AcceptedClients.Count)
    End Sub

    <Fact>
    Public Sub MessagesFromClientAreTextInCodePage932OrBytes()
        m_objServer.Server_StartListen(m_intPort)
        Dim objPeer As TcpClient = Connect()
        CloseOnFin(objPeer)
        ' Code page 932 is Shift_JIS; without BinaryMode the server is expected to decode received
        ' bytes with it.
        Dim aryText As Byte() = Text.Encoding.GetEncoding(932).GetBytes("こんにちは、世界")
        objPeer.GetStream.Write(aryText, 0, aryText.Length)
        Assert.Equal("こんにちは、世界", m_objLog.Take("MessageFromClient"))
        m_objServer.BinaryMode = True
        objPeer.GetStream.Write(aryText, 0, aryText.Length)
        Assert.Equal(aryText, CType(m_objLog.Take("MessageFromClient"), Byte()))
    End Sub

    <Fact>
    Public Sub SendMessageToClientReachesAKnownEndPointOnly()
        m_objServer.Server_StartListen(m_intPort)
        Dim objPeer As TcpClient = Connect()
        Dim PeerEP As IPEndPoint = objPeer.Client.LocalEndPoint
        Dim tskReceived As Task(Of Byte()) = CloseOnFin(objPeer)
        Assert.True(m_objServer.Server_SendMessageToClient("テスト", PeerEP))
        Assert.True(m_objServer.Server_SendMessageToClient(New Byte() {0, &HFF}, PeerEP))
        ' An end point with no accepted connection gives False.
        Assert.False(m_objServer.Server_SendMessageToClient("x", New IPEndPoint(IPAddress.Loopback, 1)))
        ' The server's FIN ends the CopyTo in CloseOnFin. Result then holds everything the peer
        ' got: six bytes for the text, then 0 and FF, with nothing between them.
        m_objServer.Server_DisconnectClient(PeerEP)
        Assert.Equal(New Byte() {&H83, &H65, &H83, &H58, &H83, &H67, 0, &HFF}, tskReceived.Result)
    End Sub

    <Fact>
    Public Sub DisconnectClientSendsFinAndDropsTheEntry()
        m_objServer.Server_StartListen(m_intPort)
        Dim objPeer As TcpClient = Connect()
        Dim PeerEP As IPEndPoint = objPeer.Client.LocalEndPoint
        Dim tskReceived As Task(Of Byte()) = CloseOnFin(objPeer)
        m_objServer.Server_DisconnectClient(PeerEP)
        Assert.Equal(PeerEP, m_objLog.Take("DisconnectClient"))
        Assert.False(m_objServer.AcceptedClients.ContainsKey(PeerEP))
        ' The peer got nothing before the FIN.
        Assert.Empty(tskReceived.Result)
    End Sub

    <Fact>
    Public Sub AClientThatKeepsItsSocketOpenGetsNoFinResponseFromClient()
        ' Using holds the peer open, so it never answers the server's FIN. The short CloseTimeOut
        ' bounds the wait before NoFinResponseFromClient, and DisconnectClient still follows.
        m_objServer.CloseTimeOut = 200
        m_objServer.Server_StartListen(m_intPort)
        Using objPeer As TcpClient = Connect()
            Dim PeerEP As IPEndPoint = objPeer.Client.LocalEndPoint
            m_objServer.Server_DisconnectClient(PeerEP)
            Assert.Equal(PeerEP, m_objLog.Take("NoFinResponseFromClient"))
            Assert.Equal(PeerEP, m_objLog.Take("DisconnectClient"))
        End Using
    End Sub

    <Fact>
    Public Sub StopListenDisconnectsEveryClientThenStops()
        m_objServer.Server_StartListen(m_intPort)
        CloseOnFin(Connect())
        CloseOnFin(Connect())
        m_objServer.Server_StopListen()
        m_objLog.Take("DisconnectClient")
        m_objLog.Take("DisconnectClient")
        ' Take passes over other events. Taking StopListen after both DisconnectClient events
        ' therefore shows that the listener stopped only after both peers were dropped.
        Assert.Equal(New IPEndPoint(IPAddress.Any, m_intPort), m_objLog.Take("StopListen"))
        Assert.False(m_objServer.IsConnectToClient)
    End Sub

End Class
