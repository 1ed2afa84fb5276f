' Stand-in for the maker's library ClassesSelleRioNet (ClasseFuncoesGerais), which cannot be had here.
' It holds only the members that Live calls. SQL goes through System.Data.SqlClient with parameters.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Namespace ClassesSelleRioNet

    Public Class ClasseFuncoesGerais

        Public paf_nome As String = "Live"
        Public arqConfig As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Live.ini")
        Public ConexaoDados As String = ""
        Public ServidorDados As String = ""
        Public BancoDados As String = ""
        Public UsuarioDados As String = ""
        Public SenhaDados As String = ""
        Public Retorno1 As String = ""
        Public ConfigLicenca As String = ""
        Public CaixaNumero As String = ""
        Public TerminalNumero As String = ""
        Public ConfigVersao As String = ""
        Public ConfigRelease As String = ""
        Public ConfigLoja As String = ""

        ''' <summary>Reads the connection settings of [Conexao] in arqConfig.</summary>
        Public Function ConfiguracaoTeltaBex(ByVal Mensagem As Boolean) As Boolean
            ServidorDados = CampoLeINI("Conexao", "Servidor", "", arqConfig)
            BancoDados = CampoLeINI("Conexao", "Banco", "", arqConfig)
            UsuarioDados = CampoLeINI("Conexao", "Usuario", "", arqConfig)
            SenhaDados = CampoLeINI("Conexao", "Senha", "", arqConfig)
            ConfigLoja = CampoLeINI("Conexao", "Loja", "", arqConfig)
            ConfigVersao = CampoLeINI("Conexao", "Versao", "", arqConfig)
            ConfigRelease = CampoLeINI("Conexao", "Release", "", arqConfig)
            If ServidorDados = "" Or BancoDados = "" Then
                If Mensagem Then MsgBox("Servidor ou banco de dados não configurado em " & arqConfig & " !", MsgBoxStyle.Critical, paf_nome)
                Return False
            End If
            ConexaoDados = "data source=" & ServidorDados & ";database=" & BancoDados & "; UID=" & UsuarioDados & "; pwd=" & SenhaDados & ";"
            Return True
        End Function

        Public Function CampoLeINI(ByVal Secao As String, ByVal Chave As String, ByVal Padrao As String, ByVal Arquivo As String) As String
            If Not File.Exists(Arquivo) Then Return Padrao
            Dim atual As String = ""
            For Each linha As String In File.ReadAllLines(Arquivo)
                linha = linha.Trim()
                If linha.StartsWith("[") And linha.EndsWith("]") Then
                    atual = linha.Substring(1, linha.Length - 2).Trim()
                ElseIf String.Equals(atual, Secao, StringComparison.OrdinalIgnoreCase) And linha.Contains("=") Then
                    Dim i As Integer = linha.IndexOf("=")
                    If String.Equals(linha.Substring(0, i).Trim(), Chave, StringComparison.OrdinalIgnoreCase) Then Return linha.Substring(i + 1).Trim()
                End If
            Next
            Return Padrao
        End Function

        Public Function ReadConfig(ByVal Secao As String, ByVal Chave As String, ByVal Padrao As String, ByVal Arquivo As String) As String
            Return CampoLeINI(Secao, Chave, Padrao, Arquivo)
        End Function

        ''' <summary>One table per result set; throws when the query fails.</summary>
        Public Function RetornaDataSet(ByVal Conexao As String, ByVal Query As String, ByVal Mensagem As Boolean) As DataSet
            Dim ds As New DataSet
            Try
                Using adapter As New SqlDataAdapter(Query, Conexao)
                    adapter.Fill(ds)
                End Using
            Catch ex As Exception
                If Mensagem Then MsgBox(ex.Message, MsgBoxStyle.Critical, paf_nome)
                Throw
            End Try
            Return ds
        End Function

        ''' <summary>Puts the first row's Campo into Retorno1 ("" without a row); False only when the query fails.</summary>
        Public Function CampoOptional(ByVal Conexao As String, ByVal Query As String, ByVal Mensagem As Boolean, ByVal Opcional As Boolean, ByVal Campo As String) As Boolean
            Retorno1 = ""
            Try
                Dim ds As DataSet = RetornaDataSet(Conexao, Query, Mensagem)
                If ds.Tables(0).Rows.Count > 0 Then Retorno1 = Convert.ToString(ds.Tables(0).Rows(0)(Campo))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function CampoCaixaRuning(ByVal Conexao As String, ByVal Mensagem As Boolean) As Boolean
            Return CInt(Executa(Conexao, "SELECT COUNT(*) FROM [Status] WHERE [Nome] <> @Nome AND [Executando] = @Executando", Mensagem, True, "@Nome", "Live", "@Executando", True)) > 0
        End Function

        ''' <summary>Sets Live's own row in [Status]; a blank DataHora stores NULL.</summary>
        Public Function TableLiveStatus(ByVal Conexao As String, ByVal Executando As Boolean, ByVal Mensagem As Boolean, ByVal DataHora As Object) As Boolean
            Dim quando As Object = If(IsDate(DataHora), CDate(DataHora), DBNull.Value)
            Dim campos As Object() = {"@Nome", "Live", "@Executando", Executando, "@DataHora", quando}
            If CInt(Executa(Conexao, "UPDATE [Status] SET [Executando] = @Executando, [Data/Hora] = @DataHora WHERE [Nome] = @Nome", Mensagem, False, campos)) > 0 Then Return True
            Return CInt(Executa(Conexao, "INSERT INTO [Status] ([Nome], [Executando], [Data/Hora]) VALUES (@Nome, @Executando, @DataHora)", Mensagem, False, campos)) = 1
        End Function

        Public Function TableLiveInsert(ByVal Conexao As String, ByVal NumeroCupom As String, ByVal NomeComputador As String, ByVal Cancelado As Boolean, ByVal Reenvio As Boolean, ByVal DataCaixa As Date, ByVal NumeroCaixa As String, ByVal NumeroLoja As String, ByVal Mensagem As Boolean, ByVal NumeroTerminal As String) As Boolean
            Return CInt(Executa(Conexao, "INSERT INTO [Live] ([Nº Cupom], [Nome Computador], [Cancelado], [Reenvio], [Data Caixa], [Nº Caixa], [Nº Loja], [Nº Terminal]) VALUES (@Cupom, @Computador, @Cancelado, @Reenvio, @Data, @Caixa, @Loja, @Terminal)", Mensagem, False, _
                "@Cupom", CInt(NumeroCupom), "@Computador", NomeComputador, "@Cancelado", Cancelado, "@Reenvio", Reenvio, "@Data", DataCaixa, "@Caixa", CInt(NumeroCaixa), "@Loja", CInt(NumeroLoja), "@Terminal", CInt(NumeroTerminal))) = 1
        End Function

        ''' <summary>Marks the sent receipt in [Caixa] (TableComp) or [Caixa Local]; no row is no failure.</summary>
        Public Function TableLiveUpdate(ByVal Conexao As String, ByVal NumeroCupom As String, ByVal Live As Boolean, ByVal TableComp As Boolean, ByVal Mensagem As Boolean, ByVal NumeroCaixa As String, ByVal DataCaixa As String, ByVal NumeroLoja As String) As Boolean
            Dim sql As String = "UPDATE [Caixa Local] SET [Live] = @Live WHERE [Nº Cupom] = @Cupom"
            If TableComp Then sql = "UPDATE [Caixa] SET [Live] = @Live WHERE [Nº Cupom] = @Cupom AND [Nº Caixa] = @Caixa AND [Data Caixa] = @Data AND [Loja] = @Loja"
            Return Executa(Conexao, sql, Mensagem, False, "@Live", Live, "@Cupom", CInt(NumeroCupom), "@Caixa", CInt(NumeroCaixa), "@Data", CDate(DataCaixa), "@Loja", CInt(NumeroLoja)) IsNot Nothing
        End Function

        Public Function TableLiveDelete(ByVal Conexao As String, ByVal NumeroCupom As String, ByVal Mensagem As Boolean, ByVal NumeroCaixa As String, ByVal DataCaixa As String, ByVal NumeroLoja As String, ByVal Reenvio As Boolean) As Boolean
            Return Executa(Conexao, "DELETE FROM [Live] WHERE [Nº Cupom] = @Cupom AND [Nº Caixa] = @Caixa AND [Data Caixa] = @Data AND [Nº Loja] = @Loja AND [Reenvio] = @Reenvio", Mensagem, False, _
                "@Cupom", CInt(NumeroCupom), "@Caixa", CInt(NumeroCaixa), "@Data", CDate(DataCaixa), "@Loja", CInt(NumeroLoja), "@Reenvio", Reenvio) IsNot Nothing
        End Function

        ''' <summary>Runs one parameterised command (name, value pairs): the scalar, or the row count; Nothing when it fails.</summary>
        Private Function Executa(ByVal Conexao As String, ByVal Sql As String, ByVal Mensagem As Boolean, ByVal Escalar As Boolean, ByVal ParamArray Campos As Object()) As Object
            Try
                Using con As New SqlConnection(Conexao), cmd As New SqlCommand(Sql, con)
                    For i As Integer = 0 To Campos.Length - 1 Step 2
                        cmd.Parameters.AddWithValue(CStr(Campos(i)), Campos(i + 1))
                    Next
                    con.Open()
                    If Escalar Then Return cmd.ExecuteScalar()
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                If Mensagem Then MsgBox(ex.Message, MsgBoxStyle.Critical, paf_nome)
                Return Nothing
            End Try
        End Function

        ''' <summary>The file's whole text, "" when it does not exist.</summary>
        Public Function ReaderFileIO(ByVal Arquivo As String, ByVal Mensagem As Boolean) As String
            ' Opened rather than tested with File.Exists, which does not map Windows paths under Mono's MONO_IOMAP.
            Try
                Return File.ReadAllText(Arquivo)
            Catch ex As FileNotFoundException
                Return ""
            Catch ex As Exception
                If Mensagem Then MsgBox(ex.Message, MsgBoxStyle.Critical, paf_nome)
                Return ""
            End Try
        End Function

        ''' <summary>Writes the text ending in a line break; False when it cannot write.</summary>
        Public Function WriteFileIO(ByVal Arquivo As String, ByVal Texto As String, ByVal Mensagem As Boolean) As Boolean
            Try
                File.WriteAllText(Arquivo, Texto & Environment.NewLine)
                Return True
            Catch ex As Exception
                If Mensagem Then MsgBox(ex.Message, MsgBoxStyle.Critical, paf_nome)
                Return False
            End Try
        End Function

        Public Sub EmBranco(ByRef Texto As String)
            Texto = ""
        End Sub

    End Class

End Namespace
