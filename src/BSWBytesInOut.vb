''' <summary>
''' Measures traffic over a span by summing the IPv4 received and sent counters of every interface,
''' once at iniciar and again at detener. The getters return the end total minus the start total, so
''' both calls must come first; otherwise the results are built from fields still at zero.
''' </summary>
Public Class BSWBytesInOut
    ''' <summary>
    ''' Bytes received and sent by the network interfaces between iniciar and detener.
    ''' </summary>
    Private inicioIn, inicioOut, finIn, finOut As Long

    Private Sub Totales(ByRef bytesIn As Long, ByRef bytesOut As Long)
        bytesIn = 0
        bytesOut = 0
        For Each n As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            ' An interface whose statistics throw adds nothing, so the totals cover only the
            ' interfaces that answer.
            Try
                bytesIn += n.GetIPv4Statistics.BytesReceived
                bytesOut += n.GetIPv4Statistics.BytesSent
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub iniciar()
        Totales(inicioIn, inicioOut)
    End Sub

    Public Sub detener()
        Totales(finIn, finOut)
    End Sub

    Public Function obtenerBytesIn() As Long
        Return finIn - inicioIn
    End Function

    Public Function obtenerBytesOut() As Long
        Return finOut - inicioOut
    End Function
End Class
