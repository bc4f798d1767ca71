Imports System.Threading
Imports System.Threading.Tasks
Imports CrystalDecisions.CrystalReports.Engine
Imports System.ComponentModel
Friend Class CustomCRViewer

#Region "Delegate para criação de método customizado no botão Exibe"
    Public Delegate Sub CustomExportDelegate()
    ''' <summary>
    ''' The toolbar buttons call DynamicInvoke with no arguments, so the delegate must take no
    ''' parameters, as CustomExportDelegate does. When it is Nothing, both buttons skip the export.
    ''' </summary>
    Public Property CustomExportMethod As [Delegate]
#End Region

#Region "Métodos para caracteristicas da janela"

#Region "Métodos para redimensionar janela"
    Public WriteOnly Property WindowTop() As Single
        Set(ByVal value As Single)
            mTop = value
        End Set
    End Property

    Public WriteOnly Property WindowLeft() As Single
        Set(ByVal value As Single)
            mLeft = value
        End Set
    End Property

    Public WriteOnly Property WindowHeight() As Single
        Set(ByVal value As Single)
            mHeight = value
        End Set
    End Property

    Public WriteOnly Property WindowWidth() As Single
        Set(ByVal value As Single)
            mWidth = value
        End Set
    End Property
#End Region

#End Region

#Region "Propriedades "
    Public Relatorio As New ReportDocument()
#End Region

#Region "Atributos"
    Private mLoading As Boolean
    Private mHeight As Single
    Private mWidth As Single
    Private mLeft As Single
    Private mTop As Single
    Public mOcorreuErro As Boolean
#End Region

#Region "Eventos do Formulário"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        inicializaMetodoCustomizado()
    End Sub
#End Region

#Region "Funções Publicas"

    Private Sub inicializaMetodoCustomizado()
        For Each ctrl As Control In CRViewer1.Controls
            If TypeOf ctrl Is ToolStrip Then
                Dim myToolStrip As ToolStrip = DirectCast(ctrl, ToolStrip)
                ' Item(1) is an existing toolbar button, and its click now also runs the custom
                ' export alongside its own action. This throws if the toolbar has fewer than two
                ' items.
                AddHandler myToolStrip.Items.Item(1).Click, AddressOf tsItem_Click
                Dim newItem = myToolStrip.Items.Add("")
                newItem.ToolTipText = "Exportar PDF Protegido"
                newItem.Image = My.Resources.iconExport
                newItem.Tag = "99"
                myToolStrip.Items.Insert(0, newItem)

                AddHandler newItem.Click, AddressOf tsNewItem_Click
            End If
        Next
    End Sub

    Private Sub tsNewItem_Click(sender As Object, e As EventArgs)
        If CustomExportMethod IsNot Nothing Then
            ' Exceptions thrown by the export method come back wrapped in
            ' TargetInvocationException.
            CustomExportMethod.DynamicInvoke()
        End If
    End Sub

    Private Sub tsItem_Click(sender As Object, e As EventArgs)
        If CustomExportMethod IsNot Nothing Then
            CustomExportMethod.DynamicInvoke()
        End If
    End Sub

    Public Sub Exibe()
        ' With this off, a refresh prompts for parameter values again instead of reusing the
        ' earlier ones.
        CRViewer1.ReuseParameterValuesOnRefresh = False
        CRViewer1.ReportSource = Relatorio
        CRViewer1.ShowGotoPageButton = True

        ' Show is modeless, so Exibe returns while the report is still open.
        Me.Show()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread while the closing handler waits for it. If the token is cancelled
    ''' first, it throws before Close and the report is not closed here.
    ''' </summary>
    Private Sub FechaRelatorio(ByVal token As CancellationToken)
        token.ThrowIfCancellationRequested()

        Try
            Application.DoEvents()

            Relatorio.Close()

            Application.DoEvents()
        Catch ex As Exception
            ' The form is already closing on the UI thread, which goes on once this task ends.
            mOcorreuErro = True
        End Try
    End Sub

#End Region

#Region "Eventos do Formulário "
    Private Sub CustomCRViewer_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            If mOcorreuErro = False Then
                Application.DoEvents()

                Try
                    ' Errors from disposing the database objects are ignored so the rest of the
                    ' teardown still runs.
                    Relatorio.Database.Tables.Dispose()
                    Relatorio.Database.Dispose()
                Catch ex As Exception
                End Try

                ' Clear the source
                CRViewer1.ReportSource = Nothing

                Application.DoEvents()

                Dim source As CancellationTokenSource = New CancellationTokenSource()

                Dim token As CancellationToken = source.Token

                Dim oTarefa As Task = Task.Factory.StartNew(Sub() FechaRelatorio(token), token)

                Application.DoEvents()

                ' Gives the task a short window before cancelling. Once Close has started,
                ' cancelling does not stop it.
                System.Threading.Thread.Sleep(10)

                ' Cancel the cancellation token source
                source.Cancel()

                ' Waits for the task, so the report is not disposed while it is being closed. A
                ' cancelled task ends without raising here.
                Task.WaitAny(oTarefa)

                ' The viewer's source is cleared before the report is disposed. Relatorio is
                ' Nothing afterwards, so calling Exibe again on this instance fails.
                Relatorio.Dispose()
                Relatorio = Nothing
                CRViewer1.Dispose()
            End If

            ' Reset the error flag
            mOcorreuErro = False
        Catch ex As Exception
            ' Seta flag de erro na abertura do relatório
            mOcorreuErro = True
            ' Close runs Closing again with the flag set, which skips the cleanup and resets the
            ' flag.
            Me.Close()
        End Try
    End Sub

    Private Sub CRViewer1_HandleException(ByVal source As Object, ByVal e As CrystalDecisions.Windows.Forms.ExceptionEventArgs) Handles CRViewer1.HandleException
        If TypeOf e.Exception Is CrystalDecisions.CrystalReports.Engine.EngineException Then
            Dim crException As CrystalDecisions.CrystalReports.Engine.EngineException
            crException = CType(e.Exception, CrystalDecisions.CrystalReports.Engine.EngineException)

            ' Only these two ErrorIDs are marked handled. Any other engine error or other
            ' exception is left to the viewer's default handling.
            If crException.ErrorID = &H1700 Then
                ' Notifica toolbar que excessão foi tratada.
                e.Handled = True
                MessageBox.Show("Ocorreu um erro ao tentar conectar com o banco de dados.")
            ElseIf crException.ErrorID = &H1800 Then
                ' Notifica toolbar que excessão foi tratada.
                e.Handled = True
                MessageBox.Show("Parâmetros de login incorretos. Verifique seu usuário e senha.")
            End If

        End If

    End Sub

    Private Sub CustomCRViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
#End Region

End Class
