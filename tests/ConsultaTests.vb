Imports System.Data

Public Class ConsultaTests

    <Fact>
    Sub ValidaConexaoReachesOnlyAListeningServer()
        ' NovoForm gives the form as it stands once the licence check has passed and the
        ' configuration has been read; Using disposes it when the test ends.
        Using f As FRM_Live = NovoForm()
            Assert.True(ValidaConexao(Caixa(f)))
            ' "localhost,1" is SQL Server's host,port form for port 1, so ValidaConexao must
            ' return False for it rather than throw.
            Assert.False(ValidaConexao(CStr(Chama(f, "StringConexao", "localhost,1", False))))
        End Using
    End Sub

    <Fact>
    Sub FieldsAsFrmQueryWritesThem()
        ' The comma-decimal text comes back with its dot separator dropped and a decimal point in
        ' place of the comma, and a blank gives "0".
        Assert.Equal("1234.56", C_numCampo("1.234,56"))
        Assert.Equal("0", C_numCampo(" "))
        ' The date is quoted with its month and day left unpadded, and text that is not a date
        ' becomes an unquoted SQL null.
        Assert.Equal("'2026-12-5'", C_dateCampo(CStr(New Date(2026, 12, 5))))
        Assert.Equal("null", C_dateCampo("not a date"))
    End Sub

    <Fact>
    Sub FrmQueryReadsLocalOrConsolidatedTablesAndTheSummary()
        Using f As FRM_Live = NovoForm()
            Limpa(f)
            ' Both central receipts carry cupom 7 but on tills 2 and 3, so the value 99 must never
            ' appear for till 2.
            ComCLS.RetornaDataSet(ComCLS.ConexaoDados, "INSERT INTO [Caixa] ([Nº Cupom], [Nº Caixa], [Data Caixa], [Loja], [Valor Total]) VALUES (7, 2, '2026-12-05', 1, 10), (7, 3, '2026-12-05', 1, 99) " &
                "INSERT INTO [Movimentação] VALUES (2, 3.5, 1, 4, 0, 0), (1, 10, 1, 0, 8, 0)", False)
            ComCLS.RetornaDataSet(Caixa(f), "INSERT INTO [Caixa Local] ([Nº Cupom], [Nº Caixa], [Data Caixa], [Loja], [Valor Total]) VALUES (7, 2, '2026-12-05', 1, 20)", False)
            ' tableComp chooses both the database (central or till) and the tables that FrmQuery
            ' reads.
            Dim consulta = Function(tableComp As Boolean, cancelado As Boolean) ComCLS.RetornaDataSet(CStr(Chama(f, "StringConexao", "localhost", tableComp)),
                CStr(Chama(f, "FrmQuery", "7", CStr(New Date(2026, 12, 5)), cancelado, "2", "1", tableComp)), False)

            Dim local As DataSet = consulta(False, False)
            ' Six receipt tables come back, plus the summary as table 6.
            Assert.Equal(7, local.Tables.Count)
            Assert.Equal(20D, CDec(local.Tables(0).Rows(0)("Valor Total")))

            Dim consolidado As DataSet = consulta(True, False)
            Assert.Equal(7, consolidado.Tables.Count)
            Assert.Equal(1, consolidado.Tables(0).Rows.Count)
            Assert.Equal(10D, CDec(consolidado.Tables(0).Rows(0)("Valor Total")))
            Dim resumo As DataRow = consolidado.Tables(6).Rows(0)
            ' These expected totals come from the two Movimentação rows inserted above.
            Assert.Equal(7.0, CDbl(resumo("Valor Mesas")))
            Assert.Equal(1.0, CDbl(resumo("Numero Mesas")))
            Assert.Equal(10.0, CDbl(resumo("Valor Balcao")))
            Assert.Equal(0.0, CDbl(resumo("Valor Entregas")))

            ' With cancelado set, each of the six tables holds only the key values, in the order
            ' passed to FrmQuery.
            Dim soChaves As DataSet = consulta(True, True)
            Assert.Equal(7, soChaves.Tables.Count)
            For i As Integer = 0 To 5
                Dim chaves As DataRow = soChaves.Tables(i).Rows(0)
                Assert.Equal({"7", "2", CStr(New Date(2026, 12, 5)), "1"}, chaves.ItemArray.Select(Function(v) CStr(v)))
            Next
        End Using
    End Sub

End Class
