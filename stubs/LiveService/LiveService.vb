' Stand-in for the Live web service, which cannot be had here: it answers the one SOAP 1.1 call that Live makes,
' TablesCupomGeral, at http://localhost:<port>/Live/Service/Live.asmx, and keeps each receipt it is sent as
' DataSet XML in its data folder, one file per licence serial, store and receipt; CupomDel removes that file.
' Use: mono LiveService.exe <data folder> [port, 8090]
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Module LiveService

    Const Ns As String = "http://tempuri.org/ServiceLive/Live"
    Private Pasta As String

    Sub Main(ByVal args As String())
        Pasta = Path.GetFullPath(args(0))
        Directory.CreateDirectory(Pasta)
        Dim ouvinte As New HttpListener
        ouvinte.Prefixes.Add("http://localhost:" & If(args.Length > 1, args(1), "8090") & "/Live/Service/")
        ouvinte.Start()
        Console.WriteLine("Live service stand-in at " & ouvinte.Prefixes(0) & "Live.asmx, receipts in " & Pasta)
        Do
            Dim contexto As HttpListenerContext = ouvinte.GetContext()
            Dim corpo As String
            Try
                corpo = "<TablesCupomGeralResponse xmlns=""" & Ns & """><TablesCupomGeralResult>" & _
                    If(TablesCupomGeral(contexto.Request.InputStream), "true", "false") & "</TablesCupomGeralResult></TablesCupomGeralResponse>"
            Catch ex As Exception
                Console.WriteLine("fault: " & ex.Message)
                contexto.Response.StatusCode = 500
                corpo = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            End Try
            Dim resposta As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & corpo & "</soap:Body></soap:Envelope>")
            contexto.Response.ContentType = "text/xml; charset=utf-8"
            contexto.Response.OutputStream.Write(resposta, 0, resposta.Length)
            contexto.Response.Close()
        Loop
    End Sub

    ''' <summary>Reads the request's parameters; stores the receipt, or deletes it when CupomDel is true.</summary>
    Private Function TablesCupomGeral(ByVal pedido As Stream) As Boolean
        Dim leitor As XmlReader = XmlReader.Create(pedido)
        If Not leitor.ReadToFollowing("TablesCupomGeral", Ns) Then Throw New InvalidDataException("no TablesCupomGeral element in the request")
        Dim ds As DataSet = Nothing
        Dim campos As New Dictionary(Of String, String)
        leitor.Read()
        While Not leitor.EOF And Not (leitor.NodeType = XmlNodeType.EndElement AndAlso leitor.LocalName = "TablesCupomGeral")
            If leitor.NodeType <> XmlNodeType.Element Then
                leitor.Read()
            ElseIf leitor.LocalName = "dsC" Then
                ds = New DataSet
                CType(ds, IXmlSerializable).ReadXml(leitor)
            Else
                campos(leitor.LocalName) = leitor.ReadElementContentAsString()
            End If
        End While
        If ds Is Nothing Or Not campos.ContainsKey("NumeroSerie") Or Not campos.ContainsKey("CupomDel") Then Throw New InvalidDataException("dsC, NumeroSerie or CupomDel is missing")

        ' The receipt's keys come from table 0's first row; an empty table 0 (the idle receipt 0) stands under receipt 0.
        Dim chave As String() = {"0", "0", "0"}
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            Dim linha As DataRow = ds.Tables(0).Rows(0)
            chave = {Convert.ToString(linha("Nº Cupom")), Convert.ToString(linha("Nº Caixa")), CDate(linha("Data Caixa")).ToString("yyyyMMdd")}
        End If
        Dim nome As String = String.Join("_", {campos("NumeroSerie"), If(campos.ContainsKey("itemLoja"), campos("itemLoja"), ""), chave(2), chave(1), chave(0)})
        For Each c As Char In Path.GetInvalidFileNameChars()
            nome = nome.Replace(c, "-"c)
        Next
        Dim arquivo As String = Path.Combine(Pasta, nome & ".xml")
        Try
            If XmlConvert.ToBoolean(campos("CupomDel")) Then
                File.Delete(arquivo)
                Console.WriteLine("deleted " & arquivo)
            Else
                ds.WriteXml(arquivo, XmlWriteMode.WriteSchema)
                Console.WriteLine("stored " & arquivo)
            End If
            Return True
        Catch ex As IOException
            Console.WriteLine("could not keep " & arquivo & ": " & ex.Message)
            Return False
        End Try
    End Function

End Module
