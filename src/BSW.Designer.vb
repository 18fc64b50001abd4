<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BSW
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.Znet = New ZedGraph.ZedGraphControl()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.pbar = New System.Windows.Forms.ToolStripProgressBar()
        Me.SSYNC = New System.Windows.Forms.Label()
        Me.ActionStatus = New System.Windows.Forms.Label()
        Me.TestCode = New System.Windows.Forms.Label()
        Me.httpstatus = New System.Windows.Forms.Label()
        Me.DNST = New System.Windows.Forms.Label()
        Me.SpeedNow = New System.Windows.Forms.Label()
        Me.VIDEOPAUSE = New System.Windows.Forms.Label()
        Me.PingTestLabel = New System.Windows.Forms.Label()
        Me.AVGD = New System.Windows.Forms.Label()
        Me.MAXDownBar = New System.Windows.Forms.Label()
        Me.MAXUpBar = New System.Windows.Forms.Label()
        Me.DSLEEP = New System.Windows.Forms.Label()
        Me.StatusTCP = New System.Windows.Forms.Label()
        Me.VideoData = New System.Windows.Forms.Label()
        Me.TheIP = New System.Windows.Forms.Label()
        Me.VideoNameTxt = New System.Windows.Forms.Label()
        Me.P1 = New System.Windows.Forms.Panel()
        Me.P2 = New System.Windows.Forms.Panel()
        Me.P3 = New System.Windows.Forms.Panel()
        Me.P4 = New System.Windows.Forms.Panel()
        Me.boxT = New System.Windows.Forms.Panel()
        Me.boxB = New System.Windows.Forms.Panel()
        Me.boxL = New System.Windows.Forms.Panel()
        Me.boxR = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.N0 = New System.Windows.Forms.PictureBox()
        Me.N1 = New System.Windows.Forms.PictureBox()
        Me.N2 = New System.Windows.Forms.PictureBox()
        Me.N3 = New System.Windows.Forms.PictureBox()
        Me.N4 = New System.Windows.Forms.PictureBox()
        Me.N5 = New System.Windows.Forms.PictureBox()
        Me.N6 = New System.Windows.Forms.PictureBox()
        Me.N7 = New System.Windows.Forms.PictureBox()
        Me.N8 = New System.Windows.Forms.PictureBox()
        Me.N9 = New System.Windows.Forms.PictureBox()
        Me.VTRSpeedtest = New System.Windows.Forms.PictureBox()
        Me.CycleSerial = New System.Windows.Forms.Timer(Me.components)
        Me.Network = New System.Windows.Forms.Timer(Me.components)
        Me.HTTPTimer = New System.Windows.Forms.Timer(Me.components)
        Me.VTRSpeedtestTimer = New System.Windows.Forms.Timer(Me.components)
        Me.YouTubeTimer2 = New System.Windows.Forms.Timer(Me.components)
        Me.TorrentTimer = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(800, 360)
        Me.WebBrowser1.Visible = False
        '
        'Znet
        '
        Me.Znet.Location = New System.Drawing.Point(0, 360)
        Me.Znet.Name = "Znet"
        Me.Znet.Size = New System.Drawing.Size(560, 218)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.pbar})
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'pbar
        '
        Me.pbar.Name = "pbar"
        Me.pbar.Size = New System.Drawing.Size(300, 16)
        '
        'SSYNC
        '
        Me.SSYNC.AutoSize = True
        Me.SSYNC.Location = New System.Drawing.Point(570, 362)
        Me.SSYNC.Name = "SSYNC"
        Me.SSYNC.Text = ""
        '
        'ActionStatus
        '
        Me.ActionStatus.AutoSize = True
        Me.ActionStatus.Location = New System.Drawing.Point(570, 378)
        Me.ActionStatus.Name = "ActionStatus"
        Me.ActionStatus.Text = ""
        '
        'TestCode
        '
        Me.TestCode.AutoSize = True
        Me.TestCode.Location = New System.Drawing.Point(570, 394)
        Me.TestCode.Name = "TestCode"
        Me.TestCode.Text = ""
        '
        'httpstatus
        '
        Me.httpstatus.AutoSize = True
        Me.httpstatus.Location = New System.Drawing.Point(570, 410)
        Me.httpstatus.Name = "httpstatus"
        Me.httpstatus.Text = ""
        '
        'DNST
        '
        Me.DNST.AutoSize = True
        Me.DNST.Location = New System.Drawing.Point(570, 426)
        Me.DNST.Name = "DNST"
        Me.DNST.Text = ""
        '
        'SpeedNow
        '
        Me.SpeedNow.AutoSize = True
        Me.SpeedNow.Location = New System.Drawing.Point(570, 442)
        Me.SpeedNow.Name = "SpeedNow"
        Me.SpeedNow.Text = ""
        '
        'VIDEOPAUSE
        '
        Me.VIDEOPAUSE.AutoSize = True
        Me.VIDEOPAUSE.Location = New System.Drawing.Point(570, 458)
        Me.VIDEOPAUSE.Name = "VIDEOPAUSE"
        Me.VIDEOPAUSE.Text = ""
        '
        'PingTestLabel
        '
        Me.PingTestLabel.AutoSize = True
        Me.PingTestLabel.Location = New System.Drawing.Point(570, 474)
        Me.PingTestLabel.Name = "PingTestLabel"
        Me.PingTestLabel.Text = ""
        '
        'AVGD
        '
        Me.AVGD.AutoSize = True
        Me.AVGD.Location = New System.Drawing.Point(570, 490)
        Me.AVGD.Name = "AVGD"
        Me.AVGD.Text = ""
        '
        'MAXDownBar
        '
        Me.MAXDownBar.AutoSize = True
        Me.MAXDownBar.Location = New System.Drawing.Point(570, 506)
        Me.MAXDownBar.Name = "MAXDownBar"
        Me.MAXDownBar.Text = ""
        '
        'MAXUpBar
        '
        Me.MAXUpBar.AutoSize = True
        Me.MAXUpBar.Location = New System.Drawing.Point(570, 522)
        Me.MAXUpBar.Name = "MAXUpBar"
        Me.MAXUpBar.Text = ""
        '
        'DSLEEP
        '
        Me.DSLEEP.AutoSize = True
        Me.DSLEEP.Location = New System.Drawing.Point(570, 538)
        Me.DSLEEP.Name = "DSLEEP"
        Me.DSLEEP.Text = ""
        '
        'StatusTCP
        '
        Me.StatusTCP.AutoSize = True
        Me.StatusTCP.Location = New System.Drawing.Point(570, 554)
        Me.StatusTCP.Name = "StatusTCP"
        Me.StatusTCP.Text = ""
        '
        'VideoData
        '
        Me.VideoData.AutoSize = True
        Me.VideoData.Location = New System.Drawing.Point(685, 362)
        Me.VideoData.Name = "VideoData"
        Me.VideoData.Text = ""
        '
        'TheIP
        '
        Me.TheIP.AutoSize = True
        Me.TheIP.Location = New System.Drawing.Point(685, 378)
        Me.TheIP.Name = "TheIP"
        Me.TheIP.Text = ""
        '
        'VideoNameTxt
        '
        Me.VideoNameTxt.AutoSize = True
        Me.VideoNameTxt.Location = New System.Drawing.Point(685, 394)
        Me.VideoNameTxt.Name = "VideoNameTxt"
        Me.VideoNameTxt.Text = ""
        '
        'P1
        '
        Me.P1.BackColor = System.Drawing.Color.White
        Me.P1.Name = "P1"
        Me.P1.Visible = False
        '
        'P2
        '
        Me.P2.BackColor = System.Drawing.Color.White
        Me.P2.Name = "P2"
        Me.P2.Visible = False
        '
        'P3
        '
        Me.P3.BackColor = System.Drawing.Color.White
        Me.P3.Name = "P3"
        Me.P3.Visible = False
        '
        'P4
        '
        Me.P4.BackColor = System.Drawing.Color.White
        Me.P4.Name = "P4"
        Me.P4.Visible = False
        '
        'boxT
        '
        Me.boxT.BackColor = System.Drawing.Color.Red
        Me.boxT.Name = "boxT"
        Me.boxT.Size = New System.Drawing.Size(50, 2)
        Me.boxT.Visible = False
        '
        'boxB
        '
        Me.boxB.BackColor = System.Drawing.Color.Red
        Me.boxB.Name = "boxB"
        Me.boxB.Size = New System.Drawing.Size(50, 2)
        Me.boxB.Visible = False
        '
        'boxL
        '
        Me.boxL.BackColor = System.Drawing.Color.Red
        Me.boxL.Name = "boxL"
        Me.boxL.Size = New System.Drawing.Size(2, 50)
        Me.boxL.Visible = False
        '
        'boxR
        '
        Me.boxR.BackColor = System.Drawing.Color.Red
        Me.boxR.Name = "boxR"
        Me.boxR.Size = New System.Drawing.Size(2, 50)
        Me.boxR.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox1.Visible = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox2.Visible = False
        '
        'PictureBox3
        '
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox3.Visible = False
        '
        'PictureBox4
        '
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox4.Visible = False
        '
        'N0
        '
        Me.N0.Image = Global.Pridenor.My.Resources.Resources.N0
        Me.N0.Name = "N0"
        Me.N0.Size = New System.Drawing.Size(20, 20)
        Me.N0.Visible = False
        '
        'N1
        '
        Me.N1.Image = Global.Pridenor.My.Resources.Resources.N1
        Me.N1.Name = "N1"
        Me.N1.Size = New System.Drawing.Size(20, 20)
        Me.N1.Visible = False
        '
        'N2
        '
        Me.N2.Image = Global.Pridenor.My.Resources.Resources.N2
        Me.N2.Name = "N2"
        Me.N2.Size = New System.Drawing.Size(20, 20)
        Me.N2.Visible = False
        '
        'N3
        '
        Me.N3.Image = Global.Pridenor.My.Resources.Resources.N3
        Me.N3.Name = "N3"
        Me.N3.Size = New System.Drawing.Size(20, 20)
        Me.N3.Visible = False
        '
        'N4
        '
        Me.N4.Image = Global.Pridenor.My.Resources.Resources.N4
        Me.N4.Name = "N4"
        Me.N4.Size = New System.Drawing.Size(20, 20)
        Me.N4.Visible = False
        '
        'N5
        '
        Me.N5.Image = Global.Pridenor.My.Resources.Resources.N5
        Me.N5.Name = "N5"
        Me.N5.Size = New System.Drawing.Size(20, 20)
        Me.N5.Visible = False
        '
        'N6
        '
        Me.N6.Image = Global.Pridenor.My.Resources.Resources.N6
        Me.N6.Name = "N6"
        Me.N6.Size = New System.Drawing.Size(20, 20)
        Me.N6.Visible = False
        '
        'N7
        '
        Me.N7.Image = Global.Pridenor.My.Resources.Resources.N7
        Me.N7.Name = "N7"
        Me.N7.Size = New System.Drawing.Size(20, 20)
        Me.N7.Visible = False
        '
        'N8
        '
        Me.N8.Image = Global.Pridenor.My.Resources.Resources.N8
        Me.N8.Name = "N8"
        Me.N8.Size = New System.Drawing.Size(20, 20)
        Me.N8.Visible = False
        '
        'N9
        '
        Me.N9.Image = Global.Pridenor.My.Resources.Resources.N9
        Me.N9.Name = "N9"
        Me.N9.Size = New System.Drawing.Size(20, 20)
        Me.N9.Visible = False
        '
        'VTRSpeedtest
        '
        Me.VTRSpeedtest.Image = Global.Pridenor.My.Resources.Resources.VTR
        Me.VTRSpeedtest.Name = "VTRSpeedtest"
        Me.VTRSpeedtest.Size = New System.Drawing.Size(20, 20)
        Me.VTRSpeedtest.Visible = False
        '
        'CycleSerial
        '
        Me.CycleSerial.Interval = 1000
        '
        'Network
        '
        Me.Network.Interval = 1000
        '
        'HTTPTimer
        '
        Me.HTTPTimer.Interval = 1000
        '
        'VTRSpeedtestTimer
        '
        Me.VTRSpeedtestTimer.Interval = 1000
        '
        'YouTubeTimer2
        '
        Me.YouTubeTimer2.Interval = 1000
        '
        'TorrentTimer
        '
        Me.TorrentTimer.Interval = 1000
        '
        'BSW
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.Znet)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.SSYNC)
        Me.Controls.Add(Me.ActionStatus)
        Me.Controls.Add(Me.TestCode)
        Me.Controls.Add(Me.httpstatus)
        Me.Controls.Add(Me.DNST)
        Me.Controls.Add(Me.SpeedNow)
        Me.Controls.Add(Me.VIDEOPAUSE)
        Me.Controls.Add(Me.PingTestLabel)
        Me.Controls.Add(Me.AVGD)
        Me.Controls.Add(Me.MAXDownBar)
        Me.Controls.Add(Me.MAXUpBar)
        Me.Controls.Add(Me.DSLEEP)
        Me.Controls.Add(Me.StatusTCP)
        Me.Controls.Add(Me.VideoData)
        Me.Controls.Add(Me.TheIP)
        Me.Controls.Add(Me.VideoNameTxt)
        Me.Controls.Add(Me.P1)
        Me.Controls.Add(Me.P2)
        Me.Controls.Add(Me.P3)
        Me.Controls.Add(Me.P4)
        Me.Controls.Add(Me.boxT)
        Me.Controls.Add(Me.boxB)
        Me.Controls.Add(Me.boxL)
        Me.Controls.Add(Me.boxR)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.PictureBox4)
        Me.Controls.Add(Me.N0)
        Me.Controls.Add(Me.N1)
        Me.Controls.Add(Me.N2)
        Me.Controls.Add(Me.N3)
        Me.Controls.Add(Me.N4)
        Me.Controls.Add(Me.N5)
        Me.Controls.Add(Me.N6)
        Me.Controls.Add(Me.N7)
        Me.Controls.Add(Me.N8)
        Me.Controls.Add(Me.N9)
        Me.Controls.Add(Me.VTRSpeedtest)
        Me.Name = "BSW"
        Me.Text = "Pridenor"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Znet As ZedGraph.ZedGraphControl
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents pbar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents SSYNC As System.Windows.Forms.Label
    Friend WithEvents ActionStatus As System.Windows.Forms.Label
    Friend WithEvents TestCode As System.Windows.Forms.Label
    Friend WithEvents httpstatus As System.Windows.Forms.Label
    Friend WithEvents DNST As System.Windows.Forms.Label
    Friend WithEvents SpeedNow As System.Windows.Forms.Label
    Friend WithEvents VIDEOPAUSE As System.Windows.Forms.Label
    Friend WithEvents PingTestLabel As System.Windows.Forms.Label
    Friend WithEvents AVGD As System.Windows.Forms.Label
    Friend WithEvents MAXDownBar As System.Windows.Forms.Label
    Friend WithEvents MAXUpBar As System.Windows.Forms.Label
    Friend WithEvents DSLEEP As System.Windows.Forms.Label
    Friend WithEvents StatusTCP As System.Windows.Forms.Label
    Friend WithEvents VideoData As System.Windows.Forms.Label
    Friend WithEvents TheIP As System.Windows.Forms.Label
    Friend WithEvents VideoNameTxt As System.Windows.Forms.Label
    Friend WithEvents P1 As System.Windows.Forms.Panel
    Friend WithEvents P2 As System.Windows.Forms.Panel
    Friend WithEvents P3 As System.Windows.Forms.Panel
    Friend WithEvents P4 As System.Windows.Forms.Panel
    Friend WithEvents boxT As System.Windows.Forms.Panel
    Friend WithEvents boxB As System.Windows.Forms.Panel
    Friend WithEvents boxL As System.Windows.Forms.Panel
    Friend WithEvents boxR As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents N0 As System.Windows.Forms.PictureBox
    Friend WithEvents N1 As System.Windows.Forms.PictureBox
    Friend WithEvents N2 As System.Windows.Forms.PictureBox
    Friend WithEvents N3 As System.Windows.Forms.PictureBox
    Friend WithEvents N4 As System.Windows.Forms.PictureBox
    Friend WithEvents N5 As System.Windows.Forms.PictureBox
    Friend WithEvents N6 As System.Windows.Forms.PictureBox
    Friend WithEvents N7 As System.Windows.Forms.PictureBox
    Friend WithEvents N8 As System.Windows.Forms.PictureBox
    Friend WithEvents N9 As System.Windows.Forms.PictureBox
    Friend WithEvents VTRSpeedtest As System.Windows.Forms.PictureBox
    Friend WithEvents CycleSerial As System.Windows.Forms.Timer
    Friend WithEvents Network As System.Windows.Forms.Timer
    Friend WithEvents HTTPTimer As System.Windows.Forms.Timer
    Friend WithEvents VTRSpeedtestTimer As System.Windows.Forms.Timer
    Friend WithEvents YouTubeTimer2 As System.Windows.Forms.Timer
    Friend WithEvents TorrentTimer As System.Windows.Forms.Timer
End Class
