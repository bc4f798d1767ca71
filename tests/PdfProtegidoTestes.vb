Imports iTextSharp.text.pdf

Public Class PdfProtegidoTestes
    Inherits TesteComDialogos

    ''' <summary>
    ''' Fills the password and confirmation boxes and then clicks the named button. Find searches
    ''' nested controls, and Single fails the test if a name matches no control or more than one.
    ''' </summary>
    Private Shared Sub Preenche(ByVal pJanela As Form, ByVal pSenha As String, ByVal pConfirmacao As String, ByVal pBotao As String)
        pJanela.Controls.Find("txSenha", True).Single().Text = pSenha
        pJanela.Controls.Find("txConfirmaSenha", True).Single().Text = pConfirmacao
        DirectCast(pJanela.Controls.Find(pBotao, True).Single(), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub DialogoDeSenha_ConfereASenha()
        Dim sSenha As String = Nothing
        Using oJanela As New fInsereSenhaArquivo
            AddHandler oJanela.SenhaPDF, Sub(s) sSenha = s
            oJanela.Show()
            ' Each of these three tries fails a different check: a password that is only blank, an
            ' empty confirmation, and two values that differ. The test expects their three
            ' messages in that order, and an empty string as the reported password.
            Preenche(oJanela, " ", "abc", "btnAplica")
            Preenche(oJanela, "abc", "", "btnAplica")
            Preenche(oJanela, "abc", "abd", "btnAplica")
            Assert.Equal({"Informe uma senha!", "Confirme a senha!", "As senhas digitadas não conferem! Verifique."}, Dialogos.Mensagens)
            Assert.Equal("", sSenha)

            ' " abc " with "abc" is accepted, so the password is trimmed before the two are
            ' compared. The trimmed "abc" is reported, and the form ends with OK.
            Preenche(oJanela, " abc ", "abc", "btnAplica")
            Assert.Equal("abc", sSenha)
            Assert.Equal(DialogResult.OK, oJanela.DialogResult)
        End Using

        ' A second form checks Cancel on its own, apart from the OK result of the first. Cancel
        ' wins even though the two passwords match.
        Using oJanela As New fInsereSenhaArquivo
            oJanela.Show()
            Preenche(oJanela, "abc", "abc", "btnCancela")
            Assert.Equal(DialogResult.Cancel, oJanela.DialogResult)
        End Using
    End Sub

    Private Shared Function BarraDoVisualizador(ByVal pGerenciador As CRGerenciadorRelatorios, ByVal pTitulo As String) As ToolStrip
        ' The title is set before Action(1) so that Visualizador can find the viewer window by it.
        ' The function returns that window's only toolbar.
        pGerenciador.WindowTitle = pTitulo
        Assert.True(pGerenciador.Action(1))
        Return Controles(Of ToolStrip)(Visualizador(pTitulo)).Single()
    End Function

    <Fact>
    Public Sub BotaoExportarPdfProtegido_GravaOPdfComSenha()
        Dim sPasta = NovaPasta()
        Dim sSugestao As String = Nothing
        Dim oBarra = BarraDoVisualizador(NovoGerenciador(), "PDF protegido")
        Dim oBotao = oBarra.Items.Cast(Of ToolStripItem)().First()
        Assert.Equal("Exportar PDF Protegido", oBotao.ToolTipText)
        Assert.Equal("99", oBotao.Tag)

        ' This answers every dialog the click opens. The password form gets matching passwords.
        ' Any other dialog is taken as the save dialog: it records the suggested name from the
        ' combo box ending in ".pdf", types the target path and confirms.
        Dialogos.Responde =
            Sub(oJanela)
                If TypeOf oJanela Is fInsereSenhaArquivo Then
                    Preenche(oJanela, "s3nha", "s3nha", "btnAplica")
                Else
                    Dim oNome = Controles(Of ComboBox)(oJanela).Single(Function(c) c.Text.EndsWith(".pdf"))
                    sSugestao = oNome.Text
                    oNome.Text = Path.Combine(sPasta, "Vendas.PDF")
                    DirectCast(oJanela.AcceptButton, Button).PerformClick()
                End If
            End Sub
        oBotao.PerformClick()

        Assert.Equal({"Exportação concluída com sucesso!"}, Dialogos.Mensagens)
        ' The suggested name is lowercase. The file keeps the typed "Vendas.PDF" casing and is the
        ' only file in the folder.
        Assert.Equal("vendas.pdf", sSugestao)
        Assert.Equal({Path.Combine(sPasta, "Vendas.PDF")}, Directory.GetFiles(sPasta))
        ' Opening without a password must throw BadPasswordException. With "s3nha" given as ASCII
        ' bytes, the file opens and reports that it is encrypted.
        Assert.Throws(Of BadPasswordException)(Function() New PdfReader(Path.Combine(sPasta, "Vendas.PDF")))
        Assert.True(New PdfReader(Path.Combine(sPasta, "Vendas.PDF"), Text.Encoding.ASCII.GetBytes("s3nha")).IsEncrypted())
        oBarra.FindForm().Close()
    End Sub

    <Fact>
    Public Sub SegundoBotaoDaBarra_ExportaEAceitaCancelamento()
        Dim oBarra = BarraDoVisualizador(NovoGerenciador(), "PDF cancelado")

        ' Every dialog is answered with its Cancel button, so the export started from item index 2
        ' must end with the cancellation message alone.
        Dialogos.Responde = Sub(oJanela) DirectCast(oJanela.Controls.Find("btnCancela", True).Single(), Button).PerformClick()
        oBarra.Items(2).PerformClick()

        Assert.Equal({"Exportação cancelada pelo usuário!"}, Dialogos.Mensagens)

        oBarra.FindForm().Close()
    End Sub

End Class
