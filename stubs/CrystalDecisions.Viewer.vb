' Stand-in for CrystalDecisions.Windows.Forms, the Crystal Reports viewer, which no registry serves
' and which can't run here. It holds only the types and members that CRRelMgr80 calls: a toolbar
' with the Export and Print buttons (their own actions are empty) and a view of the rendered lines
' of its ReportSource.
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Windows.Forms

    Public Enum ToolPanelViewType
        None = 0
    End Enum

    Public Class ExceptionEventArgs
        Inherits EventArgs

        Public ReadOnly Property Exception As Exception
        Public Property Handled As Boolean

        Public Sub New(ByVal pExcecao As Exception)
            Exception = pExcecao
        End Sub

    End Class

    Public Class CrystalReportViewer
        Inherits UserControl

        Private mBarra As New ToolStrip
        Private mPagina As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill,
                                            .ScrollBars = ScrollBars.Both, .WordWrap = False}
        Private mOrigem As Object

        ''' <summary>
        ''' An engine error while rendering; one left not Handled is shown in a message box.
        ''' </summary>
        Public Event HandleException(ByVal source As Object, ByVal e As ExceptionEventArgs)

        Public Property ActiveViewIndex As Integer
        Public Property ShowCloseButton As Boolean
        Public Property ShowLogo As Boolean
        Public Property ShowParameterPanelButton As Boolean
        Public Property ShowGotoPageButton As Boolean
        Public Property ShowGroupTreeButton As Boolean
        Public Property ShowTextSearchButton As Boolean
        Public Property ReuseParameterValuesOnRefresh As Boolean
        Public Property ToolPanelView As ToolPanelViewType

        Public Sub New()
            mBarra.Items.Add("Exportar")
            mBarra.Items.Add("Imprimir")
            Controls.Add(mPagina)
            Controls.Add(mBarra)
        End Sub

        ''' <summary>
        ''' Setting a report logs it on and renders it.
        ''' </summary>
        Public Property ReportSource As Object
            Get
                Return mOrigem
            End Get
            Set(ByVal value As Object)
                mOrigem = value
                mPagina.Clear()
                Dim oRelatorio = TryCast(value, ReportDocument)
                If oRelatorio Is Nothing Then Exit Property
                Try
                    oRelatorio.VerificaTudo()
                    mPagina.Lines = oRelatorio.Linhas().ToArray()
                Catch ex As EngineException
                    Dim oArgs As New ExceptionEventArgs(ex)
                    RaiseEvent HandleException(Me, oArgs)
                    If Not oArgs.Handled Then MessageBox.Show(ex.Message)
                End Try
            End Set
        End Property

        Public Sub Zoom(ByVal pPercentual As Integer)
            mPagina.Font = New Font(FontFamily.GenericMonospace, 9.0! * pPercentual / 100)
        End Sub

        Public Sub ShowProgressAnimation(ByVal pExibe As Boolean)
            UseWaitCursor = pExibe
        End Sub

    End Class

End Namespace
