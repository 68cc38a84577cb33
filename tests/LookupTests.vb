''' <summary>
''' Jobs 11 to 13: the shared look-ups of this host and the hex-text parser.
''' </summary>
Public Class LookupTests

    <Fact>
    Public Sub TextToBinaryReadsHexTokensAsItsCommentSays()
        Dim objTCP As New clsTCP
        ' Commas and spaces both separate tokens, and hex digits may be either case: "0A", "ff"
        ' and "1" give 10, 255 and 1.
        Assert.Equal(New Byte() {&HA, &HFF, &H1}, objTCP.TextToBinary("0A,ff 1"))
        ' An empty token, a non-hex token and a value above FF are all expected to be skipped.
        Assert.Equal(New Byte() {&HA}, objTCP.TextToBinary("0A,,zz,100"))
        ' Text with no tokens gives Nothing, not an empty array.
        Assert.Null(objTCP.TextToBinary("   "))
    End Sub

    <Fact>
    Public Sub GetMyIPGivesAnIPv4AddressOrNothing()
        Dim strIP As String = clsTCP.GetMyIP()
        Dim objIP As IPAddress = Nothing
        ' An empty string is an accepted answer.
        Assert.True(strIP = "" OrElse (IPAddress.TryParse(strIP, objIP) AndAlso objIP.AddressFamily = AddressFamily.InterNetwork), strIP)
    End Sub

    <Fact>
    Public Sub ConnectionLookUpsSeeALoopbackListenerAndConnection()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim ListenEP As IPEndPoint = objListener.LocalEndpoint
        Using objClient As New TcpClient("127.0.0.1", ListenEP.Port), objAccepted As TcpClient = objListener.AcceptTcpClient()
            Dim ClientEP As IPEndPoint = objClient.Client.LocalEndPoint
            Assert.Equal(TcpState.Established, clsTCP.CheckPort(ClientEP, ListenEP))
            ' A pair of end points that no connection has gives Unknown.
            Assert.Equal(TcpState.Unknown, clsTCP.CheckPort(ListenEP, New IPEndPoint(IPAddress.Loopback, ClientEP.Port + 1)))
            Assert.Equal(TcpState.Listen, clsTCP.ChekListener(ListenEP))
            ' The listener is bound to loopback, so asking with the Any address finds nothing.
            Assert.Equal(TcpState.Unknown, clsTCP.ChekListener(New IPEndPoint(IPAddress.Any, ListenEP.Port)))
            Assert.Contains(clsTCP.GetAllPortInf(), Function(c) c.LocalEndPoint.Equals(ClientEP) AndAlso c.RemoteEndPoint.Equals(ListenEP))
        End Using
        objListener.Stop()
    End Sub

End Class
