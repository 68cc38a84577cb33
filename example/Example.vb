''' <summary>
''' One round trip through clsTCP on loopback, printing what the events bring: a server listens, a
''' client connects and sends text, the server answers with bytes made from hex text, the client
''' disconnects and the server stops listening. Usage: TcpTestTool.Example.exe [port]
''' </summary>
Module Example

    Private WithEvents m_objServer As New clsTCP
    Private WithEvents m_objClient As New clsTCP
    ''' <summary>
    ''' Set when the client has the server's answer, and again when the server has stopped.
    ''' </summary>
    Private m_areStep As New AutoResetEvent(False)

    Sub Main(ByVal args() As String)
        Dim intPort As Integer = If(args.Length > 0, CInt(args(0)), 50000)
        If Not m_objServer.Server_StartListen(intPort) Then
            Console.WriteLine("port " & intPort & " cannot be bound")
            Exit Sub
        End If
        m_objClient.BinaryMode = True
        If Not m_objClient.Client_Connect(New IPEndPoint(IPAddress.Loopback, intPort)) Then
            Console.WriteLine("connect refused")
            Exit Sub
        End If
        m_objClient.Clinet_SendMessageToServer("Hello, server")
        m_areStep.WaitOne(10000)
        m_objClient.Client_Disconnect()
        m_objServer.Server_StopListen()
        m_areStep.WaitOne(10000)
    End Sub

    Private Sub m_objServer_StartListen(ByVal LocalEP As IPEndPoint) Handles m_objServer.StartListen
        Console.WriteLine("server: listening on " & LocalEP.ToString)
    End Sub

    Private Sub m_objServer_Accepted(ByVal RemoteClient As TcpClient) Handles m_objServer.Accepted
        Console.WriteLine("server: accepted " & RemoteClient.Client.RemoteEndPoint.ToString)
    End Sub

    Private Sub m_objServer_MessageFromClient(ByVal message As Object, ByVal RemoteEP As IPEndPoint) Handles m_objServer.MessageFromClient
        Console.WriteLine("server: got """ & message & """, answers ""48,69,21""")
        m_objServer.Server_SendMessageToClient(m_objServer.TextToBinary("48,69,21"), RemoteEP)
    End Sub

    Private Sub m_objServer_DisconnectClient(ByVal RemoteEP As IPEndPoint) Handles m_objServer.DisconnectClient
        Console.WriteLine("server: " & RemoteEP.ToString & " disconnected")
    End Sub

    Private Sub m_objServer_StopListen(ByVal LocalEP As IPEndPoint) Handles m_objServer.StopListen
        Console.WriteLine("server: stopped listening on " & LocalEP.ToString)
        m_areStep.Set()
    End Sub

    Private Sub m_objClient_ConnectToServer(ByVal LocalClient As TcpClient) Handles m_objClient.ConnectToServer
        Console.WriteLine("client: connected from " & LocalClient.Client.LocalEndPoint.ToString)
    End Sub

    Private Sub m_objClient_MessageFromServer(ByVal message As Object, ByVal RemoteEP As IPEndPoint) Handles m_objClient.MessageFromServer
        Console.WriteLine("client: got bytes " & BitConverter.ToString(message))
        m_areStep.Set()
    End Sub

    Private Sub m_objClient_DisconnectFromServer(ByVal RemoteEP As IPEndPoint) Handles m_objClient.DisconnectFromServer
        Console.WriteLine("client: disconnected from " & RemoteEP.ToString)
    End Sub

End Module
