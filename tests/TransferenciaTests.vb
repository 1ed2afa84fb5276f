Imports System.Data

''' <summary>frmLive as Timer1_Tick runs it, against the SQL Server and Live service stand-ins.</summary>
Public Class TransferenciaTests

    ''' <summary>
    ''' The placeholders are {0} for the table, {1} for the cupom and {2} for the total. Till 2, the
    ''' date and loja 1 are fixed to match the rows that Fila queues.
    ''' </summary>
    Const Receita As String = "INSERT INTO [{0}] ([Nº Cupom], [Nº Caixa], [Data Caixa], [Loja], [Valor Total]) VALUES ({1}, 2, '2026-12-05', 1, {2})"

    ''' <summary>
    ''' cupom and computador go into the SQL as literals, so the callers pass quotes or NULL
    ''' themselves. The date, till 2 and loja 1 match those in Receita.
    ''' </summary>
    Private Shared Sub Fila(ByVal cupom As String, ByVal computador As String, Optional ByVal cancelado As Integer = 0, Optional ByVal reenvio As Integer = 0)
        ComCLS.RetornaDataSet(ComCLS.ConexaoDados, "INSERT INTO [Live] VALUES (" & cupom & ", " & computador & ", " & cancelado & ", " & reenvio & ", '2026-12-05', 2, 1, 33)", False)
    End Sub

    Private Shared Function Tabela(ByVal con As String, ByVal sql As String) As DataTable
        Return ComCLS.RetornaDataSet(con, sql, False).Tables(0)
    End Function

    ''' <summary>One run as Timer1_Tick starts it; no message box may come up.</summary>
    Private Shared Function Roda(ByVal f As FRM_Live) As Boolean
        Dim resultado As Boolean
        ' An empty list of texts asserts that no message box appeared during the run.
        Assert.Equal(New String() {}, Mensagens(Sub() resultado = CBool(Chama(f, "frmLive"))))
        ' Whatever the result, a run must leave the Live row of Status marked as not running.
        Assert.False(CBool(Tabela(ComCLS.ConexaoDados, "SELECT [Executando] FROM [Status] WHERE [Nome] = 'Live'").Rows(0)(0)))
        Return resultado
    End Function

    Private Shared Function Recebido(ByVal cupom As Integer) As DataSet
        ' Cupom 0 uses "0_0" in place of the date and till parts. Every other cupom carries the
        ' date and till that Fila queues.
        Dim arquivo As String = IO.Path.Combine(Recibos, "TESTE_1_" & If(cupom = 0, "0_0", "20261205_2") & "_" & cupom & ".xml")
        ' Returning Nothing for an unsent receipt lets the tests assert its absence.
        If Not IO.File.Exists(arquivo) Then Return Nothing
        Dim ds As New DataSet
        ds.ReadXml(arquivo)
        Return ds
    End Function

    <Fact>
    Sub TillReceiptIsSentAndTakenOffTheQueue()
        Using f As FRM_Live = NovoForm()
            Limpa(f)
            ' The receipt and its product line exist only in the till database, so they must be
            ' read from there.
            ComCLS.RetornaDataSet(Caixa(f), String.Format(Receita, "Caixa Local", 7, 20) & " INSERT INTO [Produto Local] ([Nº Cupom], [Nome Produto]) VALUES (7, 'CAFE')", False)
            Fila("7", "'localhost'")
            Assert.True(Roda(f))
            Dim ds As DataSet = Recebido(7)
            Assert.Equal(7, ds.Tables.Count)
            Assert.Equal("CAFE", ds.Tables(1).Rows(0)("Nome Produto"))
            ' A sent receipt is flagged in Caixa Local, and its queue row is deleted.
            Assert.True(CBool(Tabela(Caixa(f), "SELECT [Live] FROM [Caixa Local]").Rows(0)(0)))
            Assert.Empty(Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Live]").Rows)
        End Using
        ' With no URL setting the user and password go to the service's default endpoint, over HTTPS.
        Assert.StartsWith("https://", New Global.Live.Live.Service.Live().Url)
    End Sub

    <Fact>
    Sub ConsolidatedResentAndCancelledReceiptsInOrderWhileIncompleteRowsStay()
        Using f As FRM_Live = NovoForm()
            Limpa(f)
            ' The central database holds receipt 7 at 40 and the till holds it at 20. The resend
            ' flag must make the run read 7 from the central database.
            ComCLS.RetornaDataSet(ComCLS.ConexaoDados, String.Format(Receita, "Caixa", 8, 30) & " " & String.Format(Receita, "Caixa", 7, 40), False)
            ComCLS.RetornaDataSet(Caixa(f), String.Format(Receita, "Caixa Local", 7, 20), False)
            Fila("8", "'localhost'")
            Fila("7", "'localhost'", reenvio:=1)
            ' One queue row lacks a computer and one lacks a cupom. They are neither sent nor
            ' removed, which leaves the two rows counted below.
            Fila("9", "NULL")
            Fila("NULL", "'localhost'")
            Assert.True(Roda(f))
            Assert.Equal(30D, CDec(Recebido(8).Tables(0).Rows(0)("Valor Total")))
            Assert.Equal(40D, CDec(Recebido(7).Tables(0).Rows(0)("Valor Total")))
            Assert.Equal(2, Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Caixa] WHERE [Live] = 1").Rows.Count)
            Assert.Equal(2, Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Live]").Rows.Count)

            ComCLS.RetornaDataSet(ComCLS.ConexaoDados, "DELETE FROM [Live]", False)
            ' A queue entry marked cancelled leaves no receipt file for 8, and its row still
            ' leaves the queue.
            Fila("8", "'localhost'", cancelado:=1)
            Assert.True(Roda(f))
            Assert.Null(Recebido(8))
            Assert.Empty(Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Live]").Rows)
        End Using
    End Sub

    <Fact>
    Sub RunStopsForARunningTillOrAnUnreachableOne()
        Using f As FRM_Live = NovoForm()
            Limpa(f)
            ' A Status row flagged 1 stops the run with False, and the queue row stays.
            ComCLS.RetornaDataSet(ComCLS.ConexaoDados, "INSERT INTO [Status] VALUES ('CAIXA01', 1, '2026-12-05')", False)
            Fila("7", "'localhost'")
            Assert.False(Roda(f))
            Assert.Equal(1, Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Live]").Rows.Count)

            ComCLS.RetornaDataSet(ComCLS.ConexaoDados, "DELETE FROM [Status] WHERE [Nome] = 'CAIXA01' DELETE FROM [Live]", False)
            ' The unreachable till stops the run, so neither row is sent and no receipt file
            ' appears.
            Fila("6", "'localhost,1'")
            Fila("7", "'localhost'")
            Assert.False(Roda(f))
            Assert.Equal(2, Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Live]").Rows.Count)
            Assert.Empty(IO.Directory.GetFiles(Recibos))
        End Using
    End Sub

    <Fact>
    Sub IdleHeartbeatOnTheThirdEmptyRunAndTheLog()
        ' This is a temporary copy of Live.ini with logging turned on. It is set only after
        ' NovoForm, because NovoForm points arqConfig at the base Live.ini.
        Dim config As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(config, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Live.ini")).Replace("Log=0", "Log=1"))
        ' Under Mono, Live's log path C:\Ms\SelleRioNet\logLive.txt is this folder below the working folder.
        IO.Directory.CreateDirectory("C:/Ms/SelleRioNet")
        ' Deleting any earlier log leaves only this run's lines to compare.
        IO.File.Delete("C:/Ms/SelleRioNet/logLive.txt")
        Using f As FRM_Live = NovoForm()
            Limpa(f)
            ComCLS.arqConfig = config
            Assert.True(Roda(f))
            ' The last word of each log line is the step marker, and the markers must appear in
            ' this order.
            Assert.Equal({"0.0", "1.0", "1.1", "1.2", "1.3", "1.4", "1.5", "1.6"}, IO.File.ReadAllLines("C:/Ms/SelleRioNet/logLive.txt").Select(Function(l) l.Substring(l.LastIndexOf(" ") + 1)))
            Assert.True(Roda(f))
            ' Neither of the first two empty runs sends anything. The third sends a cupom 0
            ' receipt of seven tables.
            Assert.Null(Recebido(0))
            Assert.True(Roda(f))
            Assert.Equal(7, Recebido(0).Tables.Count)
            Assert.Empty(Tabela(ComCLS.ConexaoDados, "SELECT * FROM [Live]").Rows)
            ' The count is back at 1 after the third empty run.
            Assert.Equal(1, Campo(f, "NumeroCount"))
        End Using
        IO.File.Delete(config)
    End Sub

End Class
