''' <summary>
''' Tests the report manager's logon handling. Each test builds a manager with NovoGerenciador and
''' sets a WindowTitle code. It then either exports plain text and checks the table lines, or
''' expects Exporta to fail and checks CodErro and MsgErro. Inheriting TesteComDialogos records each
''' message box in Dialogos.Mensagens and closes it, so no test waits on one.
''' </summary>
Public Class ConexaoTestes
    Inherits TesteComDialogos

    <Theory>
    <InlineData("###00", "Local=SITUACAO")>
    <InlineData("###10", "Local=JOAO.SITUACAO")>
    <InlineData("###20", "Local=SITUACAO")>
    Public Sub Metodo0_ServidorEUsuarioEmTodasAsTabelas(ByVal pTitulo As String, ByVal pLocalSituacao As String)
        Dim oGerenciador = NovoGerenciador()
        oGerenciador.WindowTitle = pTitulo

        Dim oTabelas = TabelasExportadas(oGerenciador)

        ' The sample report gives three table lines; all must carry the server and user passed to
        ' LogOnServer.
        Assert.Equal(3, oTabelas.Count)
        Assert.All(oTabelas, Sub(l) Assert.Contains("| Servidor=SRV01 | Banco=VENDAS | Usuário=joao | Segurança integrada=False |", l))
        Assert.Contains("Tabela: Pedidos | Local=Pedidos |", oTabelas(0))
        ' Index 2 is SITUACAO. Only the "###10" case expects its location as JOAO.SITUACAO rather
        ' than SITUACAO.
        Assert.Contains("Tabela: SITUACAO | " & pLocalSituacao & " |", oTabelas(2))
    End Sub

    <Fact>
    Public Sub Metodo0_ClasseQueVerificaOBancoFalhaSemServidor()
        ' An empty server name, with code "###20", makes the export fail. The message names
        ' database type 2.
        Dim oGerenciador = NovoGerenciador("")
        oGerenciador.WindowTitle = "###20"
        ExportaComFalha(oGerenciador)

        Assert.Equal(1, oGerenciador.CodErro)
        Assert.StartsWith("fInicializaReport (Tipo banco: 2) - Linha: ", oGerenciador.MsgErro)
    End Sub

    <Theory>
    <InlineData(0, "Servidor=SRVVENDAS | Banco=VENDAS | Usuário=relatorios | Segurança integrada=False | Database DLL=crdb_odbc.dll")>
    <InlineData(2, "Servidor=SRV02 | Banco=BASE | Usuário=joao | Segurança integrada=True | Database DLL=crdb_ado.dll | QE_DatabaseName=BASE | QE_DatabaseType=OLE DB (ADO) | QE_LogonProperties=(Auto Translate=-1; Connect Timeout=15; Data Source=SRV02; General Timeout=0; Initial Catalog=BASE; Integrated Security=True; Locale Identifier=1033; OLE DB Services=-5; Provider=SQLOLEDB.1; ")>
    <InlineData(4, "Servidor=BASE | Banco= | Usuário=joao | Segurança integrada=True | Database DLL=crdb_ado.dll | QE_DatabaseName=VENDAS | QE_DatabaseType=OLE DB (ADO) | QE_LogonProperties=(Auto Translate=-1; Connect Timeout=15; Data Source=BASE; General Timeout=0; Integrated Security=True; ")>
    Public Sub Metodo1_LogonDasTabelasDoRelatorio(ByVal pClasse As Integer, ByVal pLogon As String)
        Dim oGerenciador = NovoGerenciador("BASE")
        oGerenciador.WindowTitle = "###" & pClasse & "1"
        ' Connect and the first title are set before the title is replaced by plain text. The
        ' expected logon still differs by pClasse: class 0 keeps SRVVENDAS, class 2 takes SRV02
        ' from Connect, and class 4 takes BASE as its server.
        oGerenciador.Connect = "Provider=X;Data Source=SRV02;Initial Catalog=OUTRA"
        oGerenciador.WindowTitle = "Título comum"

        Dim sTexto = ExportaTexto(oGerenciador)

        Assert.Contains("Tabela: Pedidos | Local=Pedidos | " & pLogon, sTexto)
        ' In every case SITUACAO keeps the logon from the report definition, so only Pedidos is
        ' changed.
        Assert.Contains("Tabela: SITUACAO | Local=SITUACAO | Servidor=SRVVENDAS | Banco=VENDAS | Usuário=relatorios", sTexto)
    End Sub

    <Fact>
    Public Sub Metodo1_Classe0SemPontoEVirgulaAposOServidorFalha()
        Dim oGerenciador = NovoGerenciador()
        oGerenciador.WindowTitle = "###01Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\Dados\vendas.mdb"
        ExportaComFalha(oGerenciador)

        Assert.StartsWith("fInicializaReport (Tipo banco: 0) - Linha: 10040", oGerenciador.MsgErro)
    End Sub

    <Theory>
    <InlineData("", "joao", "Ocorreu um erro ao tentar conectar com o banco de dados.")>
    <InlineData("SRV01", "", "Parâmetros de login incorretos. Verifique seu usuário e senha.")>
    Public Sub Visualizador_TrataOsErrosDeConexao(ByVal pServidor As String, ByVal pUsuario As String, ByVal pMensagem As String)
        Dim oGerenciador = NovoGerenciador(pServidor, pUsuario)
        oGerenciador.WindowTitle = "Erro de conexão"

        ' Action still returns True; the connection error appears only as the viewer's single
        ' message box.
        Assert.True(oGerenciador.Action(1))

        Assert.Equal({pMensagem}, Dialogos.Mensagens)

        ' Visualizador finds the form with Single by title, so a viewer left open would break a
        ' later lookup.
        Visualizador("Erro de conexão").Close()
    End Sub

End Class
