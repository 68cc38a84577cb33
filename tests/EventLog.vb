Imports System.Collections.Concurrent

''' <summary>
''' Records the events that a clsTCP raises on its own threads, in order, so a test can wait for them.
''' </summary>
Public Class EventLog

    Private m_colEvents As New BlockingCollection(Of Object())

    Public Sub New(ByVal objTCP As clsTCP)
        AddHandler objTCP.StartListen, Sub(LocalEP) m_colEvents.Add({"StartListen", LocalEP})
        AddHandler objTCP.StopListen, Sub(LocalEP) m_colEvents.Add({"StopListen", LocalEP})
        AddHandler objTCP.Accepted, Sub(RemoteClient) m_colEvents.Add({"Accepted", RemoteClient})
        AddHandler objTCP.MessageFromClient, Sub(message, RemoteEP) m_colEvents.Add({"MessageFromClient", message})
        AddHandler objTCP.DisconnectClient, Sub(RemoteEP) m_colEvents.Add({"DisconnectClient", RemoteEP})
        AddHandler objTCP.NoFinResponseFromClient, Sub(RemoteEP) m_colEvents.Add({"NoFinResponseFromClient", RemoteEP})
        AddHandler objTCP.ConnectToServer, Sub(LocalClient) m_colEvents.Add({"ConnectToServer", LocalClient})
        AddHandler objTCP.MessageFromServer, Sub(message, RemoteEP) m_colEvents.Add({"MessageFromServer", message})
        AddHandler objTCP.DisconnectFromServer, Sub(RemoteEP) m_colEvents.Add({"DisconnectFromServer", RemoteEP})
        AddHandler objTCP.NoFinResponseFromServer, Sub(RemoteEP) m_colEvents.Add({"NoFinResponseFromServer", RemoteEP})
    End Sub

    ''' <summary>
    ''' Waits up to ten seconds for the next event called Name, passing over others, and returns its
    ''' first argument.
    ''' </summary>
    Public Function Take(ByVal Name As String) As Object
        Dim aryEvent As Object() = Nothing
        Do
            Assert.True(m_colEvents.TryTake(aryEvent, 10000), Name & " was not raised")
        Loop Until aryEvent(0) = Name
        Return aryEvent(1)
    End Function

    Public Shared Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        FreePort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
    End Function

    ''' <summary>
    ''' Reads what a plain peer receives until the other side's FIN, then closes it as a peer would.
    ''' </summary>
    Public Shared Function CloseOnFin(ByVal objPeer As TcpClient) As Task(Of Byte())
        Return Task.Run(Function()
                            Dim ms As New IO.MemoryStream
                            objPeer.GetStream.CopyTo(ms)
                            objPeer.Close()
                            Return ms.ToArray
                        End Function)
    End Function

End Class
