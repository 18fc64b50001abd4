Imports System.IO
Imports System.Security.Permissions
Imports System.Threading

Public Class BSWTracerout

    ' METODO PARA AGREGAR UNA LINEA
    Delegate Sub agregarLineaDelegate(ByVal texto As String)
    Private agregarLineaDel As agregarLineaDelegate = New agregarLineaDelegate(AddressOf agregarLinea)
    Delegate Sub agregarTrazaDelegate(ByVal texto As String)
    Delegate Sub agregarLoopsDelegate(ByVal texto As String)
    Delegate Sub agregarTotalDelegate(ByVal texto As String)
    Delegate Sub agregarMaxDelegate(ByVal texto As String)
    Delegate Sub agregarAVGDelegate(ByVal texto As String)

    ''' <summary>
    ''' Part of the key names that generateData reads, so it must match the entries for this test.
    ''' </summary>
    Dim prueba As String = String.Empty

    ' HILO
    Private t As Thread

    '-----------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------
    '--------------------------------UI SAFE--------------------------------------------
    '-----------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------
    Private Sub agregarTraza(ByVal texto As String)

        ' These label setters are called on the UI thread through Invoke from the trace thread.
        ' Errors are swallowed so a failed update never stops the read loop.
        Try
            Label1.Text = "HOPS: " + texto
        Catch ex As Exception

        End Try

    End Sub
    Private Sub agregarMax(ByVal texto As String)

        Try
            Label6.Text = "MAX: " + texto + " ms"
        Catch ex As Exception

        End Try

    End Sub
    Private Sub agregarLoops(ByVal texto As String)

        Try
            Label7.Text = "LOOPS: " + texto
        Catch ex As Exception

        End Try

    End Sub
    Private Sub agregarTotal(ByVal texto As String)

        Try
            Label4.Text = "TOTAL: " + texto + " ms"
        Catch ex As Exception

        End Try

    End Sub
    Private Sub agregarAVG(ByVal texto As String)

        Try
            Label3.Text = "AVG: " + texto + " ms"
        Catch ex As Exception

        End Try

    End Sub
    Private Sub agregarLinea(ByVal texto As String)

        Try
            ' AGREGAR LINEA
            TxtLog.AppendText(texto)

            ' SCROLL
            TxtLog.ScrollToCaret()

        Catch ex As Exception

        End Try

    End Sub

    ' DEJAR SOLO CARACTERES VALIDOS PARA UN HOST O UN NUMERO
    Private Shared Function argumentoSeguro(ByVal valor As String) As String
        If valor Is Nothing Then
            Return ""
        End If
        ' Keeps only letters, digits and . - : _ so spaces and shell separators never reach the
        ' CMD arguments. Nothing yields "", and "my host;x" becomes "myhostx".
        Return System.Text.RegularExpressions.Regex.Replace(valor, "[^A-Za-z0-9\.\-:_]", "")
    End Function

    ' CREAR UN HILO PARA EL TRACEROUT
    Private Sub hiloTrazar()

        Try
            Dim estado As String

            ' PARA HILO (TOP LEVEL)
            CheckForIllegalCrossThreadCalls = False
            ' GENERAR
            estado = comandoCMD("/k tracert -h " + argumentoSeguro(NHOP) + " -d " + argumentoSeguro(URL))
            ' AGREGAR LINEA
            Invoke(agregarLineaDel, estado + vbLf)
            ' DETENER HILO
            TraceRunning = False
            ' ESPERAR 2 SEGUNDOS PARA EVITAR TRAZAS ENCIMADAS
            Thread.Sleep(2000)

            ' TraceRunning is already False, so this append fires TxtLog_TextChanged, which
            ' publishes the results and closes the dialog. The result line above was appended
            ' while it was still True, and the 2 s sleep delays the close.
            Invoke(agregarLineaDel, "Finalizando prueba" + vbLf)
        Catch ex As Exception
            ' Clearing TraceRunning before appending makes this path close the dialog the same
            ' way.
            TraceRunning = False
            Try
                Timer1.Stop()
                Invoke(agregarLineaDel, "Finalizando prueba Ex" + vbLf)
            Catch exx As Exception

            End Try
        End Try


    End Sub

    ' HACER TRACE ROUTING
    Private Sub doTracerout()

        ' If TOUT is not an integer, Parse throws and nothing below runs: no timeout and no trace
        ' thread, so the error is logged and the dialog closes with Cancel. TOUT "30" gives a
        ' 30000 ms interval.
        Try
            ' SETEAR TIMEOUT
            Timer1.Interval = Integer.Parse(TOUT) * 1000
            ' TraceRunning is still True here, so these appends do not trigger the closing in
            ' TxtLog_TextChanged.
            agregarLinea("TIMEOUT:" + Timer1.Interval.ToString + vbLf)
            ' INICIAR EL TIMEOUT
            Timer1.Start()
            ' AGREGAR LINEA
            agregarLinea("Calculando..." + vbLf)
            agregarLinea("URL: " + URL + vbLf)

            ' PARA HILO (TOP LEVEL)
            CheckForIllegalCrossThreadCalls = False

            ' INICIALIZAR NUEVO HILO
            t = New Thread(AddressOf Me.hiloTrazar)
            ' INICIAR HILO
            t.Start()

        Catch ex As Exception
            BSWError.WriteError("Tracerout", ex.Message)
            DialogResult = Windows.Forms.DialogResult.Cancel
        End Try
    End Sub

    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------

    Private Function comandoCMD(ByVal comando As String, Optional ByVal ventana As Boolean = False) As String


        Dim agregarLineaDel As New agregarLineaDelegate(AddressOf agregarLinea)
        Dim DelegadoAgregarTrazaDel As New agregarTrazaDelegate(AddressOf agregarTraza)
        Dim DelegadoAgregarLoopsDel As New agregarLoopsDelegate(AddressOf agregarLoops)
        Dim DelegadoAgregarTotalDel As New agregarTotalDelegate(AddressOf agregarTotal)
        Dim DelegadoAgregarMaxDel As New agregarMaxDelegate(AddressOf agregarMax)
        Dim DelegadoAgregarAVGDel As New agregarAVGDelegate(AddressOf agregarAVG)

        Try
            ' CREAR AMBIENTE
            Dim proceso As New Process
            ' SETEAR ARCHIVO A EJECUTAR
            proceso.StartInfo.FileName = "CMD.exe"
            ' SETEAR ARGUENTOS
            proceso.StartInfo.Arguments = comando
            ' SI NO ES VENTANA VISIBLE
            If ventana = False Then
                proceso.StartInfo.UseShellExecute = False
                proceso.StartInfo.RedirectStandardOutput = True
                proceso.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                proceso.StartInfo.CreateNoWindow = True
            End If

            ' INICIAR
            proceso.Start()
            ' LEER SALIDA
            Dim salida As StreamReader = proceso.StandardOutput
            ' ENCONTRAR EL PING
            Dim lineaPing As String = String.Empty
            Dim TiempoMax As Integer = 0
            Dim SaltosSinTiempo As Integer = 0
            Dim TiempoTotal As Integer = 0
            Dim TiempoTexto As String = String.Empty
            Dim Pass As Integer = 1
            Dim ContadorLoops As Integer = 0
            Dim ListaSaltos As New List(Of String)

            Dim leer As String = ""
            Dim leer2 As String = ""
            ' LEER MIENTRAS SE PUEDAN LEER LINEAS
            While salida.EndOfStream = False
                Try
                    ' Output is read one character at a time because with /k CMD stays open and
                    ' ends with a prompt that has no line feed, so a line reader would wait
                    ' forever. The "C:" check below is what ends the loop.
                    leer = ChrW(salida.Read)

                    If (leer.Equals("")) Then
                        Me.Invoke(agregarLineaDel, "vacio" + vbLf)
                    End If

                    lineaPing += leer
                    ' Only output after the first hop line feeds the end check, so earlier text
                    ' never stops the read.
                    If (Pass > 1) Then
                        leer2 += leer
                    End If

                Catch ex As Exception
                    Me.Invoke(agregarLineaDel, "Error al leer data" + vbLf)
                End Try

                ' VERIFICAR SI ES UNA LINEA O SINO LEER |			1 1 ms
                If lineaPing.Contains(vbLf) Then

                    ' NORMALIZAR
                    lineaPing = lineaPing.Trim()

                    ' VERIFICAR SI LA LINEA ES SALTO
                    If (lineaPing.StartsWith(Pass.ToString)) Then
                        Me.Invoke(DelegadoAgregarTrazaDel, Pass.ToString)
                        Me.Invoke(agregarLineaDel, lineaPing + vbLf)
                        ' PROCESAR CADA SALTO
                        Try

                            lineaPing = lineaPing.Replace("ms", "")
                            lineaPing = lineaPing.Replace("<", "")
                            lineaPing = lineaPing.Replace(">", "")

                            Dim pieces As String() = lineaPing.Split(New Char() {" "c})
                            Dim Pedazo As Integer = 0
                            For Each valor As String In pieces
                                If Not valor.Equals(String.Empty) Then
                                    ' SI ES EL TIEMPO MAXIMO
                                    If Pedazo = 1 Then
                                        TiempoTexto = valor
                                    End If

                                    ' SI ES EL HOP
                                    If Pedazo = 4 Then
                                        ' SI CONTIENE UN PUNTO (IP) y ES IP 
                                        If (valor.Contains(".")) Then
                                            ' SI UN SALTO SE ENCUENTRA REPETIDO ES UN LOOP
                                            For Each t As String In ListaSaltos
                                                ' Each earlier match adds one, so an address seen a
                                                ' third time adds 2 and brings the loop count to 3.
                                                If t.Equals(valor) Then
                                                    ContadorLoops += 1
                                                    Me.Invoke(DelegadoAgregarLoopsDel, ContadorLoops.ToString)
                                                End If
                                            Next
                                            ListaSaltos.Add(valor)
                                            ' SI CONTINE UN HOP * SINO FUE? ENCONTRADO
                                        Else
                                            If lineaPing.Contains("*") Then
                                                ' HAY MAS SALTOS QUE NO SON ENCONTRADOS
                                                ListaSaltos.Add("*")
                                            End If
                                        End If
                                    End If

                                    ' TERMINO UN PROCESO (SALTO)
                                    Pedazo = Pedazo + 1
                                End If
                            Next

                            ' A "*" time is left out of the total and the max and is counted in
                            ' SaltosSinTiempo, which takes it out of the AVG divisor.
                            If Not TiempoTexto.Equals("*") Then
                                Try
                                    Dim Tiempo As Integer = 0
                                    Try
                                        Tiempo = Integer.Parse(TiempoTexto)
                                    Catch exxx As Exception
                                        ' A time that does not parse counts as 0 but stays in the
                                        ' AVG divisor.
                                        Tiempo = 0
                                    End Try


                                    If TiempoMax < Tiempo Then
                                        TiempoMax = Tiempo
                                        Me.Invoke(DelegadoAgregarMaxDel, TiempoMax.ToString)
                                    End If
                                    TiempoTotal += Tiempo
                                    Me.Invoke(DelegadoAgregarTotalDel, TiempoTotal.ToString)
                                Catch ex As Exception

                                End Try
                            Else
                                SaltosSinTiempo = SaltosSinTiempo + 1
                            End If
                        Catch ex As Exception

                        End Try
                        ' ADD PASS
                        Pass = Pass + 1
                    End If

                    ' CLEAR LINE
                    lineaPing = String.Empty
                End If


                ' The CMD prompt that follows tracert names a drive root (":\", on any drive), and
                ' it is the only end marker, because the process does not exit under /k.
                If leer2.Contains(":\") Then
                    Me.Invoke(agregarLineaDel, "fin:PRIDENOR" + vbLf)
                    Exit While
                End If
            End While


            Dim HopXCount As Integer = 0
            Dim HopOKCount As Integer = 0
            Dim linea As String
            Try
                ' With no hops ROUTE stays "", so the first Remove throws. The catch leaves ROUTE
                ' empty and skips only the ROUTE COUNT line.
                If ListaSaltos.Count = 0 Then
                    ROUTE = ""
                Else
                    ' CONSTRUIR LA RUTA Y CONTAR HOPOK
                    For Each linea In ListaSaltos
                        ROUTE += linea + ";;"
                        If linea.Equals("*") Then
                            HopXCount += 1
                        Else
                            HopOKCount += 1
                        End If

                    Next
                    ' ENCONRAR SI FUE EL ULTIMO EN CONTESTAR
                    Try
                        ' FIN is "1" when the last listed hop answered and "0" when it was "*".
                        If ListaSaltos(ListaSaltos.Count - 1).Equals("*") Then
                            FIN = "0"
                        Else
                            FIN = "1"
                        End If
                        Me.Invoke(agregarLineaDel, "FIN:" + FIN + vbLf)
                    Catch ex As Exception

                    End Try

                End If
                HOPX = HopXCount.ToString
                Me.Invoke(agregarLineaDel, "HOPX:" + HOPX + vbLf)
                HOPOK = HopOKCount.ToString
                Me.Invoke(agregarLineaDel, "HOPOK:" + HOPOK + vbLf)
                ' QUITAR ULTIMO   ;;
                ROUTE = ROUTE.Remove(ROUTE.Length - 1, 1)
                ROUTE = ROUTE.Remove(ROUTE.Length - 1, 1)

                ' TERMINO
                Me.Invoke(agregarLineaDel, "ROUTE COUNT:" + ListaSaltos.Count.ToString + vbLf)

            Catch ex As Exception

            End Try

            ' Pass starts at 1 and is raised after each matched hop line, so Pass - 1 is the
            ' number of hops seen.
            HOPS = (Pass - 1).ToString.Trim()
            Me.Invoke(agregarLineaDel, "HOPS:" + HOPS + vbLf)

            ' MOSTRAR TOTAL DE LOOPS
            LOOPS = ContadorLoops.ToString.Trim()
            Me.Invoke(agregarLineaDel, "LOOPS:" + LOOPS + vbLf)
            Invoke(DelegadoAgregarLoopsDel, LOOPS)
            ' MOSTRAR EL MAXIMO
            MAX = TiempoMax.ToString.Trim()
            Me.Invoke(agregarLineaDel, "MAX:" + MAX + vbLf)

            ' MOSTRAR EL TOTAL DE MlLISEGUNDOS
            TOTAL = TiempoTotal.ToString.Trim()
            Me.Invoke(agregarLineaDel, "TOTAL:" + TOTAL + vbLf)
            Invoke(DelegadoAgregarTotalDel, TOTAL)
            ' MOSTRAR EL PROMEDIO ARITMETICO
            AVG = If(Pass - 1 - SaltosSinTiempo > 0, Int(TiempoTotal / (Pass - 1 - SaltosSinTiempo)), 0).ToString.Trim()
            ' AVG above is TOTAL divided by the hops that gave a time, truncated by Int, and 0
            ' when none did. For 5 hops with one "*" and a total of 41, the result is
            ' Int(41 / 4) = 10.
            Me.Invoke(agregarLineaDel, "AVG:" + AVG + vbLf)
            Invoke(DelegadoAgregarAVGDel, AVG)

            ' CERRAR ENTURACION
            salida.Close()
            ' Under /k the shell stays open after tracert: it is ended here.
            If Not proceso.HasExited Then proceso.Kill()
            proceso.Dispose()

            Return "Tracerout... OK"
        Catch ex As Exception
            Return "EX..."
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------
    ' TIMER DE NO RESPUESTA
    '------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------
    Public TraceRunning = True
    Public URL As String = String.Empty
    Public AVG As String = "0"
    Public MAX As String = "0"
    Public HOPS As String = "0"
    Public HOPX As String = "0"
    Public HOPOK As String = "0"
    Public FIN As String = "0"
    Public TOTAL As String = "0"
    Public LOOPS As String = "0"
    ''' <summary>
    ''' Overwritten before publishing: "1" for a normal end, "0" for a timeout.
    ''' </summary>
    Public TMO As String = "1"
    Public NHOP As String = String.Empty
    Public TOUT As String = String.Empty
    Public ROUTE As String = String.Empty
    Public LOGFINAL As String = String.Empty

    ''' <summary>
    ''' Closing is driven by text changes. Once TraceRunning is False, the next append publishes and
    ''' closes. TMO "1" marks a normal end.
    ''' </summary>
    Private Sub TxtLog_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtLog.TextChanged

        ' After a timeout the dialog has its result already: a late append publishes nothing.
        If Not TraceRunning AndAlso DialogResult = Windows.Forms.DialogResult.None Then
            Try
                ' RECOLECTAR Y PUBLICAR DATOS
                TMO = "1"
                generateData()
                BSWPostData.PostData()
                Timer1.Stop()
                ' SALIR
                DialogResult = Windows.Forms.DialogResult.OK
                Close()
            Catch ex As Exception
                ' SALIR
                DialogResult = Windows.Forms.DialogResult.OK
                Close()
            End Try

        End If

    End Sub

    Public Sub New(ByVal URLAux As String, ByVal visibleAux As Boolean, ByVal pruebaAux As String, NHOPaux As String, TOUTaux As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Me.URL = URLAux
        Me.NHOP = NHOPaux
        Me.TOUT = TOUTaux
        prueba = pruebaAux
    End Sub

    ' The trace starts once the dialog has its window, which the trace thread's Invoke needs.
    Private Sub BSWTracerout_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        doTracerout()
    End Sub

    ''' <summary>
    ''' Both a finished trace and a timeout return "listo". Only Cancel returns Nothing.
    ''' </summary>
    Public Shared Function Start(ByVal URLAux1 As String, ByVal visibleAux1 As Boolean, ByVal pruebaAux1 As String, ByVal NHOP1aux As String, ByVal TOUT1aux As String) As String
        Dim frm As New BSWTracerout(URLAux1, visibleAux1, pruebaAux1, NHOP1aux, TOUT1aux)
        'Test's must has an Ok result
        If (frm.ShowDialog() = DialogResult.OK) Then

            Return "listo"
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Appends one "key=value" line per result to BSWVars.RET, in this fixed order. Each key is
    ''' read from the TCT section under TCT_&lt;prueba&gt;_RESULT_&lt;name&gt;.
    ''' </summary>
    Private Sub generateData()
        ' TRAER DATOS DEL LOG
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_AVG", -1) + "=" + Me.AVG + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_HOPS", -1) + "=" + Me.HOPS + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_LOOPS", -1) + "=" + Me.LOOPS + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_MAX", -1) + "=" + Me.MAX + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_TMO", -1) + "=" + Me.TMO + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_TOTAL", -1) + "=" + Me.TOTAL + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_ROUTE", -1) + "=" + Me.ROUTE + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_HOPX", -1) + "=" + Me.HOPX + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_HOPOK", -1) + "=" + Me.HOPOK + vbCrLf
        BSWVars.RET = BSWVars.RET + BSWVars.INI.GetString("TCT", "TCT_" + prueba + "_RESULT_FIN", -1) + "=" + Me.FIN + vbCrLf
    End Sub
    ''' <summary>
    ''' The timeout path sets TMO "0", then publishes and closes with OK just like a normal end.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick

        Timer1.Stop()
        Try

            TraceRunning = False

            ' RECOLECTAR Y PUBLICAR DATOS
            Try
                TMO = "0"
                ' TRAER DATOS DEL LOG
                generateData()
                BSWPostData.PostData()
            Catch ex As Exception

            End Try

            ' SALIR
            DialogResult = Windows.Forms.DialogResult.OK
            Close()

        Catch ex As Exception

        End Try

    End Sub

End Class
