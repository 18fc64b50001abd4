''' <summary>
''' Counts captured TCP and UDP packets and spots repeated TCP sequence and acknowledgement numbers
''' and resets. Register attaches TCP and UDP to the capture object's events, so it must run before
''' any packets are counted. StartSniffer and ResetSniffer restart capture on the local DHCP IPv4
''' address that GetIP finds. The public counters and the two history lists are module-wide state
''' that TCP updates and that StartSniffer and ResetCounters clear.
''' </summary>
Module Sniffer
    ''' <summary>
    ''' Recent SYN sequence numbers, kept in arrival order so the oldest can be dropped first.
    ''' </summary>
    Private seq As New System.Collections.Specialized.StringCollection
    ''' <summary>
    ''' Recent checksum-plus-acknowledgement keys, in arrival order like seq.
    ''' </summary>
    Private ack As New System.Collections.Specialized.StringCollection

    Public seqdup As UInt32 = 0
    Public ackdup As UInt32 = 0
    Public tcpcount As UInt64 = 0
    Public udpcount As UInt64 = 0
    Public rst As UInt64 = 0
    Public rstack As UInt64 = 0

    Private capture As New BSWSniffer.Activate

    Private Function GetIP()
        Dim ipfound As String = ""
        Dim adapters() As System.Net.NetworkInformation.NetworkInterface
        adapters = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim adapter As System.Net.NetworkInformation.NetworkInterface
        ' If several adapters or addresses match, the last one found wins. With no match the
        ' result stays empty.
        For Each adapter In adapters
            If adapter.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up And adapter.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback Then
                Dim addr As System.Net.NetworkInformation.UnicastIPAddressInformation
                For Each addr In adapter.GetIPProperties().UnicastAddresses
                    ' Mono does not implement PrefixOrigin: there no address counts as DHCP's.
                    Try
                        If addr.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork AndAlso addr.PrefixOrigin = System.Net.NetworkInformation.PrefixOrigin.Dhcp Then
                            ipfound = addr.Address.ToString()
                        End If
                    Catch ex As NotImplementedException
                    End Try
                Next
            End If
        Next

        ' Also shows the chosen address in the form's field, even when it is empty.
        BSW.TheIP.Text = ipfound
        Return ipfound
    End Function

    Public Sub Register()
        AddHandler capture.TCPEvent, AddressOf TCP
        AddHandler capture.UDPEvent, AddressOf UDP
    End Sub

    Public Sub StartSniffer()
        ' Stop errors are ignored, so starting works whether or not a capture is already running.
        Try
            capture.Stop()
        Catch ex As Exception
        End Try
        Try
            capture.Start(GetIP())
        Catch ex As Exception
            BSWError.WriteError("Sniffer Start", ex.Message)
            ' One retry after a logged failure. If it fails too, capture stays stopped.
            Try
                capture.Start(GetIP())
            Catch ex2 As Exception
                BSWError.WriteError("Sniffer Start", ex2.Message)
            End Try
        End Try
        ' Counters are cleared even when both start attempts failed.
        seqdup = 0
        ackdup = 0
        rst = 0
        rstack = 0
        seq.Clear()
        ack.Clear()
        tcpcount = 0
        udpcount = 0
    End Sub

    ''' <summary>
    ''' Same restart as StartSniffer, but the counters and histories are kept, and the first failure
    ''' is not logged.
    ''' </summary>
    Public Sub ResetSniffer()
        Try
            capture.Stop()
        Catch ex As Exception
        End Try
        Try
            capture.Start(GetIP())
        Catch ex As Exception
            Try
                capture.Start(GetIP())
            Catch ex2 As Exception
                BSWError.WriteError("Sniffer Reset", ex2.Message)
            End Try
        End Try
    End Sub

    Public Sub ResetCounters()
        seqdup = 0
        ackdup = 0
        rst = 0
        rstack = 0
        seq.Clear()
        ack.Clear()
        tcpcount = 0
        udpcount = 0
    End Sub


    Public Sub StopSniffer()
        Try
            capture.Stop()
        Catch ex As Exception
            BSWError.WriteError("Sniffer Stop", ex.Message)
        End Try
    End Sub

    Private Sub TCP(ByVal sender As Object, ByVal ip As Object, ByVal tcp As Object)
        Try
            ' Counted before the casts, so a packet whose cast fails is still counted.
            tcpcount += 1
            Dim ipheader As MJsniffer.IPHeader = DirectCast(ip, MJsniffer.IPHeader)
            Dim tcpheader As MJsniffer.TCPHeader = DirectCast(tcp, MJsniffer.TCPHeader)

            ' Flags is tested as text, so any flag string containing "SYN" matches.
            If tcpheader.SequenceNumber <> "" And tcpheader.Flags.Contains("SYN") Then
                ' The check runs before the add, so the list holds at most 501 entries: at 501 the
                ' oldest goes, leaving 500, and a new number brings it back to 501.
                If seq.Count > 500 Then
                    seq.RemoveAt(0)
                End If
                If seq.Contains(tcpheader.SequenceNumber) Then
                    seqdup += 1
                Else
                    seq.Add(tcpheader.SequenceNumber)
                End If
            End If
            If tcpheader.AcknowledgementNumber <> "" And tcpheader.Flags.Contains("ACK") Then
                If ack.Count > 500 Then
                    ack.RemoveAt(0)
                End If
                ' The key joins checksum and acknowledgement number. Only a packet matching both
                ' counts as a duplicate.
                If ack.Contains(tcpheader.Checksum & " " & tcpheader.AcknowledgementNumber) Then
                    ackdup += 1
                Else
                    ack.Add(tcpheader.Checksum & " " & tcpheader.AcknowledgementNumber)
                End If
            End If
            ' Every RST packet raises rst, so rst is never below rstack.
            If tcpheader.Flags.Contains("RST") And tcpheader.Flags.Contains("ACK") Then
                rstack += 1
            End If
            If tcpheader.Flags.Contains("RST") Then
                rst += 1
            End If
        Catch ex As Exception
            BSWError.WriteError("TCP", ex.Message)
        End Try
    End Sub

    Private Sub UDP(ByVal sender As Object, ByVal ip As Object, ByVal udp As Object)
        Try
            ' Only counts UDP packets. The casts just check the argument types, and a failure is
            ' logged.
            udpcount += 1
            Dim ipheader As MJsniffer.IPHeader = DirectCast(ip, MJsniffer.IPHeader)
            Dim udpheader As MJsniffer.UDPHeader = DirectCast(udp, MJsniffer.UDPHeader)
        Catch ex As Exception
            BSWError.WriteError("Sniffer UDP", ex.Message)
        End Try
    End Sub

End Module
