Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: FRM_Live built behind the licence check, its private members, message boxes.</summary>
Module Ajuda

    Const Membro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>FRM_Live as its constructor builds it once the licence check has passed, with what ValidaLicense
    ''' sets and the configuration read (the licence check itself stays in force and is not passed).</summary>
    Function NovoForm() As FRM_Live
        Dim f As FRM_Live = CType(FormatterServices.GetUninitializedObject(GetType(FRM_Live)), FRM_Live)
        GetType(Form).GetConstructor(Type.EmptyTypes).Invoke(f, Nothing)
        AddHandler f.Load, CType([Delegate].CreateDelegate(GetType(EventHandler), f, Metodo("FRM_Live_Load")), EventHandler)
        AddHandler f.Closing, CType([Delegate].CreateDelegate(GetType(CancelEventHandler), f, Metodo("FRM_Live_Closing")), CancelEventHandler)
        Campo(f, "mLiveIcon", New Icon(IO.Path.GetDirectoryName(GetType(FRM_Live).Assembly.Location) & "\Live.ico"))
        Campo(f, "mMenuItems", New MenuItem(2) {})
        Campo(f, "NumeroCount", 1)
        Chama(f, "InitializeComponent")
        ComCLS.ConfigLicenca = "TESTE"
        Licenca_Live = True
        User_Live = "usuario"
        Pass_Live = "senha"
        Tempo_Live = "30000"
        ComCLS.arqConfig = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Live.ini")
        Assert.True(ComCLS.ConfiguracaoTeltaBex(False))
        ' Under Mono the test's domain reads no appSettings, so the URL that Live.exe.config gives the client is set here.
        ComLive.Url = System.Configuration.ConfigurationManager.OpenExeConfiguration(GetType(FRM_Live).Assembly.Location).AppSettings.Settings("URL").Value
        Return f
    End Function

    ''' <summary>The till's connection as frmLive builds it for the computer "localhost".</summary>
    Function Caixa(ByVal f As FRM_Live) As String
        Return CStr(Chama(f, "StringConexao", "localhost", False))
    End Function

    ''' <summary>The folder where the Live service stand-in keeps the receipts it is sent.</summary>
    ReadOnly Property Recibos As String
        Get
            Return Environment.GetEnvironmentVariable("LIVE_RECEIPTS")
        End Get
    End Property

    ''' <summary>Empties the queue, status and receipt tables of the central and the till database, and the receipts.</summary>
    Sub Limpa(ByVal f As FRM_Live)
        For Each con As String In {ComCLS.ConexaoDados, Caixa(f)}
            ComCLS.RetornaDataSet(con, "DELETE FROM [Live] DELETE FROM [Status] DELETE FROM [Caixa] DELETE FROM [Caixa Local] DELETE FROM [Produto Local] DELETE FROM [Movimentação]", False)
        Next
        For Each arquivo As String In IO.Directory.GetFiles(Recibos)
            IO.File.Delete(arquivo)
        Next
    End Sub

    Function Metodo(ByVal nome As String) As MethodInfo
        Return GetType(FRM_Live).GetMethod(nome, Membro)
    End Function

    Function Chama(ByVal f As FRM_Live, ByVal nome As String, ByVal ParamArray args As Object()) As Object
        Return Metodo(nome).Invoke(f, args)
    End Function

    Function Campo(ByVal f As FRM_Live, ByVal nome As String) As Object
        Return GetType(FRM_Live).GetField(nome, Membro).GetValue(f)
    End Function

    Sub Campo(ByVal f As FRM_Live, ByVal nome As String, ByVal valor As Object)
        GetType(FRM_Live).GetField(nome, Membro).SetValue(f, valor)
    End Sub

    ''' <summary>Runs acao, answering each message box with resposta; the texts of the boxes shown.</summary>
    Function Mensagens(ByVal acao As Action, Optional ByVal resposta As DialogResult = DialogResult.OK) As List(Of String)
        Dim textos As New List(Of String)
        Dim vistas As New HashSet(Of Form)
        Dim relogio As New Timer With {.Interval = 50}
        AddHandler relogio.Tick, Sub()
                                     For Each caixa As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If TypeOf caixa Is FRM_Live OrElse Not vistas.Add(caixa) Then Continue For
                                         Dim texto As FieldInfo = caixa.GetType().GetField("msgbox_text", Membro)
                                         textos.Add(If(texto Is Nothing, caixa.Text, CStr(texto.GetValue(caixa))))
                                         caixa.DialogResult = resposta
                                     Next
                                 End Sub
        relogio.Start()
        Try
            acao()
        Finally
            relogio.Dispose()
        End Try
        Return textos
    End Function

End Module
