' Reads a fixed-width license string into shared module fields and supplies helpers that turn raw
' text into fragments for SQL statement text. ValidaLicense cuts fixed positions out with Meio and
' converts them with C_dblCampo. It checks the disk serial, an expiry date and a run counter, and
' fills the public license, credential and timer fields only as each check passes. The C_ helpers
' quote, normalize or null out values for inline SQL, and ValidaConexao only tests whether a
' connection string opens. The Live fields hold usable values only after ValidaLicense has
' returned True.
Imports System.Data.SqlClient

Module Modulo

    ''' <summary>
    ''' ValidaLicense writes the configuration, cashier and terminal numbers into this shared
    ''' instance, and its license messages use paf_nome as the title.
    ''' </summary>
    Public ComCLS As New ClassesSelleRioNet.ClasseFuncoesGerais
    Public ComLive As New Global.Live.Live.Service.Live

    ''' <summary>
    ''' ValidaLicense sets these in the order Licenca_Revenda, Licenca_Live, User_Live, Pass_Live,
    ''' Tempo_Live, so a failed check leaves every later field unchanged.
    ''' </summary>
    Public Licenca_Live As Boolean
    Public Licenca_Revenda As Boolean
    Public User_Live As String
    Public Pass_Live As String
    Public Tempo_Live As String

    ''' <summary>
    ''' Returns 0 for Nothing or blank text; if CDbl throws, the message is shown and the function
    ''' still returns the default 0.
    ''' </summary>
    Public Function C_dblCampo(ByVal Campo As String) As Double
        Try
            If (Campo = Nothing) Then Return 0
            If (Trim(Campo) = "") Then Return 0
            Return CDbl(Campo)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each failed check shows its own message and exits with the initial False, and an exception
    ''' is also caught and shown, returning False.
    ''' </summary>
    Public Function ValidaLicense(ByVal iRET As String) As Boolean
        Dim SerialHD As String
        Dim ComCripto As SegurancaSelleRio.ClasseCriptografia
        ValidaLicense = False
        Try
            ComCripto = New SegurancaSelleRio.ClasseCriptografia
            SerialHD = ComCripto.RetornaSerialHD
            ' The 100 characters at position 1131 are trimmed and compared case-insensitively with
            ' the disk serial; padding on the serial side is not trimmed.
            If UCase(SerialHD) <> Trim(UCase(Meio(iRET, 1131, 100))) Then
                MsgBox("A chave de segurança 1 (" & SerialHD & ")  encontrada no seu computador não confere com a da sua licença (" & Trim(UCase(Mid(iRET, 1131, 100))) & "), entre em contato com seu revendedor !", MsgBoxStyle.Critical, "Live")
                Exit Function
            Else
                ComCLS.ConfigLicenca = Meio(iRET, 1, 10).Trim
                ComCLS.CaixaNumero = CStr(C_dblCampo(Meio(iRET, 11, 2).Trim))
                ' The terminal number is the cashier number plus 31, e.g. "02" becomes cashier "2"
                ' and terminal "33".
                ComCLS.TerminalNumero = CStr(C_dblCampo(Meio(iRET, 11, 2).Trim) + 31)

                ' CDate parses with the current culture, so unparsable text throws and lands in
                ' the Catch, returning False.
                If Now.Date > CDate(Trim(Meio(iRET, 1331, 10))) Then
                    MsgBox("Data de execução expirada !" & Chr(13) & "É necessário autenticar novamente !", _
                    MsgBoxStyle.Critical, "Live")
                    Exit Function
                End If
                ' Fails when the count at 1351 reaches the limit at 1361, e.g. 10 against 10
                ' already fails.
                If C_dblCampo(Meio(iRET, 1351, 10).Trim) >= C_dblCampo(Meio(iRET, 1361, 10).Trim) Then
                    MsgBox("Numero máximo de execuções expirado !" & Chr(13) & "É necessário autenticar novamente !", _
                    MsgBoxStyle.Critical, "Live")
                    Exit Function
                End If
                ' A blank field means no resale license; otherwise CBool needs text such as
                ' "True", "False" or a number, or it throws.
                If (Trim(Meio(iRET, 1881, 10)) = "") Then
                    Licenca_Revenda = False
                Else
                    Licenca_Revenda = CBool(Trim(Meio(iRET, 1881, 10)))
                End If
                ' A blank field and a False value are both rejected, through the two separate
                ' branches below.
                If (Trim(Meio(iRET, 2791, 10)) <> "") Then
                    Licenca_Live = CBool(Trim(Meio(iRET, 2791, 10)))
                Else
                    MsgBox("Licença de live não encontrada !", _
                    MsgBoxStyle.Exclamation, ComCLS.paf_nome)
                    Exit Function
                End If
                If (Licenca_Live = False) Then
                    MsgBox("Licença de live não encontrada !", _
                    MsgBoxStyle.Exclamation, ComCLS.paf_nome)
                    Exit Function
                End If
                If (Trim(Meio(iRET, 2801, 10)) <> "") Then
                    User_Live = Trim(Meio(iRET, 2801, 10))
                Else
                    MsgBox("O usuário do Live não foi configurado !", _
                    MsgBoxStyle.Exclamation, ComCLS.paf_nome)
                    Exit Function
                End If
                If (Trim(Meio(iRET, 2811, 10)) <> "") Then
                    Pass_Live = Trim(Meio(iRET, 2811, 10))
                Else
                    MsgBox("A senha do Live não foi configurada !", _
                    MsgBoxStyle.Exclamation, ComCLS.paf_nome)
                    Exit Function
                End If
                ' The field holds minutes, converted to milliseconds, e.g. "5" gives 300000, which
                ' is also the default when the field is blank.
                If (Trim(Meio(iRET, 2821, 10)) = "") Then
                    Tempo_Live = "300000"
                    ValidaLicense = True
                Else
                    Tempo_Live = CStr(C_dblCampo(Trim(Meio(iRET, 2821, 10))) * 60 * 1000)
                    ValidaLicense = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds an upper-case quoted SQL literal by deleting single quotes, null characters and
    ''' double quotes rather than escaping them, e.g. "d'Ávila" gives 'DÁVILA'; Nothing or empty
    ''' gives ''.
    ''' </summary>
    Public Function C_strCampo(ByVal Campo As String) As String
        Try
            If (Campo = Nothing) Then Return "''"
            If (Campo = "") Then Return "''"
            Campo = Replace(Campo, "'", "")
            Campo = Replace(Campo, vbNullChar, "")
            Campo = Replace(Campo, ControlChars.Quote, "") 'Retira a aspas do Texto.
            Return "'" & Convert.ToString(Campo).ToUpper & "'"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Converts decimal-comma text to SQL decimal-point form, e.g. "1.234,56" gives "1234.56";
    ''' Nothing or blank gives "0".
    ''' </summary>
    Public Function C_numCampo(ByVal Campo As String) As String
        Try
            If (Campo = Nothing) Then Return "0"
            If (Trim(Campo) = "") Then Return "0"
            Campo = Replace(Campo, ".", "")
            Campo = Replace(Campo, ",", ".")
            Return Campo
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Maps the Boolean to 1 or 0 for a SQL bit column.
    ''' </summary>
    Public Function C_boolCampo(ByVal Campo As Boolean) As Integer
        Try
            If (Campo = False) Then Return 0
            If (Campo = True) Then Return 1
            Return 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gives an unquoted null for Nothing, non-date text or dates before 1900; otherwise a quoted
    ''' year-month-day with no zero padding on month or day.
    ''' </summary>
    Public Function C_dateCampo(ByVal Campo As String) As String
        Try
            If (Campo = Nothing) Then Return "null"
            If (Not IsDate(Campo)) Then Return "null"
            If (CDate(Campo) < DateValue("01/01/1900")) Then Return "null"
            Return "'" & CDate(Campo).Year & "-" & CDate(Campo).Month & "-" & CDate(Campo).Day & "'"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function C_hourCampo(ByVal Campo As String) As String
        Try
            If (Campo = Nothing) Then Return "null"
            If (Not IsDate(Campo)) Then Return "null"
            If (CDate(Campo) < DateValue("01/01/1900")) Then Return "null"
            ' Text longer than 10 characters is taken to carry a time of day; shorter text gets
            ' the current time appended through ToLongTimeString, which follows the current
            ' culture's format.
            If Campo.Length > 10 Then
                'Monta a Hora
                Return "'" & CDate(Campo).Year & "-" & CDate(Campo).Month.ToString("00") & "-" & CDate(Campo).Day.ToString("00") & Space(1) & CDate(Campo).Hour.ToString("00") & ":" & CDate(Campo).Minute.ToString("00") & ":" & CDate(Campo).Second.ToString("00") & "'"
            Else
                'Monta a Data
                Return "'" & CDate(Campo).Year & "-" & CDate(Campo).Month.ToString("00") & "-" & CDate(Campo).Day.ToString("00") & Space(1) & Now.ToLongTimeString & "'"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Wraps Mid so that an error, such as Start below 1, shows the message and returns ""; a Start
    ''' past the end of the text also yields "".
    ''' </summary>
    Public Function Meio(ByVal Target As String, ByVal Start As Integer, ByVal Length As Integer) As String
        Meio = ""
        Try
            Meio = Mid(Target, Start, Length)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes a connection only as a test; any exception gives False and its message is
    ''' discarded.
    ''' </summary>
    Public Function ValidaConexao(ByVal StringConexao As String) As Boolean
        Try
            Dim ComConexao As New SqlConnection(StringConexao)
            ComConexao.Open()
            ComConexao.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Blocks the calling thread for the given number of milliseconds.
    ''' </summary>
    Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)

End Module
