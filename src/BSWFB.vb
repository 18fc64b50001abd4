' Holds shared settings as public fields: sender and receiver mail addresses, passwords and user
' names, a timeout kept as text, element ids and two flags that start as True.
Imports System.Diagnostics

Module BSWFB

    Public watch As Stopwatch

    Public MailSend As String = "sender@mail.example"
    Public PassSend As String = "<PASSWORD>"
    Public MailRecieve As String = "receiver@mail.example"
    Public PassRecieve As String = "<PASSWORD>"
    Public UserNameReceive As String = "Receiver User"
    Public UserNameSend As String = "Sender User"
    ''' <summary>
    ''' The timeout is held as the text "30000", so callers must convert it before using it as a
    ''' number.
    ''' </summary>
    Public TimeOutFB As String = "30000"
    Public TimeDelayResult As String = ""
    Public IdUser As String = ""
    Public IdPass As String = ""
    Public IdButton As String = ""
    Public flagFB As Boolean = True
    Public flagTimeOut As Boolean = True

    Dim TotalProbe As Integer = 0
    Dim CountProbe As Integer = 0

    Public Sub Start()

    End Sub

End Module
