' Stand-in for the outside sniffer library (BSWSniffer.Activate), written for this project.
' Start opens raw IPv4 sockets for TCP and UDP and a background thread reads them; each packet
' is parsed into MJsniffer headers and raised as TCPEvent or UDPEvent (on that thread).
' Raw sockets need root (Linux) or administrator rights.

Namespace BSWSniffer

    Public Class Activate

        Public Event TCPEvent(ByVal sender As Object, ByVal ip As Object, ByVal tcp As Object)
        Public Event UDPEvent(ByVal sender As Object, ByVal ip As Object, ByVal udp As Object)

        Private ReadOnly gate As New Object
        Private sockets As New List(Of Socket)
        Private reader As Thread
        Private running As Boolean

        ''' <summary>Starts capturing on ip ("" means every address). A running capture is stopped first.</summary>
        Public Sub Start(ByVal ip As String)
            [Stop]()
            SyncLock gate
                Dim address As IPAddress = If(String.IsNullOrEmpty(ip), IPAddress.Any, IPAddress.Parse(ip))
                Try
                    For Each protocol As ProtocolType In {ProtocolType.Tcp, ProtocolType.Udp}
                        Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Raw, protocol)
                        sockets.Add(sock)
                        sock.Bind(New IPEndPoint(address, 0))
                    Next
                Catch
                    CloseSockets()
                    Throw
                End Try
                running = True
                reader = New Thread(AddressOf ReadLoop)
                reader.IsBackground = True
                reader.Name = "BSWSniffer"
                reader.Start(sockets.ToArray())
            End SyncLock
        End Sub

        ''' <summary>Stops capturing; does nothing when no capture runs.</summary>
        Public Sub [Stop]()
            Dim t As Thread
            SyncLock gate
                running = False
                t = reader
                reader = Nothing
            End SyncLock
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(2000)
            SyncLock gate
                CloseSockets()
            End SyncLock
        End Sub

        Private Sub CloseSockets()
            For Each sock As Socket In sockets
                Try
                    sock.Close()
                Catch
                End Try
            Next
            sockets = New List(Of Socket)
        End Sub

        Private Sub ReadLoop(ByVal state As Object)
            Dim socks As Socket() = DirectCast(state, Socket())
            Dim buffer(65535) As Byte
            While running
                Dim ready As New List(Of Socket)(socks)
                Try
                    Socket.Select(ready, Nothing, Nothing, 200000)
                Catch
                    Exit While
                End Try
                For Each sock As Socket In ready
                    If Not running Then Exit While
                    Dim count As Integer
                    Try
                        count = sock.Receive(buffer)
                    Catch
                        Continue For
                    End Try
                    Try
                        Dispatch(buffer, count)
                    Catch
                        ' A malformed packet or a failing handler must not end the capture.
                    End Try
                Next
            End While
        End Sub

        Private Sub Dispatch(ByVal buffer As Byte(), ByVal count As Integer)
            Dim ip As MJsniffer.IPHeader = MJsniffer.IPHeader.Parse(buffer, count)
            If ip Is Nothing Then Return
            Select Case ip.Protocol
                Case 6
                    Dim tcp As MJsniffer.TCPHeader = MJsniffer.TCPHeader.Parse(buffer, ip.HeaderLength, count)
                    If tcp IsNot Nothing Then RaiseEvent TCPEvent(Me, ip, tcp)
                Case 17
                    Dim udp As MJsniffer.UDPHeader = MJsniffer.UDPHeader.Parse(buffer, ip.HeaderLength, count)
                    If udp IsNot Nothing Then RaiseEvent UDPEvent(Me, ip, udp)
            End Select
        End Sub

    End Class

End Namespace
