' Holds one test result in public fields and turns it into semicolon-separated text. Callers fill
' the fields they have and call Write. Write resets output to the test name and builds output2 in
' a fixed order: host, test name, id, cycle data, test fields, calendar fields, ping figures and
' the modem signal fields. WriteValue and Calculate then extend output with per-slot statistics
' kept in an INI file whose name is derived from Serial.Length. WriteToLog appends a separate line
' to a per-host log file.
Imports System
Imports System.IO
Imports System.Data
Imports System.Math
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.VisualBasic

Public Class BSWCSNMP
    ' ************************************
    ' PING
    ' ************************************
    Public PingMax As String
    Public PingMin As String
    Public PingAvg As String
    Public PingJitter As String
    Public PingSent As String
    Public PingRecv As String
    ' ************************************
    ' VARIABLES FOR TEST
    ' ************************************
    Public MaxDown As Long
    Public MaxUp As Long
    Public AvgDown As Long
    Public AvgUp As Long
    Public DNS As Integer
    Public TimeOut As Integer
    Public URL As String
    Public Description As String
    Public VideoDrop As Integer
    Public TimeToLoadPage As Integer
    Public TimeToLoadFirstPage As Integer
    Public Status As String
    Public HTMLSize As Integer
    Public IP As String
    Public ErrorDescription As String
    Public Ping As String
    Public VideoWatched As String
    Public VideoLength As String
    Public DNSTimeOut As Integer
    Public VideoRating As String
    Public VideoViews As String
    ' ************************************
    ' PRIVATE VARIABLES 
    ' ************************************
    Private output As String 'save
    ''' <summary>
    ''' output2 holds the full record built by Write; output is the shorter line that WriteValue and
    ''' Calculate append to.
    ''' </summary>
    Private output2 As String 'snmp

    ''' <summary>
    ''' Filled by ReadDataCM with Convert's scaled strings; unset ones stay empty and give empty
    ''' fields.
    ''' </summary>
    Public DPower1 As String = ""
    Public DPower2 As String = ""
    Public DPower3 As String = ""
    Public DPower4 As String = ""
    Public DPower5 As String = ""
    Public DPower6 As String = ""
    Public DPower7 As String = ""
    Public DPower8 As String = ""
    Public DSNR1 As String = ""
    Public DSNR2 As String = ""
    Public DSNR3 As String = ""
    Public DSNR4 As String = ""
    Public DSNR5 As String = ""
    Public DSNR6 As String = ""
    Public DSNR7 As String = ""
    Public DSNR8 As String = ""
    Public UPower1 As String = ""
    Public UPower2 As String = ""
    Public UPower3 As String = ""
    Public UPower4 As String = ""
    Public CorrectedErrors1 As String = ""
    Public CorrectedErrors2 As String = ""
    Public CorrectedErrors3 As String = ""
    Public CorrectedErrors4 As String = ""
    Public CorrectedErrors5 As String = ""
    Public CorrectedErrors6 As String = ""
    Public CorrectedErrors7 As String = ""
    Public CorrectedErrors8 As String = ""
    Public UncorrectedErrors1 As String = ""
    Public UncorrectedErrors2 As String = ""
    Public UncorrectedErrors3 As String = ""
    Public UncorrectedErrors4 As String = ""
    Public UncorrectedErrors5 As String = ""
    Public UncorrectedErrors6 As String = ""
    Public UncorrectedErrors7 As String = ""
    Public UncorrectedErrors8 As String = ""

    ' ************************************
    ' LOG CSV VERSION 2
    ' ************************************
    Private Sub WriteToLog(ByVal OID As String, ByVal s As String)
        ' Appends one line per call to c:\pridenor\LOG\<host>_<OID>.txt. The trailing calendar fields
        ' use the same order as the block Write adds after the test fields.
        Try
            ' The writer opens in append mode and creates the file if missing; a missing folder or
            ' a write failure goes to WriteError instead of the caller.
            Dim Filename As String
            Filename = "c:\pridenor\LOG\" & System.Net.Dns.GetHostName & "_" & OID & ".txt"
            Dim sw As New StreamWriter(Filename, True)
            sw.WriteLine(System.Net.Dns.GetHostName & ";" _
                        & Now.ToString & ";" _
                        & s & ";" _
                        & CycleDateTime.ToShortTimeString & ";" _
                        & """" & CycleDateTime.DayOfWeek.ToString & """;" _
                        & CycleDateTime.ToShortDateString & ";" _
                        & CycleDateTime.DayOfYear.ToString & ";" _
                        & """" & BSW.Text & """;" _
                        & INI.GetString("MAIN", "SPEED", 0))
            sw.Close()
            sw = Nothing
        Catch ex As Exception
            WriteError("WriteToLog", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any statistics appended to output earlier are discarded here. Speeds are multiplied by 1000,
    ''' so MaxDown 12 is written as 12000. Unset string fields concatenate as empty text.
    ''' </summary>
    Public Sub Write(ByVal TestName As String, ByVal SNMPID As String)
        Try
            output = TestName 'copy to save
            output2 = System.Net.Dns.GetHostName & ";" & TestName 'copy to Save & SNMP
            ' In this single-line If the Else part holds both statements. A positive DNS sets
            ' DNSTimeOut to 0 and keeps DNS, while DNS of 0 or less sets DNSTimeOut to 1 and
            ' forces DNS to 0, so DNS -5 is written as 0 with DNSTimeOut 1.
            If DNS > 0 Then DNSTimeOut = 0 Else DNSTimeOut = 1 : DNS = 0

            ' Description, Status and ErrorDescription are quoted so a semicolon inside them does
            ' not split the field for a reader that honours quotes.
            output2 = output2 & ";" & SNMPID _
                        & ";" & CycleID.ToString _
                        & ";" & CycleDateTime.ToString _
                        & ";" & IP _
                        & ";" & (MaxDown * 1000).ToString _
                        & ";" & (MaxUp * 1000).ToString _
                        & ";" & (AvgDown * 1000).ToString _
                        & ";" & (AvgUp * 1000).ToString _
                        & ";" & DNS.ToString _
                        & ";" & TimeOut.ToString _
                        & ";" & Ping _
                        & ";" & URL _
                        & ";""" & Description & """" _
                        & ";" & VideoDrop.ToString _
                        & ";" & TimeToLoadPage.ToString _
                        & ";" & HTMLSize.ToString _
                        & ";""" & Status & """" _
                        & ";""" & ErrorDescription & """" _
                        & ";" & VideoWatched _
                        & ";" & VideoLength _
                        & ";" & DNSTimeOut.ToString _
                        & ";" & VideoRating _
                        & ";" & VideoViews _
                        & ";" & TimeToLoadFirstPage.ToString
            output2 = output2 _
                        & ";" & CycleDateTime.ToShortTimeString _
                        & ";""" & CycleDateTime.DayOfWeek.ToString & """" _
                        & ";" & CycleDateTime.ToShortDateString _
                        & ";" & CycleDateTime.DayOfYear.ToString _
                        & ";""" & BSW.Text & """" _
                        & ";" & INI.GetString("MAIN", "SPEED", 0)
            ' Ping figures use the order Max, Min, Avg, Recv, Sent, Jitter. The 36 modem fields
            ' that follow are eight downstream powers, eight SNRs and four upstream powers, then
            ' eight corrected and eight uncorrected error counts.
            output2 = output2 _
                        & ";" & PingMax _
                        & ";" & PingMin _
                        & ";" & PingAvg _
                        & ";" & PingRecv _
                        & ";" & PingSent _
                        & ";" & PingJitter

            'Modem DOWN POWER
            'Modem DOWN SNR
            'Modem UP POWER
            'Modem CORRECTED ERRORS
            'Modem UNCORRECTED ERRORS

            output2 = output2 _
                    & ";" & DPower1 & ";" & DPower2 & ";" & DPower3 & ";" & DPower4 & ";" & DPower5 & ";" & DPower6 & ";" & DPower7 & ";" & DPower8 _
                    & ";" & DSNR1 & ";" & DSNR2 & ";" & DSNR3 & ";" & DSNR4 & ";" & DSNR5 & ";" & DSNR6 & ";" & DSNR7 & ";" & DSNR8 _
                    & ";" & UPower1 & ";" & UPower2 & ";" & UPower3 & ";" & UPower4 _
                    & ";" & CorrectedErrors1 & ";" & CorrectedErrors2 & ";" & CorrectedErrors3 & ";" & CorrectedErrors4 & ";" & CorrectedErrors5 & ";" & CorrectedErrors6 & ";" & CorrectedErrors7 & ";" & CorrectedErrors8 _
                    & ";" & UncorrectedErrors1 & ";" & UncorrectedErrors2 & ";" & UncorrectedErrors3 & ";" & UncorrectedErrors4 & ";" & UncorrectedErrors5 & ";" & UncorrectedErrors6 & ";" & UncorrectedErrors7 & ";" & UncorrectedErrors8

        Catch ex As Exception
            WriteError("WriteLog", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the slot values stored under IniKey, writes SUM, ZERO, ONE and AVG back under the same
    ''' key, and appends the same four figures to output, each after sep. The interval is 60 over
    ''' half of Serial.Length, rounded: a length of 6 gives 20 and the file c:\pridenor\20MIN.ini.
    ''' </summary>
    Public Sub Calculate(ByVal IniKey As String, ByVal sep As String)
        Try
            Dim dayMin(20) As Integer
            Dim VOK As Integer = 0
            Dim VNOK As Integer = 0
            Dim vOKper As Integer = 0
            Dim vNOKper As Integer = 0
            Dim Sum As Integer = 0
            ' dayMin is widened to hold slots 0 to interval.
            Dim interval As Integer = Round(60 / (Serial.Length / 2))
            ReDim dayMin(interval)
            Dim INIPATH As String = "c:\pridenor\" & interval.ToString & "MIN.ini"
            ' Slots V0 to V{interval} are read. A missing key returns -1 and counts nowhere, while
            ' a read that throws leaves the slot at 0 from ReDim and counts as OK. A value of 1
            ' counts as NOK, 0 counts as OK, and every positive value adds to Sum.
            For i As Integer = 0 To interval
                Try : dayMin(i) = INI.GetIntegerFrom(INIPATH, IniKey, "V" & i.ToString, -1) : Catch ex As Exception : End Try
                If dayMin(i) = 1 Then VNOK = VNOK + 1
                If dayMin(i) = 0 Then VOK = VOK + 1
                If dayMin(i) > 0 Then Sum = Sum + dayMin(i)
            Next
            ' Percentages are set only when exactly interval slots hold 0 or 1; otherwise both are
            ' 0. With interval 20, 15 zeros and 5 ones give ZERO 75 and ONE 25.
            If VOK + VNOK = interval Then
                vOKper = Round(VOK / (VOK + VNOK) * 100)
                vNOKper = Round(VNOK / (VOK + VNOK) * 100)
            Else
                vOKper = 0
                vNOKper = 0
            End If

            INI.WriteIntegerTo(INIPATH, IniKey, "SUM", Sum)
            INI.WriteIntegerTo(INIPATH, IniKey, "ZERO", vOKper)
            INI.WriteIntegerTo(INIPATH, IniKey, "ONE", vNOKper)
            ' The INI gets the rounded average, while output gets the raw quotient: Sum 5 over
            ' interval 20 stores AVG 0 but appends 0.25, formatted by the current culture.
            INI.WriteIntegerTo(INIPATH, IniKey, "AVG", Round(Sum / interval))

            output = output & sep & Sum.ToString
            output = output & sep & vOKper.ToString
            output = output & sep & vNOKper.ToString
            output = output & sep & (Sum / interval).ToString
        Catch ex As Exception
            WriteError("Calculate", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stores Value in the slot for the current cycle minute, then appends the key and Calculate's
    ''' four figures to output. The slot is the minute integer-divided by half of Serial.Length,
    ''' rounded. With length 6, minute 47 goes to V15, so minutes 0 to 59 fill V0 to V19.
    ''' </summary>
    Private Sub WriteValue(ByVal iniKey As String, ByVal Value As Integer, ByVal sep As String)
        Try
            Dim interval As Integer = Round(60 / (Serial.Length / 2))
            Dim INIPATH As String = "c:\pridenor\" & interval.ToString & "MIN.ini"
            ' The & operator binds after \, so the key is "V" followed by the slot number.
            INI.WriteIntegerTo(INIPATH, iniKey, ("V" & CycleDateTime.Minute \ Round(Serial.Length / 2)), Value)
            output = output & sep & iniKey
            Calculate(iniKey, sep)
        Catch ex As Exception
            WriteError("WriteValue", ex.Message)
        End Try
    End Sub

End Class
