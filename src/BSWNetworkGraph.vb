' Draws a rolling network throughput chart on a ZedGraph control and, for one test id, publishes
' averaged rates. InitGraph sets up the axes and styling once. UpdateNetworkGraph is called on
' each timer tick: it sums the cumulative IPv4 byte counters of active Ethernet and Wi-Fi
' interfaces, turns the change since the previous tick into rates, and pushes them into a 201-slot
' history held in BSWVars. The stopwatch SW, the previous counter totals and the history arrays
' persist between calls, so each tick builds on the one before it, and the first call only starts
' SW.
Imports System.Net.NetworkInformation

Module BSWNetworkGraph

    ''' <summary>
    ''' The X axis is fixed at 0 to 200 to match the 201 history slots that UpdateNetworkGraph
    ''' plots. The Text axis type makes each point take the label at its own index in TextLabels
    ''' rather than a numeric tick. Any exception is logged under "InitGraph", and the control keeps
    ''' whatever settings were applied before the failure.
    ''' </summary>
    Public Sub InitGraph(ByRef XControl As ZedGraph.ZedGraphControl, ByVal t As String, ByVal p As ZedGraph.LegendPos)

        Try
            XControl.Enabled = True
            XControl.GraphPane.Chart.Border.Color = Color.Black
            XControl.GraphPane.Border.Color = Color.White
            XControl.GraphPane.YAxis.MajorGrid.IsVisible = True
            XControl.GraphPane.YAxis.Title.Text = t
            XControl.GraphPane.YAxis.Title.FontSpec.Size = 9
            XControl.GraphPane.YAxis.Scale.Min = 0
            XControl.GraphPane.YAxis.Scale.FontSpec.Size = 8
            XControl.GraphPane.XAxis.Scale.Min = 0
            XControl.GraphPane.XAxis.Scale.Max = 200
            XControl.GraphPane.XAxis.IsVisible = True
            XControl.GraphPane.XAxis.Title.Text = ""
            XControl.GraphPane.XAxis.Type = ZedGraph.AxisType.Text
            XControl.GraphPane.XAxis.Scale.FontSpec.Size = 7
            XControl.GraphPane.Title.IsVisible = False
            XControl.IsShowContextMenu = False
            XControl.IsShowPointValues = True
            XControl.GraphPane.Legend.FontSpec.Size = 7
            XControl.GraphPane.Legend.Border.IsVisible = False
            ' The chart background is a gradient from white to pale yellow at 90 degrees, so it
            ' runs vertically.
            XControl.GraphPane.Chart.Fill = New ZedGraph.Fill(Color.White, Color.FromArgb(255, 255, 150), 90.0!)
            XControl.GraphPane.IsFontsScaled = False
            XControl.GraphPane.Legend.Position = p
            ' AxisChange recalculates the scales so the next draw uses the settings above.
            XControl.AxisChange()


        Catch ex As Exception
            BSWError.WriteError("InitGraph", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Tag is "RUN" while a tick executes and is set back to empty at the normal end, so the caller
    ''' can see that a tick is in progress. Errors are logged under "Network_Tick".
    ''' </summary>
    Public Sub UpdateNetworkGraph(ByVal Network As System.Windows.Forms.Timer)

        Try

            Network.Tag = "RUN"

            ' On the first call SW is not running, so only the else branch runs and it starts SW
            ' without measuring anything. Later calls measure the time since the previous call.
            If SW.IsRunning Then

                Dim interfaces = NetworkInterface.GetAllNetworkInterfaces
                Dim d = Now
                Dim seconds = SW.Elapsed.TotalSeconds

                ' SW is reset and restarted right after Elapsed is read, so the next tick's
                ' interval begins here.
                SW.Reset()
                SW.Start()

                Dim netInt As NetworkInterface

                Dim dBytesReceived As Double
                Dim dBytesSent As Double

                For Each netInt In interfaces

                    ' Only interfaces that are up, of Ethernet, Gigabit Ethernet or Wi-Fi type,
                    ' and holding at least one unicast address add their counters to the totals.
                    If netInt.OperationalStatus = OperationalStatus.Up And (netInt.NetworkInterfaceType = NetworkInterfaceType.Ethernet Or netInt.NetworkInterfaceType = NetworkInterfaceType.GigabitEthernet Or netInt.NetworkInterfaceType = NetworkInterfaceType.Wireless80211) And netInt.GetIPProperties.UnicastAddresses.Count Then

                        dBytesReceived += netInt.GetIPv4Statistics.BytesReceived
                        dBytesSent += netInt.GetIPv4Statistics.BytesSent

                    End If

                Next

                ' This is the change since the previous tick. It is clamped at zero below, so a
                ' drop in the summed counters gives a rate of zero rather than a negative one.
                Dim dwBytesIn As Double = (dBytesReceived - BSWVars.BytesIn)
                Dim dwBytesOut As Double = (dBytesSent - BSWVars.BytesOut)

                If dwBytesIn < 0 Then dwBytesIn = 0
                If dwBytesOut < 0 Then dwBytesOut = 0

                ' Converts bytes to kilobits (1024-based) per second. Example: 256000 bytes over 2
                ' seconds gives 256000*8/1024 = 2000, and 2000/2 = 1000.
                BSWVars.CurrentDownload = (dwBytesIn * 8 / 1024) / seconds
                BSWVars.CurrentUpload = (dwBytesOut * 8 / 1024) / seconds


                Dim i As Integer

                ' Shifts the history left by one so slot 200 is free for the newest sample. Slot 1
                ' takes slot 2's value, its old value is dropped, and slot 0 is not touched by
                ' this loop.
                For i = 1 To 199

                    BSWVars.DataNet(0, i) = BSWVars.DataNet(0, i + 1)
                    BSWVars.DataNet(1, i) = BSWVars.DataNet(1, i + 1)
                    BSWVars.LabelsNet(i) = BSWVars.LabelsNet(i + 1)

                Next i

                ' The newest slot is labelled with the tick's start time as HH:mm:ss.
                BSWVars.LabelsNet(200) = Format(d.Hour, "00") + ":" + Format(d.Minute, "00") + ":" + Format(d.Second, "00") 'Label 200.

                ' A BytesIn of zero means there is no baseline yet, so the delta would be the
                ' whole cumulative counter and the sample is stored as 0 instead. CLng rounds each
                ' rate to a whole number.
                If (BSWVars.BytesIn <> 0) Then

                    BSWVars.DataNet(0, 200) = CLng(BSWVars.CurrentDownload)
                    BSWVars.DataNet(1, 200) = CLng(BSWVars.CurrentUpload)

                Else

                    BSWVars.DataNet(0, 200) = 0
                    BSWVars.DataNet(1, 200) = 0

                End If

                ' These totals become the baseline for the next tick.
                BSWVars.BytesIn = dBytesReceived
                BSWVars.BytesOut = dBytesSent

                Dim pointListUP As New ZedGraph.PointPairList
                Dim pointListDW As New ZedGraph.PointPairList

                Dim pointListAVGUP As New ZedGraph.PointPairList
                Dim pointListAVGDW As New ZedGraph.PointPairList
                For i = 0 To 200

                    If i >= 180 Then

                        pointListAVGUP.Add(20 - (200 - i), BSWVars.DataNet(1, i))
                        pointListAVGDW.Add(20 - (200 - i), BSWVars.DataNet(0, i))

                    End If

                    pointListUP.Add(i, BSWVars.DataNet(1, i))
                    pointListDW.Add(i, BSWVars.DataNet(0, i))

                Next

                'Update the Network Graph
                Dim curveDW As ZedGraph.LineItem
                Dim curveUP As ZedGraph.LineItem

                ' On first creation Up is added before Down, so index 0 is Up and index 1 is Down,
                ' and the else branch relies on that order. The current rates are then zeroed
                ' after InitBandwidth, so peak tracking sees 0 on this tick.
                If Pridenor.BSW.Znet.GraphPane.CurveList.Count = 0 Then

                    curveUP = Pridenor.BSW.Znet.GraphPane.AddCurve("Up", pointListUP, Color.Green, ZedGraph.SymbolType.None)
                    curveDW = Pridenor.BSW.Znet.GraphPane.AddCurve("Down", pointListDW, Color.Red, ZedGraph.SymbolType.None)
                    curveDW.Line.Width = 1
                    curveUP.Line.Width = 1
                    curveUP.Line.IsAntiAlias = False
                    curveUP.Line.IsSmooth = True
                    curveDW.Line.IsSmooth = True
                    curveDW.Line.IsAntiAlias = False

                    BSWVars.Test.InitBandwidth()


                    BSWVars.CurrentDownload = 0
                    BSWVars.CurrentUpload = 0

                Else

                    Pridenor.BSW.Znet.GraphPane.CurveList.Item(0).Points = pointListUP 'Update the Up curve
                    Pridenor.BSW.Znet.GraphPane.CurveList.Item(1).Points = pointListDW 'Update the Down curve

                End If

                ' The label array is shared with the axis so each slot shows its time.
                Pridenor.BSW.Znet.GraphPane.XAxis.Scale.TextLabels = BSWVars.LabelsNet

                Pridenor.BSW.Znet.PerformAutoScale()
                Pridenor.BSW.Znet.AxisChange()

                ' A failure while redrawing is ignored so that the peak and text updates below
                ' still run.
                Try

                    Pridenor.BSW.Znet.Refresh()

                Catch ex As Exception

                End Try

                interfaces = Nothing
                pointListUP = Nothing
                pointListDW = Nothing

                ' BandwidthUp and BandwidthDown keep the highest rates seen and are shown with
                ' arrows on the two bars.
                If BSWVars.Test.BandwidthUp < BSWVars.CurrentUpload Then BSWVars.Test.BandwidthUp = BSWVars.CurrentUpload
                If BSWVars.Test.BandwidthDown < BSWVars.CurrentDownload Then BSWVars.Test.BandwidthDown = BSWVars.CurrentDownload

                Pridenor.BSW.MAXDownBar.Text = BSWVars.Test.BandwidthDown.ToString & "▼"
                Pridenor.BSW.MAXUpBar.Text = BSWVars.Test.BandwidthUp.ToString & "▲"

                ' AVGC is incremented once per measured tick.
                BSWTools.AVGC += 1

                Pridenor.BSW.SpeedNow.Text = BSWVars.CurrentDownload.ToString + "↓" + "/" + BSWVars.CurrentUpload.ToString + "↑"


                ' Only for this test id: CycleID is set to the seconds since the Unix epoch in
                ' UTC, and then averages over the newest 3, 5, 10 and 15 slots are each sent
                ' through BSWSNMP.Write and appended to RET.
                If BSWVars.CurrentTestID = "Pxxxxxx" Then


                    BSWVars.CycleID = (Now.ToUniversalTime - New DateTime(1970, 1, 1)).TotalSeconds
                    BSWVars.U = BSWVars.CycleID

                    BSWVars.CycleDateTime = Now

                    Dim BSWSNMP As New BSWCSNMP

                    Dim accd As Double
                    Dim accu As Double

                    ' Slots 198 to 200 are the newest three. Example: 100, 200 and 300 sum to 600,
                    ' which averages to 200 and is written to RET as 200000 after multiplying by
                    ' 1000 and rounding.
                    For i = 198 To 200

                        accd += BSWVars.DataNet(0, i)
                        accu += BSWVars.DataNet(1, i)

                    Next

                    BSWSNMP.Description = "3 minute Network P2P"
                    BSWSNMP.AvgDown = (accd / 3)
                    BSWSNMP.AvgUp = (accu / 3)

                    BSWSNMP.Write("P2P 03", BSWVars.INI.GetString("P2P", "SNMPID03", "1003"))

                    ' RET is rebuilt from empty on each cycle as CRLF-terminated "key=value"
                    ' lines, with keys read from the P2P section of INI.
                    BSWVars.RET = ""

                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_03D_", -1) + "=" + Math.Round((accd / 3) * 1000).ToString + vbCrLf
                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_03U_", -1) + "=" + Math.Round((accu / 3) * 1000).ToString + vbCrLf

                    accd = 0
                    accu = 0

                    ' Slots 196 to 200 give the newest five samples.
                    For i = 196 To 200

                        accd += BSWVars.DataNet(0, i)
                        accu += BSWVars.DataNet(1, i)

                    Next

                    BSWSNMP.Description = "5 minute Network P2P"
                    BSWSNMP.AvgDown = (accd / 5)
                    BSWSNMP.AvgUp = (accu / 5)

                    BSWSNMP.Write("P2P 05", BSWVars.INI.GetString("P2P", "SNMPID05", "1005"))

                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_05D_", -1) + "=" + Math.Round((accd / 5) * 1000).ToString + vbCrLf
                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_05U_", -1) + "=" + Math.Round((accu / 5) * 1000).ToString + vbCrLf


                    accd = 0
                    accu = 0

                    ' Slots 191 to 200 give the newest ten samples.
                    For i = 191 To 200

                        accd += BSWVars.DataNet(0, i)
                        accu += BSWVars.DataNet(1, i)

                    Next


                    BSWSNMP.Description = "10 minute Network P2P"
                    BSWSNMP.AvgDown = (accd / 10)
                    BSWSNMP.AvgUp = (accu / 10)

                    BSWSNMP.Write("P2P 10", BSWVars.INI.GetString("P2P", "SNMPID10", "1010"))

                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_10D_", -1) + "=" + Math.Round((accd / 10) * 1000).ToString + vbCrLf
                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_10U_", -1) + "=" + Math.Round((accu / 10) * 1000).ToString + vbCrLf

                    accd = 0
                    accu = 0

                    ' Slots 186 to 200 give the newest fifteen samples.
                    For i = 186 To 200

                        accd += BSWVars.DataNet(0, i)
                        accu += BSWVars.DataNet(1, i)

                    Next

                    BSWSNMP.Description = "15 minute Network P2P"
                    BSWSNMP.AvgDown = (accd / 15)
                    BSWSNMP.AvgUp = (accu / 15)

                    BSWSNMP.Write("P2P 15", BSWVars.INI.GetString("P2P", "SNMPID15", "1015"))

                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_15D_", -1) + "=" + Math.Round((accd / 15) * 1000).ToString + vbCrLf
                    BSWVars.RET += BSWVars.INI.GetString("P2P", "P2P_15U_", -1) + "=" + Math.Round((accu / 15) * 1000).ToString + vbCrLf

                    ' PostData is called only after RET holds all eight lines.
                    BSWPostData.PostData()

                    BSWSNMP = Nothing

                End If

            Else

                SW.Start()

            End If

            Network.Tag = ""

        Catch ex As Exception
            BSWError.WriteError("Network_Tick", ex.Message)
        End Try

    End Sub

End Module
