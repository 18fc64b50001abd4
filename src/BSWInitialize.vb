''' <summary>
''' Prepares the program at startup. It first settles the server addresses and a persistent GUID
''' from the "QOE" INI entries, falling back to the first command-line argument. It then creates the
''' working folders, writes two current-user Internet Settings registry values and sets up the
''' network graph. Settings and environment are each wrapped in their own handler, so a failure in
''' one is logged and the other still runs. Server sync, sniffer registration and showing the main
''' form come last, after both handlers, so they run even if setup failed.
''' </summary>
Module BSWInitialize
    Sub Initalize()
        Try
            WriteLog("INFO", "Initialize()")
            ' Element 0 is the program path, so args(1) is the first real argument; upper-cased,
            ' it becomes the fallback server.
            Dim args() As String = Environment.GetCommandLineArgs
            If args.Length >= 2 Then
                ServerSEC = args(1).ToUpper
            End If
            SERVER1 = INI.GetStringFrom("QOE", "QOE", " SERVER1", "")
            SERVER2 = INI.GetStringFrom("QOE", "QOE", "SERVER2", "")
            APPGUID = INI.GetStringFrom("QOE", "QOE", "GUID", "")


            ' A GUID is made only when none is stored, and it is written back so later runs reuse
            ' the same upper-case value.
            If APPGUID = "" Then
                APPGUID = System.Guid.NewGuid.ToString().ToUpper()
                INI.WriteStringTo("QOE", "QOE", "GUID", APPGUID)
            End If
            Dim temp As String
            ' A stored SERVER entry overrides the command line. Without one, the current value is
            ' written to SERVER1, SERVER2 and SERVER and Install is marked, so the next run takes
            ' the first path. SERVER1 and SERVER2 keep the values already read this run.
            temp = INI.GetStringFrom("QOE", "QOE", "SERVER", "")
            If temp <> "" Then
                ServerSEC = temp
            Else

                INI.WriteStringTo("QOE", "QOE", "SERVER1", ServerSEC)
                INI.WriteStringTo("QOE", "QOE", "SERVER2", ServerSEC)
                INI.WriteStringTo("QOE", "QOE", "SERVER", ServerSEC)
                INI.WriteStringTo("QOE", "QOE", "Install", "install")
            End If

            ' An address with either web scheme keeps it.
            If Not SERVER1.ToUpper.Contains("HTTP://") And Not SERVER1.ToUpper.Contains("HTTPS://") Then
                SERVER1 = "http://" & SERVER1
            End If
            If Not SERVER2.ToUpper.Contains("HTTP://") And Not SERVER2.ToUpper.Contains("HTTPS://") Then
                SERVER2 = "http://" & SERVER2
            End If
            If Not ServerSEC.ToUpper.Contains("HTTP://") And Not ServerSEC.ToUpper.Contains("HTTPS://") Then
                ServerSEC = "http://" & ServerSEC
            End If

        Catch ex As Exception
            WriteError("Initialize", ex.Message)
        End Try

        WriteLog("SERVER", ServerSEC)


        Try
            TestRunning = False
            BSW.SpeedNow.Text = ""

            Try
                ' CreateDirectory succeeds when a folder already exists, so reruns are harmless.
                ' The first failure skips the folders after it without logging.
                System.IO.Directory.CreateDirectory("c:\pridenor\")
                System.IO.Directory.CreateDirectory("c:\pridenor\bin")
                System.IO.Directory.CreateDirectory("c:\pridenor\Cargar")
                System.IO.Directory.CreateDirectory("c:\pridenor\Guardar")
                System.IO.Directory.CreateDirectory("c:\pridenor\WG")
                System.IO.Directory.CreateDirectory("c:\pridenor\Terminada")
                System.IO.Directory.CreateDirectory("c:\pridenor\Descargas en Progreso")
                System.IO.Directory.CreateDirectory("c:\pridenor\Descargas Completadas")
                System.IO.Directory.CreateDirectory("c:\pridenor\Log")
                System.IO.Directory.CreateDirectory("c:\pridenor\SNMP")
                System.IO.Directory.CreateDirectory("c:\pridenor\POST")
                System.IO.Directory.CreateDirectory("c:\pridenor\POSTLOG")

            Catch ex As Exception

            End Try

            ' The localhost key is opened writable. The value http=1 is set only when the key has
            ' to be created, so an existing key is left as it is.
            Dim DomainsKey As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
            ("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\ZoneMap\\Domains\\localhost", True)
            Try
                If DomainsKey Is Nothing Then
                    DomainsKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\ZoneMap\\Domains\\localhost")
                    DomainsKey.SetValue("http", 1, Microsoft.Win32.RegistryValueKind.DWord)
                End If
            Catch ex As Exception

            End Try
            DomainsKey.Close()


            'software\microsoft\windows\currentversion\internet settings\ZoneMap
            Dim ZoneMapKey As Microsoft.Win32.RegistryKey = _
           Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
           ("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\ZoneMap", True)


            Try
                ' AutoDetect is written as the DWORD 1 on the ZoneMap key; a failed write is
                ' ignored and the key is still closed.
                ZoneMapKey.SetValue("AutoDetect", 1, Microsoft.Win32.RegistryValueKind.DWord)

            Catch ex As Exception

            End Try

            ZoneMapKey.Close()


            BSWNetworkGraph.InitGraph(BSW.Znet, "Net bits/sec", ZedGraph.LegendPos.InsideTopRight)

            BSW.VIDEOPAUSE.Text = ""

        Catch ex As Exception
            WriteError("Initialize", ex.Message)
        End Try
        ' Runs after both handlers, so it runs even when setup failed.
        BSWSyncFromServer.SYNC()
        Sniffer.Register()
        BSW.Show()
    End Sub


End Module
