''' <summary>
''' Checks that ValidaLicense refuses a licence text that differs from a valid one in a single
''' field, with exactly one message box whose text starts with the expected message.
''' </summary>
Public Class LicencaTests

    ''' <summary>A licence text for this machine in which the field at posicao holds valor.</summary>
    Private Shared Function Licenca(ByVal posicao As Integer, ByVal valor As String) As String
        ' This is a blank text of fixed width. Each field is written at its 1-based position, so
        ' the key 1 lands at index 0.
        Dim texto As Char() = Space(2830).ToCharArray()
        ' The valid defaults use this machine's drive serial and a date one day ahead. The
        ' Theory's value replaces or adds one entry.
        Dim campos As New Dictionary(Of Integer, String) From {{1, "SERIE00001"}, {11, "05"}, {1131, New SegurancaSelleRio.ClasseCriptografia().RetornaSerialHD()},
            {1331, Now.AddDays(1).ToString("yyyy-MM-dd")}, {1351, "1"}, {1361, "10"}, {2791, "True"}, {2801, "usuario"}, {2811, "senha"}}
        campos(posicao) = valor
        For Each c In campos
            c.Value.CopyTo(0, texto, c.Key - 1, c.Value.Length)
        Next
        Return New String(texto)
    End Function

    <Theory>
    <InlineData(1131, "OUTRA-MAQUINA", "A chave de segurança 1 (")>
    <InlineData(1331, "2000-01-01", "Data de execução expirada !")>
    <InlineData(1351, "10", "Numero máximo de execuções expirado !")>
    <InlineData(2791, "", "Licença de live não encontrada !")>
    <InlineData(2791, "False", "Licença de live não encontrada !")>
    <InlineData(2801, "", "O usuário do Live não foi configurado !")>
    <InlineData(2811, "", "A senha do Live não foi configurada !")>
    Sub ValidaLicenseRefuses(ByVal posicao As Integer, ByVal valor As String, ByVal mensagem As String)
        Dim texto As String = Licenca(posicao, valor)
        Dim vistas As List(Of String) = Mensagens(Sub() Assert.False(ValidaLicense(texto)))
        Assert.Single(vistas)
        ' StartsWith is used because the drive-serial message continues past the text given.
        Assert.StartsWith(mensagem, vistas(0))
    End Sub

End Class
