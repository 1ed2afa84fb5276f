' Runs a tray-resident sync loop that moves pending sales receipts from the register computers
' into the back-office database. The constructor checks the license and takes a single-instance
' lock file. It then loads configuration and chooses between a maximized window and a hidden tray
' icon. Timer1 drives frmLive, which stops both timers and reads the pending queue; for each row
' it picks the source tables, fetches the receipt as a batch of result sets, sends it, marks it on
' the source and removes it from the queue. Timer2 only counts down the seconds shown in the
' status box, and each cycle restarts both timers in its Finally block.
Imports ClassesSelleRioNet
Partial Public Class FRM_Live

    ''' <summary>
    ''' Entry point; the STAThread attribute gives the UI thread the single-threaded apartment that
    ''' Windows Forms expects.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New FRM_Live)
    End Sub

    Private WithEvents NotifyIcon As NotifyIcon
    ''' <summary>
    ''' Loaded from Live.ico in the executable's own folder while the form is being constructed, so
    ''' the file must be there for the form to start.
    ''' </summary>
    Private mLiveIcon As New Icon(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\Live.ico")
    ''' <summary>
    ''' Upper bound 2, so three entries, filled in tray-menu order by Initializenotifyicon.
    ''' </summary>
    Private mMenuItems(2) As MenuItem
    ''' <summary>
    ''' Idle-cycle counter shared by reference with ValidaCupom, which increments it while it is
    ''' below the configured idle limit, and ZeraCount, which resets it to 1 whenever a queued
    ''' receipt is processed.
    ''' </summary>
    Private NumeroCount As Integer = 1

    Sub New()
        MyBase.New()
        InitializeComponent()

        ' The license string decides whether startup continues: blank means no license file, a
        ' value starting with "Erro" is an error text shown as is, and anything else is passed to
        ' ValidaLicense. Each rejection uses End, which stops the process at once instead of
        ' returning from the constructor.
        Dim GER As New ClasseSegurancaInterna
        Dim TMPCod As String = GER.VerificaSeguranca
        If Trim(TMPCod) = "" Then
            MsgBox("Arquivo de licença não encontrado !", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Licença")
            Application.Exit()
            End
        ElseIf Mid(TMPCod, 1, 4) = "Erro" Then
            MsgBox(TMPCod, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Licença")
            Application.Exit()
            End
        End If

        If Not ValidaLicense(TMPCod) Then
            End
        End If

        ' Locking Live.txt acts as the single-instance guard; it runs only after the license
        ' checks pass, and if another copy already holds the lock this one ends.
        If Not Util.File.tranca("c:\ms\sellerionet\Live.txt") Then
            MsgBox("Outra instância do aplicativo [Live] está em execução !", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ComCLS.paf_nome)
            End
        End If

        ' Only a warning; a reseller license still lets startup continue.
        If Licenca_Revenda = True Then
            MsgBox("Este aplicativo é de uso EXCLUSIVO para revendedores. Esta versão não pode ser comercializada. O uso em clientes para demo por mais de 3 dias uteis caracteriza PIRATARIA. Em caso de dúvidas denuncie: 11-5555-0100", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ComCLS.paf_nome)
        End If

        ' Configuration must load here because later steps read ComCLS.arqConfig and the ComCLS
        ' connection settings; a failed load ends the process.
        If Not ComCLS.ConfiguracaoTeltaBex(True) Then
            End
        End If


        ' Minimizado defaults to "1", so any value other than "0", including a missing key, starts
        ' hidden in the tray. Only that path creates the tray icon, so in window mode NotifyIcon
        ' stays Nothing.
        If ComCLS.CampoLeINI("Live", "Minimizado", "1", ComCLS.arqConfig) = "0" Then
            Me.WindowState = FormWindowState.Maximized
        Else
            Me.WindowState = FormWindowState.Minimized
            Call Initializenotifyicon()
            Me.Hide()
        End If
    End Sub

    Private Sub FRM_Live_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Starting the timers here resets the countdown display; the first tick uses whatever
            ' interval Timer1 already has, and Timer1_Tick then aligns it to Tempo_Live. An error
            ' is swallowed and leaves the timers off.
            Call TempoOFF(False)

        Catch ex As Exception


        End Try
    End Sub

    ''' <summary>
    ''' Builds the tray icon and its three-item context menu; the constructor calls it only in tray
    ''' mode.
    ''' </summary>
    Private Sub Initializenotifyicon()
        Try
            NotifyIcon = New NotifyIcon
            NotifyIcon.Icon = mLiveIcon
            'You must associate an icon to be able to show it.
            NotifyIcon.Text = "Live (Sellerio.net)"
            NotifyIcon.Visible = True
            ' The tray menu: Reenviar, which just shows a message, then show the window and leave Live.
            mMenuItems(0) = New MenuItem("&Reenviar", AddressOf CupomReenvio)
            mMenuItems(1) = New MenuItem("&Mostrar", AddressOf ShowFormSelect)
            mMenuItems(2) = New MenuItem("&Sair", AddressOf ExitSelect)
            Dim NotifyIconMenu As New ContextMenu(mMenuItems)
            NotifyIcon.ContextMenu = NotifyIconMenu

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Brings a hidden tray-mode window back and maximizes it; the tray icon stays visible.
    ''' </summary>
    Private Sub ShowFormSelect(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Me.Show()
            Me.WindowState = FormWindowState.Maximized
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Timers are stopped before the confirmation box so no cycle starts while the question is
    ''' open; answering No restarts them through TempoOFF(False), which also resets the progress bar
    ''' and countdown.
    ''' </summary>
    Private Sub ExitSelect(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call TempoOFF(True)
        Try
            If MsgBox("Deseja encerrar o Live ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Live") = MsgBoxResult.Yes Then
                Call FrmClose()
            Else
                Call TempoOFF(False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CupomReenvio(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            MsgBox("Função não disponível !", MsgBoxStyle.Exclamation, "Live")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' In window mode the tray icon was never created, so the form closes without touching it; in
    ''' tray mode the icon is hidden first so it does not linger in the notification area after
    ''' exit.
    ''' </summary>
    Private Sub FrmClose()
        Try
            If ComCLS.CampoLeINI("Live", "Minimizado", "1", ComCLS.arqConfig) = "0" Then
                Me.Close()
                Exit Sub
            End If
            NotifyIcon.Visible = False
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' OFF = True stops both timers; OFF = False resets the bar, writes the full wait in seconds
    ''' into the status text and restarts them. Example: a Tempo_Live of 30000 ms shows " Tempo:
    ''' 30", which Timer2_Tick then counts down.
    ''' </summary>
    Private Sub TempoOFF(ByVal OFF As Boolean)
        Try
            If OFF = True Then
                Timer1.Enabled = False
                Timer2.Enabled = False
            Else
                pbStatus.Value = 0
                Me.gbStatus.Text = " Tempo: " & C_dblCampo(Tempo_Live) / 1000

                Timer1.Enabled = True
                Timer2.Enabled = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Both branches run a cycle; the Else branch first copies Tempo_Live into the interval so
    ''' later ticks follow the configured period, e.g. a designer interval other than 30000 is
    ''' replaced by 30000 on the first tick. A value below 1 makes the Interval setter throw, and
    ''' the empty Catch then skips the cycle.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If C_dblCampo(CStr(Timer1.Interval)) = C_dblCampo(Tempo_Live) Then
                Call frmLive()
            Else
                Timer1.Interval = CInt(Tempo_Live)
                Call frmLive()
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' With no computer name, or when TableComp asks for the back-office tables, the default ComCLS
    ''' connection is used. Otherwise a connection to that register computer is built with the
    ''' shared database name and credentials, e.g. "CAIXA1" gives "data source=CAIXA1;database=...".
    ''' Pooling is off, so every open is a new physical connection. An exception leaves the result
    ''' as Nothing.
    ''' </summary>
    Private Function StringConexao(Optional ByVal NomeComputador As String = "", Optional ByVal TableComp As Boolean = False) As String
        Try
            If Trim(NomeComputador) = "" Or TableComp Then
                StringConexao = ComCLS.ConexaoDados
            Else
                StringConexao = "data source=" & NomeComputador & ";database=" & ComCLS.BancoDados & "; UID=" & ComCLS.UsuarioDados & "; pwd=" & ComCLS.SenhaDados & ";Pooling = false;"
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' dsC is ByRef, so the caller's variable is replaced by the DataSet from RetornaDataSet, and
    ''' the freshly created DataSet is overwritten at once. True means only that RetornaDataSet
    ''' returned without throwing.
    ''' </summary>
    Private Function RetornaConsulta(ByRef dsC As Data.DataSet, ByVal StringConexao As String, ByVal QueryCmd As String) As Boolean
        RetornaConsulta = False
        Try
            dsC = New Data.DataSet
            dsC = ComCLS.RetornaDataSet(StringConexao, QueryCmd, False)
            RetornaConsulta = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Disposes the set but leaves the caller's variable pointing at it; a Nothing argument still
    ''' returns True.
    ''' </summary>
    Private Function ZeraConsulta(ByRef dsC As Data.DataSet) As Boolean
        ZeraConsulta = False
        Try
            If Not (dsC Is Nothing) Then dsC.Dispose()
            ZeraConsulta = True
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Sets TableComp, which later selects both the connection and the table names: True reads the
    ''' back-office tables through the default connection, False reads the Local tables on the
    ''' register computer. Resend rows always get True and receipt 0 always gets False. Otherwise a
    ''' receipt found in [Caixa Local] on that computer gives False, and one not found gives True.
    ''' Only a failed lookup returns False and aborts the cycle; an exception returns True with
    ''' TableComp unchanged.
    ''' </summary>
    Private Function ValidaComputador(ByVal StringConexao As String, ByVal NumeroCupom As String, ByRef TableComp As Boolean, ByVal CupomReenvio As Boolean) As Boolean
        ValidaComputador = True
        Try
            If CupomReenvio Then
                TableComp = True
                Exit Function
            End If
            If C_dblCampo(NumeroCupom) = 0 Then
                TableComp = False
                Exit Function
            End If
            ' This lookup reports its result through the shared ComCLS.Retorno1, which the check
            ' below reads; a blank value means no local row.
            If Not ComCLS.CampoOptional(StringConexao, "SELECT [Nº Cupom] FROM [Caixa Local] WHERE [Nº Cupom] = " & C_numCampo(NumeroCupom), False, True, "Nº Cupom") Then
                ValidaComputador = False
                Exit Function
            End If
            If Trim(ComCLS.Retorno1) <> "" Then
                TableComp = False
                Exit Function
            End If
            TableComp = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Logging is off unless Live/Log is "1". Each call reads the whole log file and writes it back
    ''' with the new entry appended, so the cost of a call grows with the file. A failed write
    ''' returns False, and an exception is shown in a message box.
    ''' </summary>
    Private Function logLive(ByVal msg As String) As Boolean
        logLive = False
        Try
            If ComCLS.ReadConfig("Live", "Log", "0", ComCLS.arqConfig) = "1" Then
                Dim fileName As String = "C:\Ms\SelleRioNet\logLive.txt"
                Dim txtLog As String = ComCLS.ReaderFileIO(fileName, True)
                If Not ComCLS.WriteFileIO(fileName, txtLog & Now() & ": " & Space(1) & msg, True) Then
                    logLive = False
                    Exit Function
                End If
            End If
            logLive = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' One transfer cycle. Both timers are stopped first because FrmBAR pumps messages with
    ''' DoEvents, and a Timer1 tick delivered then would start a second cycle inside this one. The
    ''' Finally block clears the running status and restarts the timers on every exit, including
    ''' each early Exit Function. The numbered logLive calls record the last step reached.
    ''' </summary>
    Private Function frmLive() As Boolean
        frmLive = False
        Call TempoOFF(True)
        Try
            Dim dsCaixa As DataSet
            Dim dsCupom As DataSet
            Dim Contador As Integer
            Dim TableComp As Boolean = False

            logLive("0.0")

            ' Resets the bar and status text; dsCaixa is still Nothing here, and the first-call
            ' branch does not use it.
            If Not FrmBAR(True, dsCaixa) Then
                Exit Function
            End If

            logLive("1.0")

            ' Valida se existe algum caixa executando
            If ComCLS.CampoCaixaRuning(StringConexao(), False) Then
                ' A register still running makes the whole cycle wait for the next tick; nothing
                ' is read or changed, though the Finally block still runs AppOFF.
                frmLive = False
                Exit Function
            End If
            logLive("1.1")


            ' Marks this application as running with the current time; AppOFF in the Finally block
            ' clears that mark.
            If Not ComCLS.TableLiveStatus(StringConexao(), True, False, Now) Then
                frmLive = False
                Exit Function
            End If
            logLive("1.2")

            ' Coleta no banco local, todos os cupons aguardando transferência
            If Not RetornaConsulta(dsCaixa, StringConexao(), "Execute Table_Live_Select") Then frmLive = False : Exit Function
            ' The queue just read is dsCaixa.Tables(0); every later step reads row fields from
            ' that table by column name.
            logLive("1.3")


            ' Evento para validar as datas do caixa local e do caixa de retaguarda
            If Not ValidaCupom(dsCaixa, NumeroCount) Then frmLive = False : Exit Function
            ' ValidaCupom may have replaced dsCaixa with a re-read queue that now holds a row for
            ' receipt 0, so the loop below works on the set as it stands after that call.
            logLive("1.4")

            ' Any failure inside the loop leaves the cycle at once. A queue row is deleted only
            ' after its transfer and source update succeed, so the failed row and all later ones
            ' stay queued for the next cycle.
            For Contador = 0 To dsCaixa.Tables(0).Rows.Count - 1
                logLive("1.4.1")

                ' Rows lacking a receipt number or a computer name are skipped and not deleted, so
                ' they remain in the queue.
                If Not IsDBNull(dsCaixa.Tables(0).Rows(Contador)("Nº Cupom")) And _
                    Not IsDBNull(dsCaixa.Tables(0).Rows(Contador)("Nome Computador")) Then

                    logLive("1.4.1.1")

                    ' Zera a variável de tempo ocioso
                    If Not ZeraCount(NumeroCount, True) Then frmLive = False : Exit Function
                    logLive("1.4.1.2")

                    ' Evento para montar a barra de processamento
                    If Not FrmBAR(False, dsCaixa, Contador) Then frmLive = False : Exit Function
                    logLive("1.4.1.3")

                    ' Efetua a conexão ao servidor de retaguarda equivalente a transferência
                    If Not ValidaConexao(StringConexao(CStr(dsCaixa.Tables(0).Rows(Contador)("Nome Computador")))) Then frmLive = False : Exit Function
                    ' The register computer's connection, built from its Nome Computador, has been
                    ' checked; ValidaComputador next decides TableComp for this row.
                    logLive("1.4.1.4")

                    ' Valida qual o banco de dados será coletado os cupons para transferencia
                    If Not ValidaComputador(StringConexao(CStr(dsCaixa.Tables(0).Rows(Contador)("Nome Computador"))), _
                         CStr(dsCaixa.Tables(0).Rows(Contador)("Nº Cupom")), TableComp, CBool(dsCaixa.Tables(0).Rows(Contador)("Reenvio"))) Then
                        frmLive = False
                        Exit Function
                    End If
                    logLive("1.4.1.5")


                    ' Remonta a stringquery para buscar os dados a serem transferidos
                    If Not RetornaConsulta(dsCupom, StringConexao(CStr(dsCaixa.Tables(0).Rows(Contador)("Nome Computador")), TableComp), FrmQuery(dsCaixa.Tables(0).Rows(Contador)("Nº Cupom"), _
                        dsCaixa.Tables(0).Rows(Contador)("Data Caixa"), CBool(dsCaixa.Tables(0).Rows(Contador)("Cancelado")), _
                        dsCaixa.Tables(0).Rows(Contador)("Nº Caixa"), dsCaixa.Tables(0).Rows(Contador)("Nº Loja"), TableComp)) Then
                        frmLive = False
                        Exit Function
                    End If
                    logLive("1.4.1.6")

                    ' Index 6 is the summary SELECT that FrmQuery appends after six receipt
                    ' SELECTs in either branch; if it has no rows, the cycle stops with this row
                    ' still queued.
                    If dsCupom.Tables(6).Rows.Count = 0 Then
                        frmLive = False
                        Exit Function
                    End If
                    logLive("1.4.1.7")

                    ' Se for um cupom de cancelamento roda a rotina inversa de remoção dos dados
                    If Not ComLive.TablesCupomGeral(dsCupom, ComCLS.ConfigLicenca, CBool(dsCaixa.Tables(0).Rows(Contador)("Cancelado")), _
                        User_Live, Pass_Live, ComCLS.ConfigVersao, ComCLS.ConfigRelease, ComCLS.ConfigLoja) Then
                        frmLive = False
                        Exit Function
                    End If
                    logLive("1.4.1.8")

                    ' dsCupom is disposed before the queue is updated; RetornaConsulta fills the
                    ' variable again for the next row.
                    If Not ZeraConsulta(dsCupom) Then frmLive = False : Exit Function
                    ' Order matters: the source row is updated on the same connection and
                    ' TableComp choice used to read it, and only then is the queue row deleted
                    ' through the default connection. An interruption between these steps leaves
                    ' the row queued, so it is sent again.
                    logLive("1.4.1.9")

                    ' Uma vez transferido o registro, atualiza o registro de live para coletar os dados
                    If Not ComCLS.TableLiveUpdate(StringConexao(CStr(dsCaixa.Tables(0).Rows(Contador)("Nome Computador")), TableComp), CStr(dsCaixa.Tables(0).Rows(Contador)("Nº Cupom")), True, TableComp, False, _
                        CStr(dsCaixa.Tables(0).Rows(Contador)("Nº Caixa")), CStr(dsCaixa.Tables(0).Rows(Contador)("Data Caixa")), CStr(dsCaixa.Tables(0).Rows(Contador)("Nº Loja"))) Then
                        frmLive = False
                        Exit Function
                    End If
                    logLive("1.4.1.10")

                    ' Uma vez transferido o registro, apaga o registro de live
                    If Not ComCLS.TableLiveDelete(StringConexao(), dsCaixa.Tables(0).Rows(Contador)("Nº Cupom"), False, dsCaixa.Tables(0).Rows(Contador)("Nº Caixa"), dsCaixa.Tables(0).Rows(Contador)("Data Caixa"), dsCaixa.Tables(0).Rows(Contador)("Nº Loja"), CBool(dsCaixa.Tables(0).Rows(Contador)("Reenvio"))) Then
                        frmLive = False
                        Exit Function
                    End If
                End If
            Next Contador
            logLive("1.5")

            ' dsCaixa is disposed once all rows are done; the cycle reports True only when that
            ' succeeds.
            If ZeraConsulta(dsCaixa) Then
                frmLive = True
            Else
                frmLive = False
            End If

        Catch ex As Exception
            ' The error is logged when logging is on and is also shown in a message box, which
            ' blocks until dismissed with both timers still off.
            Call logLive("Exception: " & ex.Message)
            MsgBox(ex.Message)
        Finally
            Call logLive("1.6")
            ' AppOFF clears the running mark set by TableLiveStatus above, then TempoOFF restarts
            ' both timers and the countdown.
            Call AppOFF()
            Call TempoOFF(False)
        End Try
    End Function

    ''' <summary>
    ''' True only when TableLiveStatus clears the running mark on the default connection; an
    ''' exception returns False.
    ''' </summary>
    Private Function AppOFF() As Boolean
        AppOFF = False
        Try
            If ComCLS.TableLiveStatus(StringConexao(), False, False, "") Then
                AppOFF = True
                Exit Function
            End If
            AppOFF = False
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' yesCount True resets the counter to 1; otherwise it is incremented. The result is always
    ''' True.
    ''' </summary>
    Private Function ZeraCount(ByRef itemCount As Integer, Optional ByVal yesCount As Boolean = False) As Boolean
        ZeraCount = True
        Try
            If yesCount Then
                itemCount = 1
            Else
                itemCount += 1
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' While the counter is below Live/Tempo Ocioso (default 3), it is only incremented. Once it
    ''' reaches the limit with an empty queue, a row for receipt 0 is inserted and the queue is read
    ''' again into the caller's set. Example with the default: cycles with counter 1 and 2 raise it
    ''' to 2 and 3, the third empty cycle inserts the row, and processing that row resets the
    ''' counter to 1.
    ''' </summary>
    Private Function ValidaCupom(ByRef dsC As Data.DataSet, ByRef itemCount As Integer) As Boolean
        ValidaCupom = True
        Try
            If C_dblCampo(CStr(itemCount)) < C_dblCampo(ComCLS.ReadConfig("Live", "Tempo Ocioso", "3", ComCLS.arqConfig)) Then
                Call ZeraCount(itemCount)
            ElseIf dsC.Tables(0).Rows.Count <> 0 Then
                ValidaCupom = True
            Else
                ' A failed insert or re-read makes ValidaCupom False, which aborts the cycle.
                If Not ComCLS.TableLiveInsert(StringConexao(), 0, ComCLS.ServidorDados, False, False, Now.Date, 0, 0, False, 0) Then
                    ValidaCupom = False
                    Exit Function
                End If
                If Not ZeraConsulta(dsC) Then ValidaCupom = False : Exit Function
                If Not RetornaConsulta(dsC, StringConexao(), "Execute Table_Live_Select") Then ValidaCupom = False
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' First = True resets the bar before the queue is read; otherwise row x of dsC sets the label
    ''' and percentage. Example: x = 1 of 4 rows shows "Cupom n | 2 de 4" and (2 / 4) * 100 = 50,
    ''' and the last row always gives 100. The first of 3 rows gives 33.33, which CInt rounds to 33.
    ''' </summary>
    Private Function FrmBAR(ByVal First As Boolean, Optional ByVal dsC As Data.DataSet = Nothing, Optional ByVal x As Integer = 0) As Boolean
        FrmBAR = False
        Try
            If First Then
                pbStatus.Value = 0
                Me.gbStatus.Text = " Capturando cupons"
                Call FrmEvento()
                FrmBAR = True
            Else


                Me.gbStatus.Text = " Cupom " & dsC.Tables(0).Rows(x)("Nº Cupom") & " | " & x + 1 & " de " & dsC.Tables(0).Rows.Count
                pbStatus.Value = CInt(((x + 1) / dsC.Tables(0).Rows.Count) * 100)
                Call FrmEvento()

                FrmBAR = True
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Lets the form repaint the status text and bar during the cycle's otherwise blocking loop. It
    ''' also processes pending input and timer messages, which is why the timers are off while a
    ''' cycle runs.
    ''' </summary>
    Private Sub FrmEvento()
        Try
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lowers the status text by one per Timer2 tick, but only while it reads " Tempo: " followed
    ''' by a number; during a cycle the text is a progress message and is left alone. Example: "
    ''' Tempo: 30" becomes " Tempo: 29", and a whole number stops at 0. The countdown is display
    ''' only; Timer1 starts cycles on its own schedule.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Try
            If IsNumeric(Replace(Me.gbStatus.Text, " Tempo: ", "")) Then
                If C_dblCampo(Replace(Me.gbStatus.Text, " Tempo: ", "")) <> 0 Then
                    Me.gbStatus.Text = " Tempo: " & C_dblCampo(Replace(Me.gbStatus.Text, " Tempo: ", "")) - 1
                End If
            End If

        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Hides the tray icon on any close; in window mode NotifyIcon is Nothing, and the resulting
    ''' exception is caught by the empty Catch.
    ''' </summary>
    Private Sub FRM_Live_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            NotifyIcon.Visible = False

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds one batch of SELECT statements for a receipt. frmLive reads the result as one table
    ''' per SELECT, in order, so the order and count of the SELECTs fix the table indexes. A
    ''' cancelled receipt yields six key-only SELECTs; otherwise six data SELECTs read [Caixa],
    ''' [Produto], [Comissões], [Descontos], [Conta Corrente Assinada] and [Contra Vales Emitidos].
    ''' Both branches then add the summary SELECT, which lands at index 6.
    ''' </summary>
    Private Function FrmQuery(ByVal NumeroCupom As String, ByVal DayCaixa As String, ByVal CupomDel As Boolean, ByVal NumeroCaixa As String, ByVal NumeroLoja As String, ByVal TableComp As Boolean) As String
        Call ComCLS.EmBranco(FrmQuery)
        Try
            If CupomDel = True Then
                ' Nas linhas abaixo estamos pegando todos os campos chaves para popular a tabela
                ' "Tickets cancelados" para fazer o delete complementar quando o arquivo passar pelo batchzip

                FrmQuery &= " SELECT " & C_numCampo(NumeroCupom) & " as [Nº Cupom], " & _
                                    C_numCampo(NumeroCaixa) & " as [Nº Caixa], " & _
                                    C_dateCampo(DayCaixa) & " as [Data Caixa], " & _
                                    C_numCampo(NumeroLoja) & " as [Loja]"

                ' Repeating the same key SELECT gives this branch the same six tables before the
                ' summary as the data branch.
                FrmQuery &= " SELECT " & C_numCampo(NumeroCupom) & " as [Nº Cupom], " & _
                                    C_numCampo(NumeroCaixa) & " as [Nº Caixa], " & _
                                    C_dateCampo(DayCaixa) & " as [Data Caixa], " & _
                                    C_numCampo(NumeroLoja) & " as [Loja]"

                FrmQuery &= " SELECT " & C_numCampo(NumeroCupom) & " as [Nº Cupom], " & _
                                    C_numCampo(NumeroCaixa) & " as [Nº Caixa], " & _
                                    C_dateCampo(DayCaixa) & " as [Data Caixa], " & _
                                    C_numCampo(NumeroLoja) & " as [Loja]"

                FrmQuery &= " SELECT " & C_numCampo(NumeroCupom) & " as [Nº Cupom], " & _
                                    C_numCampo(NumeroCaixa) & " as [Nº Caixa], " & _
                                    C_dateCampo(DayCaixa) & " as [Data Caixa], " & _
                                    C_numCampo(NumeroLoja) & " as [Loja]"

                FrmQuery &= " SELECT " & C_numCampo(NumeroCupom) & " as [Nº Cupom], " & _
                                    C_numCampo(NumeroCaixa) & " as [Nº Caixa], " & _
                                    C_dateCampo(DayCaixa) & " as [Data Caixa], " & _
                                    C_numCampo(NumeroLoja) & " as [Loja]"

                FrmQuery &= " SELECT " & C_numCampo(NumeroCupom) & " as [Nº Cupom], " & _
                                    C_numCampo(NumeroCaixa) & " as [Nº Caixa], " & _
                                    C_dateCampo(DayCaixa) & " as [Data Caixa], " & _
                                    C_numCampo(NumeroLoja) & " as [Loja]"
            Else
                ' Montagem da Query 
                '<<<<<< Caixa >>>>>
                FrmQuery &= " SELECT "
                FrmQuery &= "	 C.[Data Operação],"
                FrmQuery &= "	 C.[Valor Líquido],"
                FrmQuery &= "	 C.[Tipo Pagamento],"
                FrmQuery &= "	 C.[Nº Cupom],"
                FrmQuery &= "	 C.[Operador],"
                FrmQuery &= "	 C.[Valor Total],"
                FrmQuery &= "	 C.[Número Pessoas],"
                FrmQuery &= "	 C.[Período],"
                FrmQuery &= "	 C.[Mesa],"
                FrmQuery &= "	 C.[Sangria],"
                FrmQuery &= "	 C.[Loja],"
                FrmQuery &= "	 C.[Ticket],"
                FrmQuery &= "	 C.[Cartão],"
                FrmQuery &= "	 C.[Nº Caixa],"
                FrmQuery &= "	 C.[Data Caixa],"
                FrmQuery &= "	 C.[Repique],"
                FrmQuery &= "	 C.[Crédito Pendura],"
                FrmQuery &= "	 C.[Setor],"
                FrmQuery &= "	 C.[Valor Maior]"
                FrmQuery &= " FROM "
                ' TableComp picks the back-office table or its Local counterpart on the register.
                ' The back-office read also filters by register, date and store, while the Local
                ' read uses the receipt number alone; the same choice repeats in each section
                ' below.
                If TableComp Then
                    FrmQuery &= " [Caixa] C"
                Else
                    FrmQuery &= " [Caixa Local] C"
                End If
                FrmQuery &= " WHERE "
                FrmQuery &= "	 C.[Nº Cupom] = " & C_numCampo(NumeroCupom)
                If TableComp Then
                    FrmQuery &= " AND C.[Nº Caixa] = " & C_numCampo(NumeroCaixa) & _
                        " AND C.[Data Caixa] = " & C_dateCampo(DayCaixa) & _
                        " AND C.[Loja] = " & C_numCampo(NumeroLoja)
                End If
                '<<<<<<< Produto >>>>>
                FrmQuery &= " SELECT "
                FrmQuery &= "	 P.[Código Produto],"
                FrmQuery &= "	 P.[Nome Produto],"
                FrmQuery &= "	 P.[Data Operação],"
                FrmQuery &= "	 P.[Operador],"
                FrmQuery &= "	 P.[Quantidade],"
                FrmQuery &= "	 P.[Unidade],"
                FrmQuery &= "	 P.[Grupo],"
                FrmQuery &= "	 P.[Subgrupo],"
                FrmQuery &= "	 P.[Preço],"
                FrmQuery &= "	 P.[Nº Cupom],"
                FrmQuery &= "	 P.[Período],"
                FrmQuery &= "	 P.[Loja],"
                FrmQuery &= "	 P.[Garçom],"
                FrmQuery &= "	 P.[Nº Caixa],"
                FrmQuery &= "	 P.[Contador Inteiros],"
                FrmQuery &= "	 P.[Hora],"
                FrmQuery &= "	 P.[Data Caixa],"
                FrmQuery &= "	 P.[Nº Terminal],"
                FrmQuery &= "	 P.[Setor],"
                FrmQuery &= "	 P.[Preço Compra],"
                FrmQuery &= "	 P.[Dividido por],"
                FrmQuery &= "	 P.[Data/Hora Venda],"
                FrmQuery &= "	 P.[Operador Venda],"
                FrmQuery &= "	 P.[Data Venda],"
                FrmQuery &= "	 P.[1/3]"
                FrmQuery &= " FROM "
                If TableComp Then
                    FrmQuery &= " [Produto] P"
                Else
                    FrmQuery &= " [Produto Local] P"
                End If
                FrmQuery &= " WHERE "
                FrmQuery &= "	 P.[Nº Cupom] = " & C_numCampo(NumeroCupom)
                If TableComp Then
                    FrmQuery &= " AND P.[Nº Caixa] = " & C_numCampo(NumeroCaixa) & _
                        " AND P.[Data Caixa] = " & C_dateCampo(DayCaixa) & _
                        " AND P.[Loja] = " & C_numCampo(NumeroLoja)
                End If
                '<<<<<< Comissões >>>>>
                FrmQuery &= " SELECT "
                FrmQuery &= "	 C.[Código Vendedor],"
                FrmQuery &= "	 C.[Data/Hora Vencimento],"
                FrmQuery &= "	 C.[Nº Cupom],"
                FrmQuery &= "	 C.[Valor],"
                FrmQuery &= "	 C.[Operador],"
                FrmQuery &= "	 C.[Período],"
                FrmQuery &= "	 C.[Repique],"
                FrmQuery &= "	 C.[Entrega],"
                FrmQuery &= "	 C.[Balcão],"
                FrmQuery &= "	 C.[Loja],"
                FrmQuery &= "	 C.[Nº Caixa],"
                FrmQuery &= "	 C.[Data Caixa]"
                FrmQuery &= " FROM "
                If TableComp Then
                    FrmQuery &= " [Comissões] C"
                Else
                    FrmQuery &= " [Comissões Local] C"
                End If
                FrmQuery &= " WHERE "
                FrmQuery &= "	 C.[Nº Cupom] = " & C_numCampo(NumeroCupom)
                If TableComp Then
                    FrmQuery &= " AND C.[Nº Caixa] = " & C_numCampo(NumeroCaixa) & _
                        " AND C.[Data Caixa] = " & C_dateCampo(DayCaixa) & _
                        " AND C.[Loja] = " & C_numCampo(NumeroLoja)
                End If
                '<<<<<<< Descontos >>>>>
                FrmQuery &= " SELECT "
                FrmQuery &= "	 D.[Data Operação],"
                FrmQuery &= "	 D.[Valor Desconto],"
                FrmQuery &= "	 D.[Nº Cupom], "
                FrmQuery &= "	 D.[Operador], "
                FrmQuery &= "	 D.[Valor Total], "
                FrmQuery &= "	 D.[Número Pessoas], "
                FrmQuery &= "	 D.[Período], "
                FrmQuery &= "	 D.[Mesa], "
                FrmQuery &= "	 D.[Loja], "
                FrmQuery &= "	 D.[Data Caixa], "
                FrmQuery &= "	 D.[Nº Caixa], "
                FrmQuery &= "	 D.[Motivo], "
                FrmQuery &= "	 D.[Setor]"
                FrmQuery &= " FROM "
                If TableComp Then
                    FrmQuery &= " [Descontos] D"
                Else
                    FrmQuery &= " [Descontos Local] D"
                End If
                FrmQuery &= " WHERE "
                FrmQuery &= "	 D.[Nº Cupom] = " & C_numCampo(NumeroCupom)
                If TableComp Then
                    FrmQuery &= " AND D.[Nº Caixa] = " & C_numCampo(NumeroCaixa) & _
                        " AND D.[Data Caixa] = " & C_dateCampo(DayCaixa) & _
                        " AND D.[Loja] = " & C_numCampo(NumeroLoja)
                End If



                '<<<<<<< Conta Corrente Assinada >>>>>

                FrmQuery &= " SELECT "
                FrmQuery &= "	C.[Data Operação], "
                FrmQuery &= "	C.[Data Caixa], "
                FrmQuery &= "	C.[Entrada], "
                FrmQuery &= "	C.[Saida], "
                FrmQuery &= "	C.[Saldo], "
                FrmQuery &= "	C.[Nº Cupom], "
                FrmQuery &= "	C.[Nº Caixa], "
                FrmQuery &= "	C.[Loja], "
                FrmQuery &= "	C.[Período], "
                FrmQuery &= "	C.[Nº Caixa Unificado], "
                FrmQuery &= "	C.[Data Movimento] "
                FrmQuery &= " FROM "
                ' This table has no Local counterpart: the same table and the full key filter are
                ' used whatever TableComp is, over whichever connection frmLive chose.
                FrmQuery &= "	[Conta Corrente Assinada] C "
                FrmQuery &= " WHERE "
                FrmQuery &= "	 C.[Nº Cupom] = " & C_numCampo(NumeroCupom) & _
                            " AND C.[Nº Caixa] = " & C_numCampo(NumeroCaixa) & _
                            " AND C.[Data Caixa] = " & C_dateCampo(DayCaixa) & _
                            " AND C.[Loja] = " & C_numCampo(NumeroLoja)


                '<<<<<<< Contra Vales >>>>>
                FrmQuery &= " SELECT "
                FrmQuery &= "	 C.[Data/Hora],"
                FrmQuery &= "	 C.[Operador],"
                FrmQuery &= "	 C.[Valor],"
                FrmQuery &= "	 C.[Período],"
                FrmQuery &= "	 C.[Data Caixa],"
                FrmQuery &= "	 C.[Loja],"
                FrmQuery &= "	 C.[Nº Cupom],"
                FrmQuery &= "	 C.[Nº Caixa] "
                FrmQuery &= " FROM "
                If TableComp Then
                    FrmQuery &= " [Contra Vales Emitidos] C"
                Else
                    FrmQuery &= " [Contra Vales Emitidos Local] C"
                End If
                FrmQuery &= " WHERE "
                FrmQuery &= "	 C.[Nº Cupom] = " & C_numCampo(NumeroCupom)
                If TableComp Then
                    FrmQuery &= " AND C.[Nº Caixa] = " & C_numCampo(NumeroCaixa) & _
                        " AND C.[Data Caixa] = " & C_dateCampo(DayCaixa) & _
                        " AND C.[Loja] = " & C_numCampo(NumeroLoja)
                End If
            End If
            ' The summary is appended only when a query was built. It uses four-part names to read
            ' closed [Movimentação] rows on ComCLS.ServidorDados, giving a timestamp plus a value
            ' and a distinct count for rows with [Mesa], [Nº Cupom Balcão] or [Nº Cupom Entrega]
            ' above 0.
            If Trim(FrmQuery) <> "" Then
                FrmQuery &= " SELECT"
                FrmQuery &= " DISTINCT(GETDATE()) as [Data/Hora],"
                ' Each figure is SUM([Quantidade] * [Preço]) or COUNT(DISTINCT ...) over rows with
                ' [Encerrado] = 1, and ISNULL turns an empty match into 0. Example: closed rows 2
                ' x 10.00 and 1 x 5.00 on one [Mesa] give Valor Mesas 25.00 and Numero Mesas 1.
                FrmQuery &= " ISNULL((SELECT SUM([Quantidade] * [Preço]) FROM [" & ComCLS.ServidorDados & "].[" & ComCLS.BancoDados & "].dbo.[Movimentação] WHERE [Encerrado] = 1 AND [Mesa] > 0), 0) as [Valor Mesas],"
                FrmQuery &= " ISNULL((SELECT COUNT(DISTINCT([mEsa])) FROM [" & ComCLS.ServidorDados & "].[" & ComCLS.BancoDados & "].dbo.[Movimentação] WHERE [Encerrado] = 1 AND [Mesa] > 0), 0) as [Numero Mesas],"
                FrmQuery &= " ISNULL((SELECT SUM([Quantidade] * [Preço]) FROM [" & ComCLS.ServidorDados & "].[" & ComCLS.BancoDados & "].dbo.[Movimentação] WHERE [Encerrado] = 1 AND [Nº Cupom Balcão] > 0), 0) as [Valor Balcao],"
                FrmQuery &= " ISNULL((SELECT COUNT(DISTINCT([Nº Cupom Balcão])) FROM [" & ComCLS.ServidorDados & "].[" & ComCLS.BancoDados & "].dbo.[Movimentação] WHERE [Encerrado] = 1 AND [Nº Cupom Balcão] > 0), 0) as [Numero Balcao],"
                FrmQuery &= " ISNULL((SELECT SUM([Quantidade] * [Preço]) FROM [" & ComCLS.ServidorDados & "].[" & ComCLS.BancoDados & "].dbo.[Movimentação] WHERE [Encerrado] = 1 AND [Nº Cupom Entrega] > 0), 0) as [Valor Entregas],"
                FrmQuery &= " ISNULL((SELECT COUNT(DISTINCT([Nº Cupom Entrega])) FROM [" & ComCLS.ServidorDados & "].[" & ComCLS.BancoDados & "].dbo.[Movimentação] WHERE [Encerrado] = 1 AND [Nº Cupom Entrega] > 0), 0) as [Numero Entregas]"
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Only minimizes the window; unlike tray-mode startup, it neither hides the form nor creates
    ''' the tray icon.
    ''' </summary>
    Private Sub btnMinimizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimizar.Click
        Try
            Me.WindowState = FormWindowState.Minimized

        Catch ex As Exception

        End Try
    End Sub
End Class
