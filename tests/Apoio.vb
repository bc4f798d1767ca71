Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers, as a user would, the modal dialogs that the code under test opens: records the text of
''' each message box and closes it, and hands every other new form to Responde.
''' </summary>
Friend Class Dialogos
    Implements IDisposable

    Public ReadOnly Mensagens As New List(Of String)
    Public Responde As Action(Of Form)
    Private ReadOnly mVistos As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
    Private WithEvents mRelogio As New Timer With {.Interval = 100, .Enabled = True}

    Private Sub mRelogio_Tick(sender As Object, e As EventArgs) Handles mRelogio.Tick
        For Each oForm In Application.OpenForms.Cast(Of Form)().ToList()
            If Not mVistos.Add(oForm) Then Continue For
            If oForm.GetType().Name = "MessageBoxForm" Then
                Mensagens.Add(CStr(oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm)))
                oForm.BeginInvoke(New Action(AddressOf oForm.Close))
            ElseIf Responde IsNot Nothing Then
                oForm.BeginInvoke(New Action(Sub() Responde(oForm)))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mRelogio.Dispose()
    End Sub

End Class

''' <summary>
''' Every test runs with its dialogs answered, so that none waits on a message box.
''' </summary>
Public MustInherit Class TesteComDialogos
    Implements IDisposable

    Friend ReadOnly Dialogos As New Dialogos

    Public Sub Dispose() Implements IDisposable.Dispose
        Dialogos.Dispose()
    End Sub

End Class

Friend Module Apoio

    ''' <summary>
    ''' A manager for the sample report, given as a Windows path, with method 0, class 0.
    ''' </summary>
    Public Function NovoGerenciador(Optional ByVal pServidor As String = "SRV01", Optional ByVal pUsuario As String = "joao") As CRGerenciadorRelatorios
        Dim oGerenciador As New CRGerenciadorRelatorios
        oGerenciador.ReportFileName = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\Vendas.rpt"
        oGerenciador.LogOnServer(pServidor, pUsuario, "segredo")
        Return oGerenciador
    End Function

    Public Function NovaPasta() As String
        Dim sPasta = Path.Combine(Path.GetTempPath(), "crrelmgr80-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sPasta)
        Return sPasta
    End Function

    ''' <summary>
    ''' Exports the report as plain text (legacy format code 8) and returns what was written.
    ''' </summary>
    Public Function ExportaTexto(ByVal pGerenciador As CRGerenciadorRelatorios) As String
        Dim sArquivo = Path.Combine(NovaPasta(), "saida.txt")
        pGerenciador.PrintFileName = sArquivo
        pGerenciador.PrintFormatType = 8
        Assert.True(pGerenciador.Exporta(False), pGerenciador.MsgErro)
        Return File.ReadAllText(sArquivo)
    End Function

    ''' <summary>
    ''' The table lines of the plain-text export, the report's first and then its subreports'.
    ''' </summary>
    Public Function TabelasExportadas(ByVal pGerenciador As CRGerenciadorRelatorios) As List(Of String)
        Return ExportaTexto(pGerenciador).Split(ChrW(10)).Where(Function(l) l.StartsWith("Tabela:")).ToList()
    End Function

    Public Sub ExportaComFalha(ByVal pGerenciador As CRGerenciadorRelatorios)
        pGerenciador.PrintFileName = Path.Combine(NovaPasta(), "x.txt")
        Assert.False(pGerenciador.Exporta(False))
    End Sub

    Public Function Controles(Of T As Control)(ByVal pPai As Control) As IEnumerable(Of T)
        Return pPai.Controls.Cast(Of Control)().SelectMany(Function(c) If(TypeOf c Is T, {DirectCast(c, T)}, {}).Concat(Controles(Of T)(c)))
    End Function

    Public Function Visualizador(ByVal pTitulo As String) As Form
        Application.DoEvents()
        Return Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text = pTitulo)
    End Function

End Module
