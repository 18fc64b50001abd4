' Stand-in for the outside sniffer library (MJsniffer headers), written for this project.
' Parses IPv4, TCP and UDP headers from a packet as read from a raw IPv4 socket.

Namespace MJsniffer

    Public Class IPHeader
        Friend ReadOnly HeaderLength As Integer
        Friend ReadOnly Protocol As Byte

        Private Sub New(ByVal headerLength As Integer, ByVal protocol As Byte)
            Me.HeaderLength = headerLength
            Me.Protocol = protocol
        End Sub

        ''' <summary>Nothing when the bytes are not a whole IPv4 header.</summary>
        Friend Shared Function Parse(ByVal b As Byte(), ByVal count As Integer) As IPHeader
            If count < 20 OrElse (b(0) >> 4) <> 4 Then Return Nothing
            Dim ihl As Integer = (b(0) And &HF) * 4
            If ihl < 20 OrElse ihl > count Then Return Nothing
            Return New IPHeader(ihl, b(9))
        End Function
    End Class

    Public Class TCPHeader
        Private ReadOnly seq, ack, flagText, sum As String

        Private Sub New(ByVal seq As String, ByVal ack As String, ByVal flagText As String, ByVal sum As String)
            Me.seq = seq
            Me.ack = ack
            Me.flagText = flagText
            Me.sum = sum
        End Sub

        ''' <summary>Decimal text of the sequence number.</summary>
        Public ReadOnly Property SequenceNumber As String
            Get
                Return seq
            End Get
        End Property

        ''' <summary>Decimal text of the acknowledgement number.</summary>
        Public ReadOnly Property AcknowledgementNumber As String
            Get
                Return ack
            End Get
        End Property

        ''' <summary>Flags byte and the names of the flags set, e.g. "0x12 (SYN, ACK)".</summary>
        Public ReadOnly Property Flags As String
            Get
                Return flagText
            End Get
        End Property

        ''' <summary>Checksum as hexadecimal text, e.g. "0x1A2B".</summary>
        Public ReadOnly Property Checksum As String
            Get
                Return sum
            End Get
        End Property

        Private Shared ReadOnly Names As String() = {"FIN", "SYN", "RST", "PSH", "ACK", "URG"}

        Friend Shared Function Parse(ByVal b As Byte(), ByVal start As Integer, ByVal count As Integer) As TCPHeader
            If count - start < 20 Then Return Nothing
            Dim f As Byte = b(start + 13)
            Dim present As New List(Of String)
            For i As Integer = 0 To Names.Length - 1
                If (f And (1 << i)) <> 0 Then present.Add(Names(i))
            Next
            Dim flagText As String = "0x" & f.ToString("X2") & " (" & String.Join(", ", present) & ")"
            Dim sum As Integer = (CInt(b(start + 16)) << 8) Or b(start + 17)
            Return New TCPHeader(ReadUInt32(b, start + 4).ToString(), ReadUInt32(b, start + 8).ToString(),
                                 flagText, "0x" & sum.ToString("X4"))
        End Function

        Private Shared Function ReadUInt32(ByVal b As Byte(), ByVal i As Integer) As UInteger
            Return (CUInt(b(i)) << 24) Or (CUInt(b(i + 1)) << 16) Or (CUInt(b(i + 2)) << 8) Or CUInt(b(i + 3))
        End Function
    End Class

    Public Class UDPHeader
        Private Sub New()
        End Sub

        Friend Shared Function Parse(ByVal b As Byte(), ByVal start As Integer, ByVal count As Integer) As UDPHeader
            If count - start < 8 Then Return Nothing
            Return New UDPHeader()
        End Function
    End Class

End Namespace
