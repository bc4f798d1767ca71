Imports iTextSharp.text.pdf

Public Class RelatorioTestes
    Inherits TesteComDialogos

    <Fact>
    Public Sub Action_AbreOVisualizadorComOTituloEORelatorio()
        ' Action(1) opens a viewer whose text box describes what it received. The formula "Empresa
        ' = ""ACME""" appears as name and value split around the "=". The table line carries the
        ' server, database and user.
        Dim oGerenciador = NovoGerenciador()
        oGerenciador.WindowTitle = "Vendas do mês"
        oGerenciador.WindowShowGroupTree = False
        oGerenciador.WindowShowSearchBtn = True
        oGerenciador.SetFormula("Empresa = ""ACME""", 0)

        Assert.True(oGerenciador.Action(1))

        Dim oJanela = Visualizador("Vendas do mês")
        Dim sTexto = Controles(Of TextBox)(oJanela).Single().Text
        Assert.Contains("Relatório: Vendas.rpt", sTexto)
        Assert.Contains("Fórmula: Empresa | ""ACME""", sTexto)
        Assert.Contains("Tabela: Pedidos | Local=Pedidos | Servidor=SRV01 | Banco=VENDAS | Usuário=joao", sTexto)
        Assert.Contains("Subrelatório: Situacoes", sTexto)

        ' Closing releases the report and the viewer.
        Dim oViewer = Controles(Of UserControl)(oJanela).Single()
        oJanela.Close()
        Assert.True(oViewer.IsDisposed)
    End Sub

    <Fact>
    Public Sub Exporta_EscreveFormulasParametrosSelecaoELogon()
        ' Formulas and parameters are placed by index. The two parameters take slots 0 and 1.
        Dim oGerenciador = NovoGerenciador()
        Dim sArquivo = Path.Combine(NovaPasta(), "saida.csv")
        oGerenciador.SelectionFormula = "{Pedidos.Valor} > 100 OR {Pedidos.Urgente} = True"
        oGerenciador.SetFormula("Empresa = ""ACME""", 0)
        oGerenciador.SetParametro("DataInicial = 2024-01-31", 0)
        oGerenciador.SetParametro("Vendedor=Ana", 1)
        oGerenciador.PrintFileName = sArquivo
        oGerenciador.PrintFormatType = CRRelMgr80.crExpFormatType.crExpCharSeparatedValues
        oGerenciador.PrintFileCharSepSeparator = ";"
        oGerenciador.Destination = CRRelMgr80.crExpDestinationType.crExpDataFile

        Assert.True(oGerenciador.Exporta(False))

        Dim oLinhas = File.ReadAllLines(sArquivo)
        ' The report's own selection "{Pedidos.Cancelado} = False" is kept and joined to the one
        ' set here with AND, each side in parentheses.
        Assert.Contains("Seleção;({Pedidos.Cancelado} = False) AND ({Pedidos.Valor} > 100 OR {Pedidos.Urgente} = True)", oLinhas)
        Assert.Contains("Fórmula;Empresa;""ACME""", oLinhas)
        ' "DataInicial = 2024-01-31" is split at "=" with spaces trimmed. The expected lines show
        ' this value with a Data prefix and "Ana" with a Texto prefix.
        Assert.Contains("Parâmetro;DataInicial;Data 2024-01-31", oLinhas)
        Assert.Contains("Parâmetro;Vendedor;Texto Ana", oLinhas)
        Assert.Contains(oLinhas, Function(l) l.StartsWith("Tabela;SITUACAO;Local=SITUACAO;Servidor=SRV01;Banco=VENDAS;Usuário=joao;"))
        ' The written output must not contain "segredo" anywhere, while the table line still names
        ' the user.
        Assert.DoesNotContain("segredo", String.Join(vbLf, oLinhas))

        ' Selection formula, formulas and parameters last for one run only.
        Assert.True(oGerenciador.Exporta(False))
        oLinhas = File.ReadAllLines(sArquivo)
        ' After the second run only the report's base selection remains, and Vendedor is listed
        ' with no value.
        Assert.Contains("Seleção;{Pedidos.Cancelado} = False", oLinhas)
        Assert.Contains("Parâmetro;Vendedor", oLinhas)
    End Sub

    <Theory>
    <InlineData(31, "saida.pdf", "%PDF")>
    <InlineData(24, "saida.htm", "HTML32")>
    <InlineData(32, "saida.htm", "HTML40")>
    Public Sub Exporta_MapeiaOsCodigosAntigosDeFormato(ByVal pCodigo As Integer, ByVal pNome As String, ByVal pInicio As String)
        Dim oGerenciador = NovoGerenciador()
        Dim sPasta = NovaPasta()
        oGerenciador.PrintFileName = sPasta & "\" & pNome
        oGerenciador.PrintFormatType = pCodigo

        Assert.True(oGerenciador.Exporta(False))

        Assert.StartsWith(pInicio, File.ReadAllText(Path.Combine(sPasta, pNome)))
    End Sub

    <Fact>
    Public Sub Exporta_ParaAImpressora()
        Dim oGerenciador = NovoGerenciador()
        ' For the printer destination, Exporta writes its description to Console.Out. The writer
        ' is swapped here and restored in Finally, so a throwing call still puts the old writer
        ' back.
        oGerenciador.Destination = CRRelMgr80.crExpDestinationType.crImprDestination
        Dim oSaida As New StringWriter
        Dim oAnterior = Console.Out
        Console.SetOut(oSaida)
        Try
            Assert.True(oGerenciador.Exporta(False))
        Finally
            Console.SetOut(oAnterior)
        End Try

        ' The defaults are one copy and all pages.
        Assert.StartsWith("Impressora: cópia 1 de 1, páginas todas", oSaida.ToString())
        Assert.Contains("Tabela: Clientes | Local=Clientes | Servidor=SRV01", oSaida.ToString())
    End Sub

    <Fact>
    Public Sub ExportaCmDialog_ExportaORelatorioNaTela()
        Dim oGerenciador = NovoGerenciador()
        oGerenciador.WindowTitle = "Na tela"
        Assert.True(oGerenciador.Action(1))
        Dim sArquivo = Path.Combine(NovaPasta(), "tela.pdf")
        ' ExportaCmDialog takes its target path as an argument, so this PrintFileName is not where
        ' the file goes. Code 31 gives a one-page PDF.
        oGerenciador.PrintFileName = "nao-usado.pdf"
        oGerenciador.PrintFormatType = 31

        Assert.True(oGerenciador.ExportaCmDialog(False, sArquivo))

        Assert.Equal(1, New PdfReader(sArquivo).NumberOfPages)

        ' A field delimiter gives character-separated values with that separator.
        oGerenciador.PrintFileCharSepSeparator = ";"
        Dim sCsv = Path.Combine(NovaPasta(), "tela.csv")
        Assert.True(oGerenciador.ExportaCmDialog(False, sCsv))
        Assert.Contains("Subrelatório;Situacoes", File.ReadAllLines(sCsv))
        Visualizador("Na tela").Close()
    End Sub

    <Fact>
    Public Sub Erros_VoltamAoChamador()
        ' A missing report file gives CodErro 1 and a fixed message.
        Dim oSemArquivo = NovoGerenciador()
        oSemArquivo.ReportFileName = "/nao/existe/Vendas.rpt"
        ExportaComFalha(oSemArquivo)
        Assert.Equal(1, oSemArquivo.CodErro)
        Assert.StartsWith("Relatório não encontrado no caminho especificado!", oSemArquivo.MsgErro)

        Dim oSemNome = NovoGerenciador()
        ' With no output file name, Exporta returns False and CodErro stays 0.
        Assert.False(oSemNome.Exporta(False))
        Assert.Equal(0, oSemNome.CodErro)

        Dim oParametroDesconhecido = NovoGerenciador()
        ' An unknown parameter gives CodErro 1. Its message starts with the routine name, "Tipo
        ' banco: 0" and "Linha: 10180".
        oParametroDesconhecido.SetParametro("Inexistente=1", 0)
        ExportaComFalha(oParametroDesconhecido)
        Assert.Equal(1, oParametroDesconhecido.CodErro)
        Assert.StartsWith("fInicializaReport (Tipo banco: 0) - Linha: 10180 - ", oParametroDesconhecido.MsgErro)
    End Sub

    <Fact>
    Public Sub SubRelatorio_RecebeSelecaoFormulasEParametros()
        Dim oGerenciador = NovoGerenciador()
        ' A CRSubRelatorio carries its own selection, formulas and parameters. Its selection is
        ' joined with AND to the subreport's own "{SITUACAO.Ativa} = True".
        Dim oSub As New CRSubRelatorio With {.Nome = "Situacoes", .SeletionFormula = "{SITUACAO.Codigo} = 7 OR {SITUACAO.Codigo} = 8"}
        oSub.Formulas.Add(New CRObjeto With {.Nome = "Legenda", .Valor = """Ativas"""})
        oSub.Parametros.Add(New CRObjeto With {.Nome = "Codigo", .Valor = "7"})
        ' Both parameters are named Codigo, and the expected text puts them on one line in the
        ' order they were added: "Texto 7 | Data 2024-02-29".
        oSub.Parametros.Add(New CRObjeto With {.Nome = "Codigo", .Valor = "2024-02-29"})
        oGerenciador.AddSubRelatorio(oSub)

        Dim sTexto = ExportaTexto(oGerenciador)
        Assert.Contains("Seleção: ({SITUACAO.Ativa} = True) AND ({SITUACAO.Codigo} = 7 OR {SITUACAO.Codigo} = 8)", sTexto)
        Assert.Contains("Fórmula: Legenda | ""Ativas""", sTexto)
        Assert.Contains("Parâmetro: Codigo | Texto 7 | Data 2024-02-29", sTexto)

        ' Subreports stay for later runs until cleared.
        Assert.Contains("AND ({SITUACAO.Codigo} = 7", ExportaTexto(oGerenciador))
        ' ClearSubRelatorios removes the added subreport, so its selection no longer appears.
        oGerenciador.ClearSubRelatorios()
        Assert.DoesNotContain("{SITUACAO.Codigo}", ExportaTexto(oGerenciador))

        ' A subreport name the report lacks fails at "Linha: 10210".
        oGerenciador.AddSubRelatorio(New CRSubRelatorio With {.Nome = "Inexistente"})
        ExportaComFalha(oGerenciador)
        Assert.Contains("Linha: 10210", oGerenciador.MsgErro)
    End Sub

    <Fact>
    Public Sub SubRelatorios_DoRelatorioCarregado()
        Dim oGerenciador = NovoGerenciador()
        ' Before Action no report is loaded, so the count is 0 and any index gives "".
        Assert.Equal(0, oGerenciador.GetNSubreports())
        Assert.Equal("", oGerenciador.GetNthSubreportName(0))

        oGerenciador.WindowTitle = "Subrelatórios"
        Assert.True(oGerenciador.Action(1))

        ' After Action(1) the loaded report has one subreport. An index past the end gives "" and
        ' does not throw.
        Assert.Equal(1, oGerenciador.GetNSubreports())
        Assert.Equal("Situacoes", oGerenciador.GetNthSubreportName(0))
        Assert.Equal("", oGerenciador.GetNthSubreportName(1))
        Visualizador("Subrelatórios").Close()
    End Sub

End Class
