' Wraps a Crystal Reports ReportDocument so callers can set up a report through properties and
' methods, then either show it in a viewer window or export or print it without showing one. The
' setters only store values in fields. fInicializaReport reads them all when Action or Exporta
' runs: it loads the .rpt file, applies database logon details chosen by the method and class
' codes, then applies the selection formula, formulas, parameters and subreport settings. Action
' leaves the loaded report in the viewer and gives it CustomExportMethod, which exports a PDF
' through fExporta and encrypts it with iTextSharp. Exporta loads the report the same way in a
' hidden viewer, exports through fExportaInterno and then disposes the report. Failures of these
' runs go into CodErro and MsgErro, and formulas and parameters are cleared after each run, so
' they must be set again before the next one.
Imports System.Drawing
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ADODB
Imports System.IO
Imports iTextSharp.text.pdf

Public Class CRGerenciadorRelatorios

#Region "Shadow Class para Exportar PDF com Senha"

    'Shadow para Exportar PDF com senha
    Private WithEvents fInsereSenhaArq As fInsereSenhaArquivo
    ''' <summary>
    ''' Holds the password last raised by the password dialog's SenhaPDF event. CustomExportMethod
    ''' reads it after that dialog closes with OK and treats Nothing as an empty password. The field
    ''' keeps its value from one export to the next.
    ''' </summary>
    Private mSenhaPDF As String

#End Region

    ''' <summary>
    ''' Credentials given to the three-argument constructor. In this class they are only read back
    ''' through Domain, User and Pwd; database logon uses mUsrID and mUsrPWD, which LogOnServer
    ''' sets.
    ''' </summary>
    Dim mDomain As String
    Dim mUser As String
    Dim mPwd As String

    Public Sub New(ByVal Dominio As String, ByVal Usuario As String, ByVal Senha As String)

        mDomain = Dominio
        mUser = Usuario
        mPwd = Senha

    End Sub
    Public ReadOnly Property Domain() As String
        Get
            Domain = mDomain

        End Get
    End Property
    Public ReadOnly Property User() As String
        Get
            User = mUser

        End Get
    End Property
    Public ReadOnly Property Pwd() As String
        Get
            Pwd = mPwd

        End Get
    End Property

    'Objetos utilizados para operacoes com os relatorios.
    Dim WithEvents customCRViewer As CustomCRViewer
    ''' <summary>
    ''' The report being worked on. fInicializaReport replaces it with a new ReportDocument on every
    ''' run, and Action hands it to the viewer. fExportaInterno closes it, disposes it and sets it
    ''' to Nothing, so GetNSubreports and GetNthSubreportName only see subreports between a load and
    ''' that disposal.
    ''' </summary>
    Dim oReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument

    ''' <summary>
    ''' Both are built inside one export call and set back to Nothing when it ends, so they hold a
    ''' value only while that export runs.
    ''' </summary>
    Dim diskFileDestinationOptions As DiskFileDestinationOptions
    Dim exportOptions As ExportOptions

    'Instancia
    Dim mInstancia As Short = 1 'instancia ativa

    'Propriedades de indicacao de erro

    Dim mCodErro As Integer
    Dim mMsgErro As String = ""

    'string de conexao
    Dim mConnect As String = ""

    'Variaveis para controle de formulas.
    Dim mFormula() As TD_Registro
    ''' <summary>
    ''' Set to True once SetFormula stores an entry. fInicializaReport walks mFormula only when this
    ''' flag is set, because mFormula is Nothing after every run and UBound would raise on it.
    ''' </summary>
    Dim mTemFormula As Boolean

    'Variaveis para controle de parametros.
    Dim mParam() As TD_Registro
    ''' <summary>
    ''' Same role for mParam: true only after SetParametro since the last run cleared both the array
    ''' and the flag.
    ''' </summary>
    Dim mTemParam As Boolean

    'Sub-relatorios
    Dim mSubRels As New Microsoft.VisualBasic.Collection

    'informacoes sobre conexao com a base de dados
    Dim mDataSource As String = "" 'Server/DSN
    ''' <summary>
    ''' Database user and password stored by LogOnServer and written into every table's logon info.
    ''' Under method 0 with class 1, the user name in upper case also prefixes a subreport table
    ''' location.
    ''' </summary>
    Dim mUsrID As String = ""
    Dim mUsrPWD As String = ""

    'nome do arquivo de relatorio
    Dim mReportFileName As String = ""
    ''' <summary>
    ''' Bare file name of the loaded report, for example Vendas.rpt. fInicializaReport overwrites it
    ''' on every load. It becomes the report title, the viewer's Name, the logon ReportName and the
    ''' default name offered for the PDF export.
    ''' </summary>
    Dim mReportFileNameExport As String = ""

    'formula de selecao.
    Dim mSeletionFormula As String = ""

    'caption da janela de relatorios 
    Dim mCaption As String = ""

    'altura da janela de relatorios em twips
    Dim mHeight As Single

    'largura da janela de relatorios em twips
    Dim mWidth As Single

    'coordenadas da janela de relatorios em twips
    Dim mLeft As Single
    Dim mTop As Single

    'indica se deve mostrar o group tree
    Dim mDisplayGroupTree As Boolean = True

    'indica se deve mostrar o botao search expert
    Dim mEnableSearchExpertButton As Boolean

    'delimitador de campos
    Dim mCharFieldDelimiter As String = ""

    'Exportacao
    Dim mDestinationType As CrExpDestinationType
    ''' <summary>
    ''' Target file for exports. It must not be blank unless mDestinationType is crImprDestination,
    ''' which prints instead; Exporta, fExporta and fExportaInterno all end early and return False
    ''' when it is blank.
    ''' </summary>
    Dim mDiskFileName As String = ""
    Dim mPrintFileType As Short
    ''' <summary>
    ''' Set through PrintFormatType after its remapping, or forced to PDF by CustomExportMethod.
    ''' That forced value stays for later exports.
    ''' </summary>
    Dim mFormatType As CrExpFormatType

    'Instancia do banco de dados
    Dim mCnxString As String = ""
    ''' <summary>
    ''' Database class code, which in this class is set only through the ### form of WindowTitle. In
    ''' fInicializaReport it selects the provider, whether table attributes are rewritten, and which
    ''' reports and subreports get VerifyDatabase.
    ''' </summary>
    Dim mBDClasse As Short
    Dim mProvider As String = ""
    Dim mCatalogoInicial As String = ""
    ''' <summary>
    ''' Method code from the same ### string. Value 0 applies mDataSource as ServerName, or a
    ''' DSN-built ODBC string under class 4. Value 1 builds OLE DB settings from mCnxString. Any
    ''' other value leaves each table's logon info as stored in the report.
    ''' </summary>
    Dim mBDMetodo As Short

    ''' <summary>
    ''' Signature of the export callback. Action gives the viewer one that points to
    ''' CustomExportMethod, so an export started from the viewer runs in this class against the
    ''' oReport loaded by Action.
    ''' </summary>
    Public Delegate Sub ExportDelegate()

    ' Instancia 
    Public WriteOnly Property InstanciaAtiva() As Short
        Set(ByVal Value As Short)
            mInstancia = Value

        End Set
    End Property

    ' devolve (codigo de erro da ultima operacao)
    Public ReadOnly Property CodErro() As Integer
        Get
            CodErro = mCodErro

        End Get
    End Property

    ' descricao de erro da ultima operacao
    Public ReadOnly Property MsgErro() As String
        Get
            MsgErro = mMsgErro

        End Get
    End Property

    ' GR_AddSubreport
    Public Sub AddSubRelatorio(ByRef pSubRel As CRSubRelatorio)

        ' Entries stay in mSubRels across runs until ClearSubRelatorios is called. Every run
        ' applies all of them again, in the order added; the collection is 1-based, which matches
        ' the loop in fInicializaReport.
        mSubRels.Add(pSubRel)

    End Sub

    ' GR_ClearSubReports
    Public Sub ClearSubRelatorios()

        mSubRels = Nothing
        ' Swapping in a new collection drops every stored subreport at once. Until this is called,
        ' subreport settings carry over from one run to the next.
        mSubRels = New Microsoft.VisualBasic.Collection

    End Sub

    ' GR_SetParameters
    Public Sub SetParametro(ByVal pParametro As String, ByVal pIndice As Short)

        ' Errors are resumed, so a malformed argument never raises. Without an "=", Pos is 0 and
        ' Left(..., -1) raises; that step is skipped, so the entry gets no name and the whole
        ' trimmed text becomes its value.
        On Error Resume Next

        Dim Pos As Short
        Dim Name As String
        Dim Value As String

        ' Splits at the first "=" only, so the value may itself contain "=". Example: "Cliente =
        ' 42" gives Pos 9, Name "Cliente" and Value "42".
        Pos = InStr(pParametro, "=")
        Name = Trim(Left(pParametro, Pos - 1))
        Value = Trim(Mid(pParametro, Pos + 1))

        ' The array is resized to pIndice + 1 slots and the earlier ones are kept. Indexes are
        ' expected in ascending order: a later call with a lower index truncates the entries above
        ' it, and a skipped index leaves an empty slot.
        ReDim Preserve mParam(pIndice)
        mParam(pIndice).Nome = Name
        mParam(pIndice).Valor = Value

        ' Marks that mParam holds entries, so the next fInicializaReport looks each name up in the
        ' main report's ParameterFields.
        mTemParam = True


    End Sub

    Public WriteOnly Property WindowTitle() As String
        Set(ByVal Value As String)
            'Adicionado para permitir passagem da string de conexao sem utilizar o metodo Connect
            If Left(Value, 3) = "###" Then
                ' The ### form carries the class and method codes as single characters at
                ' positions 4 and 5, and the connection string from position 6 on. Both positions
                ' must hold digits, since each is converted to Short. Example: "###21Data
                ' Source=srv;x" sets class 2, method 1 and mCnxString "Data Source=srv;x". The
                ' length Len - 4 runs past the end, and Mid stops at the end of the string.
                mBDClasse = Mid$(Value, 4, 1)
                mBDMetodo = Mid$(Value, 5, 1)
                mCnxString = Mid$(Value, 6, (Len(Value) - 4))
            ElseIf Left(Value, 3) = "@@@" Then

                'Diretorio de imagens
                CRParametros.DiretorioImagem = Right(Value, Len(Value) - 3)
            Else
                mCaption = Value
            End If
        End Set
    End Property

    ' posicao vertical
    Public WriteOnly Property WindowTop() As Single
        Set(ByVal Value As Single)
            mTop = Value
        End Set
    End Property

    ' posicao horizontal
    Public WriteOnly Property WindowLeft() As Single
        Set(ByVal Value As Single)
            mLeft = Value
        End Set
    End Property

    ' altura da janela de relatorios
    Public WriteOnly Property WindowHeight() As Single
        Set(ByVal Value As Single)
            mHeight = Value
        End Set
    End Property

    ' largura
    Public WriteOnly Property WindowWidth() As Single
        Set(ByVal Value As Single)
            mWidth = Value
        End Set
    End Property

    ' nome do arquivo de relatorio
    Public Property ReportFileName() As String
        Get
            ReportFileName = mReportFileName
        End Get
        Set(ByVal Value As String)
            mReportFileName = Value
        End Set
    End Property

    Public Property ReportFileNameExport() As String
        Get
            ReportFileNameExport = mReportFileNameExport
        End Get
        Set(ByVal Value As String)
            mReportFileNameExport = Value
        End Set
    End Property
    ' nome do arquivo de relatorio do sub-relatorio a ser exibido
    Public WriteOnly Property SubreportToChange() As String
        Set(ByVal Value As String)
            On Error Resume Next
        End Set
    End Property

    Public WriteOnly Property Connect() As String
        Set(ByVal Value As String)
            On Error Resume Next

            ' Only read under method 1, where the value after "Source=" is cut out of it for
            ' classes 0 and 2.
            mCnxString = Value

        End Set
    End Property

    ' servidor, usuario e senha da base de dados
    Public Sub LogOnServer(ByVal pServer As String, ByVal pUsr As String, ByVal pPwd As String)

        On Error Resume Next

        ' How mDataSource is used depends on the codes. It is the ServerName under method 0 and
        ' the DSN given to getCnnString for class 4. Under method 1 it is the initial catalog for
        ' classes 1 and 2, and for classes 0 and 2 it is then replaced by the Source= value from
        ' mCnxString.
        mDataSource = pServer
        mUsrID = pUsr
        mUsrPWD = pPwd

    End Sub

    ' formula de criterio para selecao de registro
    Public WriteOnly Property SelectionFormula() As String
        Set(ByVal Value As String)
            On Error Resume Next

            ' Combined with the report's stored formula in fInicializaReport. Action and Exporta
            ' clear it after their run; fExporta leaves it as is.
            mSeletionFormula = Value

        End Set
    End Property

    ' SetWindowOptionsShowGroupTreeButton - Indica se deve exibir a tela
    ' do group tree
    Public WriteOnly Property WindowShowGroupTree() As Boolean
        Set(ByVal Value As Boolean)
            mDisplayGroupTree = Value
        End Set
    End Property

    ' SetWindowOptionsShowPrintSetupButton - Indica se deve exibir a tela
    ' de preparacao da impressao.
    Public WriteOnly Property WindowShowPrintSetupBtn() As Boolean
        Set(ByVal Value As Boolean)
            On Error Resume Next

        End Set
    End Property

    ' SetWindowOptionsShowSearchButton - Indica se deve exibir o botao search expert.
    Public WriteOnly Property WindowShowSearchBtn() As Boolean
        Set(ByVal Value As Boolean)
            mEnableSearchExpertButton = Value
        End Set
    End Property

    ' GR_SetFormulas
    Public Sub SetFormula(ByVal pFormula As String, ByVal pIndice As Short)

        On Error Resume Next

        Dim Pos As Short
        Dim Name As String
        Dim Value As String

        ' Same split rules as SetParametro. The value is the whole formula text assigned to the
        ' matching formula field. Example: "Titulo = 'Vendas'" stores Nome "Titulo" and Valor
        ' "'Vendas'".
        Pos = InStr(pFormula, "=")
        Name = Trim(Left(pFormula, Pos - 1))
        Value = Trim(Mid(pFormula, Pos + 1))

        ' Same resizing rule as mParam: ascending indexes are expected, and a lower index
        ' truncates the entries above it.
        ReDim Preserve mFormula(pIndice)
        mFormula(pIndice).Nome = Name
        mFormula(pIndice).Valor = Value

        mTemFormula = True

    End Sub

    ' MR_SectionFont(pIndice) = pSectionFont
    Public Sub SetSectionFont(ByVal pSectionFont As String, ByVal pIndice As Short)
        On Error Resume Next

    End Sub

    ' MR_Subreport_Count
    Public Function GetNSubreports() As Short
        On Error Resume Next

        GetNSubreports = 0
        ' Set to 0 first, so when oReport has no loaded document and Count raises, On Error Resume
        ' Next leaves the result at 0.
        GetNSubreports = oReport.Subreports.Count

    End Function


    Public WriteOnly Property PrintFileType() As Short
        Set(ByVal Value As Short)
            On Error Resume Next

            ' Set MR_PrintFileType
            mPrintFileType = Value

        End Set
    End Property

    Public WriteOnly Property PrintFormatType() As CrExpFormatType
        Set(ByVal Value As CrExpFormatType)
            On Error Resume Next
            ' Select Case runs only the first branch that matches, and Value is not matched again
            ' after it is reassigned. So 32 is stored as crExpHTML40, while crExpHTML40 passed in
            ' is stored as crExpCharSeparatedValues.
            Select Case Value

                Case CrExpFormatType.crExpHTML40
                    Value = CrExpFormatType.crExpCharSeparatedValues

                Case 35
                    Value = CrExpFormatType.crExpExactRichText

                Case 21, 27, 29, 36
                    Value = CrExpFormatType.crExpExcel50

                Case 24
                    Value = CrExpFormatType.crExpHTML32Standard

                Case 32
                    Value = CrExpFormatType.crExpHTML40

                Case 31
                    Value = CrExpFormatType.crExpPortableDocFormat

                Case CrExpFormatType.crExpText
                    Value = CrExpFormatType.crExpTabSeparatedText

                Case 8
                    Value = CrExpFormatType.crExpText

                Case 14
                    Value = CrExpFormatType.crExpWordForWindows

                Case 37
                    Value = CrExpFormatType.crExpXML

                ' Numbers in the empty Case branches, and any value not listed, are stored
                ' unchanged.
                Case 22

                Case 23

                Case 25

                Case 26

                Case 28

                Case 30

                Case 33

                Case 34

            End Select
            mFormatType = Value
        End Set
    End Property

    Public WriteOnly Property PrintFileName() As String
        Set(ByVal Value As String)
            ' Set MR_PrintFileName
            mDiskFileName = Value

        End Set
    End Property
    Public WriteOnly Property PrintFileCharSepSeparator() As String
        Set(ByVal Value As String)
            ' Set MR_PrintFileCharSeparator
            mCharFieldDelimiter = Value

        End Set
    End Property

    Public WriteOnly Property Destination() As CrExpDestinationType
        Set(ByVal Value As CrExpDestinationType)
            On Error Resume Next

            ' Set MR_Destination
            mDestinationType = Value

        End Set
    End Property

    ' MR_Subreport_Name(pArg)
    Public Function GetNthSubreportName(ByVal pArg As Short) As String

        On Error Resume Next

        GetNthSubreportName = ""
        ' Same zero-first pattern as GetNSubreports: an index out of range or an unloaded report
        ' returns an empty name.
        GetNthSubreportName = oReport.Subreports(pArg).Name
        Exit Function

    End Function

    Public Sub Reset()

        On Error Resume Next

        ' nao ha propriedade ClassName na instancia do oReport.

    End Sub

    Public Function Action(ByVal pArg As Short) As Boolean
        On Error GoTo ReportError

        If Trim(Dir(CRParametros.DiretorioImagem, FileAttribute.Normal)) <> "" And CRParametros.DiretorioImagem <> "" Then
        End If

        'Criacao do oReport
        Action = False

        'Carga do oReport
        If Not fInicializaReport() Then GoTo ReportFinishRoutine

        ' Each call creates a new viewer, and the WithEvents field points to the latest one.
        customCRViewer = New CustomCRViewer()
        ' The viewer runs this delegate for exports, so an export from the shown window goes
        ' through CustomExportMethod and uses the oReport loaded above without loading it again.
        Dim cm As New ExportDelegate(AddressOf Me.CustomExportMethod)
        customCRViewer.CustomExportMethod = cm

        'Titulo do Oreport
        With customCRViewer
            .Text = mCaption

            'Dimensoes
            .WindowHeight = mHeight
            .WindowWidth = mWidth

            'Coordenadas
            .WindowLeft = mLeft
            .WindowTop = mTop

            'Instancia do relatorio
            .Relatorio = oReport

            'Exibicao forcada.
            .Exibe()

            'Propriedades do Oreport
            .CRViewer1.ShowGroupTreeButton = mDisplayGroupTree
            .CRViewer1.ShowTextSearchButton = mEnableSearchExpertButton

            'Exibicao do logotipo
            ' Desabilita tela de carga 05/08/2019
            .CRViewer1.ShowLogo = False

            'Nome do Arquivo de Exportação
            .CRViewer1.Name = ReportFileNameExport

            .CRViewer1.Show()

            'Forca exibicao.
            .CRViewer1.Zoom(100)

            ' Repeats until the engine reports the document as loaded, with the progress animation
            ' on; the animation is switched off once the loop ends.
            While Not .Relatorio.IsLoaded
                'Animacao
                .CRViewer1.ShowProgressAnimation(True)
            End While

            .CRViewer1.ShowProgressAnimation(False)

        End With


        ' True only if loading and showing got this far. When fInicializaReport fails, Action
        ' returns False and CodErro and MsgErro hold the reason set there.
        Action = True

ReportFinishRoutine:

        ' This run has used up the selection formula, formulas and parameters. oReport itself
        ' stays loaded in the viewer, so later exports from that window can still use it.
        mSeletionFormula = ""
        mFormula = Nothing
        mParam = Nothing
        mTemParam = False
        mTemFormula = False

        Exit Function

ReportError:

        ' The error is only recorded, never raised. Control then goes to the same clean-up as the
        ' success path.
        mCodErro = Err.Number
        mMsgErro = Err.Description
        Resume ReportFinishRoutine
        Resume

    End Function

#Region "Visao1 - Funcao Principal referente ao Relatorio obtido do DataSet"
    ''' <summary>
    ''' Carrega o relatorio em uma janela oculta e exporta conforme as opcoes definidas.
    ''' </summary>
    Public Function Exporta(ByVal mTemPrompt As Boolean) As Boolean
        On Error GoTo ReportError

        Exporta = False

        ' Printing needs no file. For any other destination, a blank file name ends the call at
        ' once with False, and CodErro is left unchanged.
        If mDestinationType <> CrExpDestinationType.crImprDestination Then
            If Trim(mDiskFileName) = "" Then GoTo ReportFinishRoutine
        End If

        'Carga do oReport
        If Not fInicializaReport() Then GoTo ReportFinishRoutine

        ' Built like the viewer in Action but never given an export delegate, because the export
        ' here runs directly through fExportaInterno.
        customCRViewer = New CustomCRViewer()
        'Titulo do Oreport
        With customCRViewer

            .Text = mCaption
            'Dimensoes
            .WindowHeight = mHeight
            .WindowWidth = mWidth
            'Coordenadas

            .WindowLeft = mLeft
            .WindowTop = mTop

            'Instancia do relatorio
            .Relatorio = oReport
            'Exibicao forcada.
            .Exibe()
            ' Exibe is followed right away by Hide, so the report renders in the viewer but no
            ' window stays visible while it exports.
            .Hide()

            'Propriedades do Oreport
            .CRViewer1.ShowGroupTreeButton = mDisplayGroupTree
            .CRViewer1.ShowTextSearchButton = mEnableSearchExpertButton

            'Exibicao do logotipo

            ' Desabilita tela de carga 05/08/2019
            .CRViewer1.ShowLogo = False

            .CRViewer1.Show()

            'Forca exibicao.
            .CRViewer1.Zoom(100)

            While Not .Relatorio.IsLoaded
                'Animacao
                .CRViewer1.ShowProgressAnimation(True)
            End While

            .CRViewer1.ShowProgressAnimation(False)
        End With

        ' fExportaInterno disposes oReport whatever the outcome, so the viewer is closed right
        ' after, and any further run has to load the report again.
        If fExportaInterno(mTemPrompt) Then
            Exporta = True
        End If
        customCRViewer.Close()

ReportFinishRoutine:
        ' Same reset as in Action: the next Exporta needs its formulas, parameters and selection
        ' formula set again.
        mSeletionFormula = ""
        mFormula = Nothing
        mParam = Nothing
        mTemParam = False
        mTemFormula = False

        Exit Function

ReportError:

        mCodErro = Err.Number
        mMsgErro = Err.Description
        ' The hidden viewer is closed on this path too, and with it the report it holds.
        If Not customCRViewer Is Nothing Then customCRViewer.Close()
        Resume ReportFinishRoutine
        Resume

    End Function

    ''' <summary>
    ''' Asks for a password, then a PDF file name, exports to a temporary file next to it and
    ''' encrypts that file into the chosen name. Cancelling either dialog only shows a notice. Once
    ''' the password dialog is confirmed, mFormatType, mDestinationType and mDiskFileName are
    ''' changed, and those values stay for later exports.
    ''' </summary>
    Private Sub CustomExportMethod()
        Dim pathTemp As String = ""
        Dim senhaPDF As String = ""
        Dim svfdExportacao As SaveFileDialog = New SaveFileDialog
        Try
            ' fInsereSenhaArq is declared WithEvents, so its SenhaPDF event reaches
            ' fInsereSenhaArq_SenhaPDF, which stores the password in mSenhaPDF.
            fInsereSenhaArq = New fInsereSenhaArquivo()
            If fInsereSenhaArq.ShowDialog() = DialogResult.OK Then
                senhaPDF = If(mSenhaPDF, "")

                mFormatType = CrExpFormatType.crExpPortableDocFormat
                mDestinationType = CrExpDestinationType.crExpDataFile
                ' ReportFileNameExport holds only the bare file name set by fInicializaReport. It
                ' makes the non-blank check in fExporta pass and seeds the default name in the
                ' save dialog.
                mDiskFileName = ReportFileNameExport

                svfdExportacao.Title = "Salvar arquivo como..."
                svfdExportacao.Filter = "PDF|*.pdf"
                svfdExportacao.DefaultExt = ".pdf"
                ' Example: ReportFileNameExport "Vendas.RPT" is lower-cased to "vendas.rpt", and
                ' the dialog then offers "vendas.pdf".
                svfdExportacao.FileName = mDiskFileName.ToLower.Replace(".rpt", ".pdf")

                If svfdExportacao.ShowDialog = DialogResult.OK Then

                    ' Example: "C:\Saida\Vendas.PDF" becomes "C:\Saida\Vendas_temp.PDF", the
                    ' extension matched in any case. The unencrypted export goes to this path, and
                    ' ApllyPWDToPDF writes the encrypted copy under the chosen name.
                    pathTemp = Regex.Replace(svfdExportacao.FileName, "\.pdf$", "_temp$0", RegexOptions.IgnoreCase)

                    ' ExportaCmDialog exports without reloading, using the report that Action left
                    ' loaded. PDF is not an HTML format, so pathTemp becomes the disk file name of
                    ' the export.
                    If ExportaCmDialog(False, pathTemp) = True Then

                        ' Reset here so that only a failure inside ApllyPWDToPDF can make it
                        ' nonzero before the success check below.
                        mCodErro = 0
                        ApllyPWDToPDF(senhaPDF, pathTemp)

                        ' exibir mensagem: tipo OK, texto: "Exportação concluída com sucesso!",
                        ' only when ApllyPWDToPDF recorded no error.
                        If mCodErro = 0 Then MessageBox.Show("Exportação concluída com sucesso!", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                Else
                    ' Exportacao cancelada pelo usuario - alerta
                    MessageBox.Show("Exportação cancelada pelo usuário!", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Else
                ' Exportacao cancelada pelo usuario - alerta
                MessageBox.Show("Exportação cancelada pelo usuário!", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            ' VB fills Err from the caught exception. If the failure came before the save dialog,
            ' pathTemp is still empty; fDeletePDF then fails quietly and returns False.
            mCodErro = Err.Number
            mMsgErro = Err.Description
            fDeletePDF(pathTemp)

            MessageBox.Show("Erro: " & Err.Number & " - " & Err.Description, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The dialog is disposed on every path, including cancel and error.
            svfdExportacao.Dispose()
            svfdExportacao = Nothing

        End Try
    End Sub

    Public Sub fInsereSenhaArq_SenhaPDF(SenhaPDF As String) Handles fInsereSenhaArq.SenhaPDF
        ' Raised by the password form. The value is kept in mSenhaPDF until CustomExportMethod
        ' reads it.
        mSenhaPDF = SenhaPDF
    End Sub

    ''' <summary>
    ''' Encrypts the temporary PDF and writes it under the same path without the "_temp" before
    ''' its extension, e.g. "C:\Saida\Vendas_temp.PDF" becomes "C:\Saida\Vendas.PDF".
    ''' </summary>
    Private Sub ApllyPWDToPDF(ByVal pSenha As String, ByVal pCaminhoOrigem As String)
        ' Read outside the Try, so a missing or locked temporary file raises to the caller.
        ' CustomExportMethod's Catch then records the error and deletes the temporary path.
        Dim origemBytes() As Byte = File.ReadAllBytes(pCaminhoOrigem)
        Dim destinoArquivo() As Byte

        Try
            Using origemStream As New MemoryStream(origemBytes)
                Using destinoStream As New MemoryStream()
                    ' The same password is used as both user and owner password, and only the
                    ' screen-reader permission is granted. The True argument selects iTextSharp's
                    ' 128-bit key strength.
                    PdfEncryptor.Encrypt(
                                                New PdfReader(origemStream),
                                                destinoStream,
                                                True,
                                                pSenha,
                                                pSenha,
                                                PdfWriter.ALLOW_SCREENREADERS
                                            )
                    ' The whole encrypted result is buffered in memory before anything is written,
                    ' so the temporary file is still intact if encryption fails.
                    destinoArquivo = destinoStream.ToArray()

                    File.WriteAllBytes(Regex.Replace(pCaminhoOrigem, "_temp(\.pdf)$", "$1", RegexOptions.IgnoreCase), destinoArquivo)
                End Using
            End Using
            ' The temporary file is deleted only after the encrypted copy is written. On failure
            ' it stays on disk, and the error is both recorded and shown.
            fDeletePDF(pCaminhoOrigem)
        Catch ex As Exception
            mCodErro = Err.Number
            mMsgErro = Err.Description

            MessageBox.Show("Erro: " & Err.Number & " - " & Err.Description & vbNewLine & vbNewLine & "Caminho: " & pCaminhoOrigem, "ApllyPWDToPDF", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            origemBytes = Nothing
            destinoArquivo = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns False instead of raising on any failure, including an empty path. File.Delete raises
    ''' nothing for a file that does not exist, so that case returns True.
    ''' </summary>
    Private Function fDeletePDF(pCaminhoArquivo As String) As Boolean
        Try
            IO.File.Delete(pCaminhoArquivo)
            fDeletePDF = True
        Catch ex As Exception
            fDeletePDF = False
        End Try
    End Function

    ''' <summary>
    ''' Exporta o relatorio ja carregado, opcionalmente para o caminho informado.
    ''' </summary>
    Public Function ExportaCmDialog(ByVal pPrompt As Boolean, Optional ByRef pCaminhoCompleto As String = "") As Boolean

        ' Passes inicializa as False, so oReport must already be loaded, as it is after Action.
        Return fExporta(pPrompt, False, pCaminhoCompleto)

    End Function

    ''' <summary>
    ''' Metodo de exportacao utilizado por ExportaCmDialog
    ''' </summary>
    ''' <param name="pPrompt"></param>
    ''' <param name="inicializa"></param>
    ''' <param name="pCaminhoCompleto"></param>
    Private Function fExporta(ByVal pPrompt As Boolean, ByVal inicializa As Boolean, Optional ByRef pCaminhoCompleto As String = "") As Boolean
        Dim oHTMLFormatOptions As CrystalDecisions.Shared.HTMLFormatOptions
        Dim myCharSeparatedValuesFormatOptions As CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions

        On Error GoTo ReportError

        ' OK
        fExporta = False

        ' Same rule as in Exporta: any destination other than the printer needs mDiskFileName.
        ' That holds even when pCaminhoCompleto supplies the actual target.
        If mDestinationType <> CrExpDestinationType.crImprDestination Then
            If Trim(mDiskFileName) = "" Then GoTo ReportFinishRoutine
        End If

        ' With inicializa True, the report is reloaded from mReportFileName, and the formulas,
        ' parameters and selection formula set since the last run are applied.
        If inicializa Then

            'Inicializa o oReport - CRGerenciadorRelatorios.fInicializaReport
            If Not fInicializaReport() Then GoTo ReportFinishRoutine
        End If

        oHTMLFormatOptions = New CrystalDecisions.Shared.HTMLFormatOptions

        If mDestinationType <> CrExpDestinationType.crImprDestination Then

            diskFileDestinationOptions = New DiskFileDestinationOptions
            ' The engine's own ExportOptions object is changed in place, so these settings stay on
            ' oReport for its next Export call.
            exportOptions = oReport.ExportOptions

            'Destino: arquivo em disco
            exportOptions.ExportDestinationType = mDestinationType

            'Formato: HTML32-standard.
            If mFormatType = CrExpFormatType.crExpHTML32Standard Then
                ' The path is split at the last backslash into folder and file. Example:
                ' "C:\Saida\rel.htm" gives folder "C:\Saida" and file "rel.htm". A name with no
                ' backslash makes Substring raise, and ReportError handles it.
                exportOptions.ExportFormatType = ExportFormatType.HTML32
                'Sem familia de arquivos.
                oHTMLFormatOptions.HTMLBaseFolderName = mDiskFileName.Substring(0, mDiskFileName.LastIndexOf("\"))
                oHTMLFormatOptions.HTMLFileName = mDiskFileName.Substring(mDiskFileName.LastIndexOf("\") + 1)
                oHTMLFormatOptions.HTMLEnableSeparatedPages = False
                oHTMLFormatOptions.HTMLHasPageNavigator = False

                exportOptions.FormatOptions = oHTMLFormatOptions

            ElseIf mFormatType = CrExpFormatType.crExpHTML40 Then
                exportOptions.ExportFormatType = ExportFormatType.HTML40
                'Sem familia de arquivos.
                oHTMLFormatOptions.HTMLBaseFolderName = mDiskFileName.Substring(0, mDiskFileName.LastIndexOf("\"))
                oHTMLFormatOptions.HTMLFileName = mDiskFileName.Substring(mDiskFileName.LastIndexOf("\") + 1)

                ' HTML 4.0 exports use separate pages with a navigator, limited to pages 1 to 3.
                oHTMLFormatOptions.HTMLEnableSeparatedPages = True
                oHTMLFormatOptions.HTMLHasPageNavigator = True
                oHTMLFormatOptions.FirstPageNumber = 1
                oHTMLFormatOptions.LastPageNumber = 3

                exportOptions.FormatOptions = oHTMLFormatOptions
            Else

                'Formato padrao: PDF, XLS ou RTF.
                exportOptions.ExportFormatType = mFormatType

                ' pCaminhoCompleto replaces the file name only in this branch; both HTML formats
                ' always write to mDiskFileName.
                If pCaminhoCompleto.Trim <> "" Then
                    'Nome do arquivo informado pelo chamador.
                    diskFileDestinationOptions.DiskFileName = pCaminhoCompleto
                Else
                    'Nome do arquivo.
                    diskFileDestinationOptions.DiskFileName = mDiskFileName
                End If
                exportOptions.DestinationOptions = diskFileDestinationOptions
            End If

            ' A delimiter overrides whatever format was chosen above and turns the export into
            ' character-separated values. PrintFileCharSepSeparator keeps it set for all later
            ' exports.
            If Trim(mCharFieldDelimiter) <> "" Then

                myCharSeparatedValuesFormatOptions = CrystalDecisions.Shared.ExportOptions.CreateCharacterSeparatedValuesFormatOptions()

                myCharSeparatedValuesFormatOptions.SeparatorText = mCharFieldDelimiter

                exportOptions.ExportFormatOptions = myCharSeparatedValuesFormatOptions
                exportOptions.ExportFormatType = ExportFormatType.CharacterSeparatedValues
            End If

            oReport.Export()
        Else
            ' Sends one copy, not collated, with start and end page both 0.
            oReport.PrintToPrinter(1, False, 0, 0)
        End If


        ' OK
        fExporta = True

ReportFinishRoutine:
        ' Unlike Action and Exporta, this leaves the selection formula as it is and does not
        ' dispose oReport, so the viewer can export again.
        mFormula = Nothing
        mParam = Nothing
        mTemParam = False
        mTemFormula = False

        diskFileDestinationOptions = Nothing
        exportOptions = Nothing
        oHTMLFormatOptions = Nothing

        Exit Function

ReportError:

        mCodErro = Err.Number
        mMsgErro = Err.Description
        ' Shows the error with the configured file name, then goes to the same clean-up. The
        ' function returns False.
        MessageBox.Show("Erro: " & Err.Number & " - " & Err.Description & vbNewLine & vbNewLine & "Caminho: " & mDiskFileName, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Resume ReportFinishRoutine
        Resume

    End Function

    Private Function fExportaInterno(ByVal pPrompt As Boolean) As Boolean
        'Metodo gerado para chamar no Relatorio Visao1 apos carregar a Tela do CRGerenciadorRelatorios para funcionar a Exportacao
        Dim oHTMLFormatOptions As CrystalDecisions.Shared.HTMLFormatOptions
        Dim myCharSeparatedValuesFormatOptions As CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions

        On Error GoTo ReportError

        ' OK
        fExportaInterno = False

        ' With no destination set, the export goes to a disk file, so Exporta still writes
        ' mDiskFileName when Destination was left as crExpNoDestination.
        If mDestinationType = CrExpDestinationType.crExpNoDestination Then
            mDestinationType = CrExpDestinationType.crExpDataFile
        End If

        If mDestinationType <> CrExpDestinationType.crImprDestination Then
            If Trim(mDiskFileName) = "" Then GoTo ReportFinishRoutine
        End If

        oHTMLFormatOptions = New CrystalDecisions.Shared.HTMLFormatOptions

        If mDestinationType <> CrExpDestinationType.crImprDestination Then

            diskFileDestinationOptions = New DiskFileDestinationOptions
            exportOptions = oReport.ExportOptions

            'Destino: arquivo em disco
            exportOptions.ExportDestinationType = mDestinationType

            'Formato: HTML32-standard.
            If mFormatType = CrExpFormatType.crExpHTML32Standard Then
                exportOptions.ExportFormatType = ExportFormatType.HTML32
                'Sem familia de arquivos.
                oHTMLFormatOptions.HTMLBaseFolderName = mDiskFileName.Substring(0, mDiskFileName.LastIndexOf("\"))
                oHTMLFormatOptions.HTMLFileName = mDiskFileName.Substring(mDiskFileName.LastIndexOf("\") + 1)
                oHTMLFormatOptions.HTMLEnableSeparatedPages = False
                oHTMLFormatOptions.HTMLHasPageNavigator = False

                exportOptions.FormatOptions = oHTMLFormatOptions
            ElseIf mFormatType = CrExpFormatType.crExpHTML40 Then
                exportOptions.ExportFormatType = ExportFormatType.HTML40
                'Sem familia de arquivos.
                oHTMLFormatOptions.HTMLBaseFolderName = mDiskFileName.Substring(0, mDiskFileName.LastIndexOf("\"))
                oHTMLFormatOptions.HTMLFileName = mDiskFileName.Substring(mDiskFileName.LastIndexOf("\") + 1)

                oHTMLFormatOptions.HTMLEnableSeparatedPages = True
                oHTMLFormatOptions.HTMLHasPageNavigator = True
                oHTMLFormatOptions.FirstPageNumber = 1
                oHTMLFormatOptions.LastPageNumber = 3

                exportOptions.FormatOptions = oHTMLFormatOptions
            Else

                'Formato padrao: PDF, XLS ou RTF.
                exportOptions.ExportFormatType = mFormatType
                'Nome do arquivo.
                diskFileDestinationOptions.DiskFileName = mDiskFileName
                ' Unlike fExporta, there is no caller-supplied path here; the export always goes
                ' to mDiskFileName.
                exportOptions.DestinationOptions = diskFileDestinationOptions

            End If

            If Trim(mCharFieldDelimiter) <> "" Then

                myCharSeparatedValuesFormatOptions = CrystalDecisions.Shared.ExportOptions.CreateCharacterSeparatedValuesFormatOptions()

                myCharSeparatedValuesFormatOptions.SeparatorText = mCharFieldDelimiter

                exportOptions.ExportFormatOptions = myCharSeparatedValuesFormatOptions

                exportOptions.ExportFormatType = ExportFormatType.CharacterSeparatedValues

            End If

            oReport.Export()
        Else
            oReport.PrintToPrinter(1, False, 0, 0)
        End If

        ' OK
        fExportaInterno = True

ReportFinishRoutine:

        mFormula = Nothing
        mParam = Nothing
        mTemParam = False
        mTemFormula = False

        diskFileDestinationOptions = Nothing
        exportOptions = Nothing
        oHTMLFormatOptions = Nothing

        ' Runs on both the success path and after ReportError, so oReport is gone once this
        ' returns. Exporta, its only caller here, closes its hidden viewer next.
        oReport.Close()
        oReport.Dispose()
        oReport = Nothing

        Exit Function

ReportError:

        mCodErro = Err.Number
        mMsgErro = Err.Description
        MessageBox.Show("Erro: " & Err.Number & " - " & Err.Description & vbNewLine & vbNewLine & "Caminho: " & mDiskFileName, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Resume ReportFinishRoutine
        Resume

    End Function

    ''' <summary>
    ''' Walks HKLM\Software\ODBC\ODBCINST.INI\ODBC Drivers and reports whether any value name there
    ''' matches. The search stops at the first missing key and returns False.
    ''' </summary>
    Public Shared Function GetSystemDriverODBC(ByVal name As String) As Boolean
        Dim chave As RegistryKey = Registry.LocalMachine.OpenSubKey("Software")
        Dim encontrado As Boolean = False
        If chave Is Nothing = False Then
            chave = chave.OpenSubKey("ODBC")
            If chave Is Nothing = False Then
                chave = chave.OpenSubKey("ODBCINST.INI")
                If chave Is Nothing = False Then
                    chave = chave.OpenSubKey("ODBC Drivers")
                    If chave Is Nothing = False Then
                        Dim ODBCNames As String() = chave.GetValueNames
                        For i As Integer = 0 To ODBCNames.Length - 1
                            ' Only the registry names are upper-cased, so name must be given in
                            ' upper case. Example: "B1CRHPROXY32" can match, but "b1crhproxy32"
                            ' never does.
                            If ODBCNames(i).ToUpper = name Then
                                encontrado = True
                            End If
                        Next
                    End If
                    Try
                        chave.Close()
                    Catch

                    End Try
                End If
            End If
        End If
        ' False when any key along the path is missing, or when no driver name matches.
        Return encontrado
    End Function

    ''' <summary>
    ''' Opens the DSN with ADO only to read connection details, then returns an ODBC string for the
    ''' report. Example: schema "SCH" and extended properties "SERVERNODE={srv:1234};..." give
    ''' "DRIVER={B1CRHPROXY32};SERVERNODE=srv:1234;DATABASE=SCH". A failure goes to the caller.
    ''' </summary>
    Private Function getCnnString(ByVal pDSN As String, ByVal pUserID As String, ByVal pUserPwd As String) As String
        Dim objADOConnection As New ADODB.Connection
        Dim IP As String = ""
        Dim DataBase As String = ""
        Try
            ' Waits up to 300 seconds to open the DSN, and uses client-side cursors for the
            ' recordset below.
            objADOConnection.ConnectionTimeout = 300
            objADOConnection.CursorLocation = CursorLocationEnum.adUseClient

            objADOConnection.Open("DSN=" & pDSN & ";UID=" & pUserID & ";PWD=" & pUserPwd)

            ' Reads the session's current schema. When a row comes back, its first field becomes
            ' the DATABASE part of the result.
            Dim rs As Recordset = objADOConnection.Execute("SELECT CURRENT_SCHEMA CS FROM DUMMY", , 0)

            If Not rs.EOF Then
                DataBase = "" & rs.Fields(0).Value
            End If
            ' Scans the connection properties for two entries. The DSN name is the database
            ' fallback when the schema query gave nothing, and the first ";" segment of the
            ' extended properties, stripped of "SERVERNODE={" and "}", gives the server node.
            For Each p As ADODB.InternalProperty In objADOConnection.Properties
                If DataBase.Trim = "" AndAlso p.Name.ToUpper = "DATA SOURCE NAME" Then
                    DataBase = "" & p.Value
                End If
                If p.Name.ToUpper = "EXTENDED PROPERTIES" Then
                    IP = p.Value.ToString.Split(";"c)(0).Replace("SERVERNODE={", "").Replace("}", "") & ""
                End If
            Next
            Return "DRIVER={B1CRHPROXY32};SERVERNODE=" & IP & ";DATABASE=" & DataBase
        Finally
            ' State 1 is ADO's open state. The connection is closed on both the success path and
            ' the failure path, and the string built above is returned only on success.
            If objADOConnection.State = 1 Then objADOConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if every step up to label 10270 succeeds. A missing report file or missing
    ''' ODBC driver returns False with mCodErro 1 and a message. Any exception is caught and
    ''' recorded together with the last numeric label passed.
    ''' </summary>
    Private Function fInicializaReport() As Boolean

        Dim myConnectionInfo As New CrystalDecisions.Shared.TableLogOnInfo
        Dim oSubReport As ReportDocument
        Dim i, j As Short
        Dim mNomeSubRel As String
        Dim oSubRelatorio As CRSubRelatorio
        Dim oObjeto As CRObjeto

        'Variaveis de trabalho.
        mNomeSubRel = ""

        'Default - NOK
        fInicializaReport = False

        Try
            ' Each run starts from a new ReportDocument. oReport is replaced before the file
            ' check, so a missing file still leaves a new, unloaded document in the field.
            oReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument

            ' Permite relatorio do DataSet
            If My.Computer.FileSystem.FileExists(mReportFileName) = False Then

                ' No exception is raised here; the caller sees False and reads this text through
                ' MsgErro.
                mCodErro = 1
                mMsgErro = "Relatório não encontrado no caminho especificado!" & vbNewLine &
                           "Verifique se o arquivo existe ou se o caminho está apontando para um diretório existente!"
                'Return relatorio nao existe no servidor.
                fInicializaReport = False
            Else

                'Nome do relatorio - OK
                ' Faz Load do arquivo do relatório a partir da unificação
10000:          ReportFileNameExport = mReportFileName
                ' The full path is loaded. ReportFileNameExport keeps the full path only until the
                ' trimming at label 10020.
                oReport.Load(mReportFileName, OpenReportMethod.OpenReportByDefault)

10010:          If ReportFileNameExport.Trim = "" Then
                    ReportFileNameExport = mReportFileName
                End If

                'Isola o nome do relatorio a ser exibido na janela de relatorios
10020:          Dim pos As Short = ReportFileNameExport.LastIndexOf("\")
                ' Keeps the part after the last backslash. Example: "C:\Rel\Vendas.rpt" gives pos
                ' 6 and the 10 characters "Vendas.rpt". With no backslash, pos is -1 and the whole
                ' name is kept.
                ReportFileNameExport = ReportFileNameExport.Substring(pos + 1, ReportFileNameExport.Length - pos - 1).Trim()

                'Titulo do relatorio - OK
10030:          oReport.SummaryInfo.ReportTitle = ReportFileNameExport

                'Preparacao do Logon-info
10040:          Select Case mBDMetodo
                    Case 0
                        ' Class 4 under method 0 connects through the ODBC driver checked below.
                        ' Each table's ServerName receives the full connection string built by
                        ' getCnnString; if that call fails, so does the initialisation.
                        If mBDClasse = 4 Then

10050:                      If GetSystemDriverODBC("B1CRHPROXY32") = False Then
                                ' Exit Function inside the Try still runs Finally, so clean-up
                                ' happens on this path too.
                                mCodErro = 1
                                mMsgErro = "Driver ODBC {B1CRHPROXY32} (CR Integrated) não encontrado! Por favor, instalar o driver para usso correto do relatório."
                                fInicializaReport = False
                                Exit Function
                            End If

                            Dim mCnxString_ As String
10060:                      mCnxString_ = ""

                            '-----------------------------------------------------------------------------
                            'Relatórios montados via DSN exclusivamente
                            mCnxString_ = getCnnString(mDataSource, mUsrID, mUsrPWD)

                            'Alteração da string de conexão
10070:                      For Each oPDRTable As CrystalDecisions.CrystalReports.Engine.Table In oReport.Database.Tables

                                ' Each table's current LogOnInfo is read, changed and applied
                                ' back, so settings not touched here keep the values stored in the
                                ' report.
                                myConnectionInfo = oPDRTable.LogOnInfo

                                'Preenchimento das informacoes.
10080:                          myConnectionInfo.ConnectionInfo.ServerName = mCnxString_
                                myConnectionInfo.ConnectionInfo.UserID = mUsrID
                                myConnectionInfo.ConnectionInfo.Password = mUsrPWD

                                'Liga a base de dados
10090:                          myConnectionInfo.TableName = oPDRTable.Name
                                oPDRTable.ApplyLogOnInfo(myConnectionInfo)

                            Next oPDRTable

                            'Preparacao do Logon-info de Subrelatorios
10100:                      For Each oSubReport In oReport.Subreports

                                For Each oPDRTable As CrystalDecisions.CrystalReports.Engine.Table In oSubReport.Database.Tables

                                    myConnectionInfo = oPDRTable.LogOnInfo

                                    'Preenchimento das informacoes.
10110:                              myConnectionInfo.ConnectionInfo.ServerName = mCnxString_
                                    myConnectionInfo.ConnectionInfo.UserID = mUsrID
                                    myConnectionInfo.ConnectionInfo.Password = mUsrPWD

                                    'Liga a base de dados
10120:                              myConnectionInfo.TableName = oPDRTable.Name
                                    oPDRTable.ApplyLogOnInfo(myConnectionInfo)

                                Next oPDRTable

                                'Nao e Access
10130:                          If mBDClasse = 2 Or mBDClasse = 3 Or mBDClasse = 4 Then
                                    ' Only classes 2 to 4 run VerifyDatabase; classes 0 and 1 skip
                                    ' it. The same rule applies to the main report below.
                                    oSubReport.VerifyDatabase()
                                End If
                            Next oSubReport

                            'Nao e Access
10140:                      If mBDClasse = 2 Or mBDClasse = 3 Or mBDClasse = 4 Then
                                oReport.VerifyDatabase()
                            End If
                            '-----------------------------------------------------------------------------
10150:
                        Else
                            'Ajuste Passagem de strings de conexao
                            For Each oPDRTable As CrystalDecisions.CrystalReports.Engine.Table In oReport.Database.Tables

                                ' Method 0 for classes other than 4: mDataSource is used as the
                                ' ServerName of every table in the main report and in each
                                ' subreport.
                                myConnectionInfo = oPDRTable.LogOnInfo

                                'Preenchimento das informacoes.
                                myConnectionInfo.ConnectionInfo.ServerName = mDataSource
                                myConnectionInfo.ConnectionInfo.UserID = mUsrID
                                myConnectionInfo.ConnectionInfo.Password = mUsrPWD

                                'Liga a base de dados
                                myConnectionInfo.TableName = oPDRTable.Name

                                oPDRTable.ApplyLogOnInfo(myConnectionInfo)

                            Next oPDRTable

                            'Ajuste Passagem de strings de conexao
                            For Each oSubReport In oReport.Subreports

                                For Each oPDRTable As CrystalDecisions.CrystalReports.Engine.Table In oSubReport.Database.Tables

                                    myConnectionInfo = oPDRTable.LogOnInfo

                                    'Preenchimento das informacoes.
                                    myConnectionInfo.ConnectionInfo.ServerName = mDataSource
                                    myConnectionInfo.ConnectionInfo.UserID = mUsrID
                                    myConnectionInfo.ConnectionInfo.Password = mUsrPWD

                                    'Liga a base de dados
                                    myConnectionInfo.TableName = oPDRTable.Name
                                    oPDRTable.ApplyLogOnInfo(myConnectionInfo)
                                    ' For class 1, a subreport table whose location has no schema
                                    ' and equals SITUACAO in any case gets the user as prefix.
                                    ' Example: user "app" and Location "situacao" give
                                    ' "APP.situacao".
                                    If mBDClasse = 1 Then
                                        If oPDRTable.Location.IndexOf(".") = -1 Then
                                            If oPDRTable.Location.ToUpper = "SITUACAO" Then
                                                oPDRTable.Location = mUsrID.ToUpper & "." & oPDRTable.Location
                                            End If
                                        End If
                                    End If

                                Next oPDRTable

                                'Nao e Access
                                If mBDClasse = 2 Or mBDClasse = 3 Or mBDClasse = 4 Then
                                    oSubReport.VerifyDatabase()
                                End If
                            Next oSubReport

                            If mBDClasse = 2 Or mBDClasse = 3 Or mBDClasse = 4 Then
                                oReport.VerifyDatabase()
                            End If
                        End If

                    ' Method 1 builds OLE DB settings. Only classes 2 and 4 change per-table logon
                    ' info in the loop below.
                    Case 1

                        Select Case mBDClasse

                            Case 0
                                mProvider = "Microsoft.Jet.OLEDB.4.0"
                                ' Cuts the value between "Source=" and the next ";". Example:
                                ' "Data Source=srv;Initial Catalog=x" gives "srv". The ";" must
                                ' come before the last character of mCnxString; otherwise the
                                ' computed length is negative, Mid raises, and initialisation
                                ' fails.
                                mDataSource = Mid(mCnxString, InStr(mCnxString, "Source=") + 7, InStr(Mid(mCnxString, InStr(mCnxString, "Source="), Len(mCnxString) - InStr(mCnxString, "Source=")), ";") - 8)
                            Case 1
                                mProvider = "MSDAORA"
                                ' For class 1, the server or DSN stored by LogOnServer becomes the
                                ' initial catalog, and mDataSource is left as it was.
                                mCatalogoInicial = mDataSource
                            Case 2
                                mProvider = "SQLOLEDB.1"

                                mCatalogoInicial = mDataSource
                                ' The catalog must take the old mDataSource before this line
                                ' overwrites it with the Source= value from mCnxString.
                                mDataSource = Mid(mCnxString, InStr(mCnxString, "Source=") + 7, InStr(Mid(mCnxString, InStr(mCnxString, "Source="), Len(mCnxString) - InStr(mCnxString, "Source=")), ";") - 8)
                        End Select

                        ' One attribute bag is used for every table; it is cleared before each
                        ' rewrite and then filled again.
                        Dim oAzureCnx As New CrystalDecisions.Shared.DbConnectionAttributes

                        For Each oPDRTable As CrystalDecisions.CrystalReports.Engine.Table In oReport.Database.Tables

                            myConnectionInfo = oPDRTable.LogOnInfo

                            Select Case mBDClasse
                                Case 2
                                    ' A table already set to crdb_ado.dll keeps its attributes and
                                    ' only gets the logon fields below. The comparison ignores
                                    ' case through UCase.
                                    If UCase(myConnectionInfo.ConnectionInfo.Attributes.Collection(0).Value) <> "CRDB_ADO.DLL" Then

                                        'Limpa a coleção de atributos de conexão.
                                        oAzureCnx.Collection.Clear()

                                        ' Writes positions 0 to 4 of the table's existing
                                        ' attribute list. It relies on that list already having at
                                        ' least five entries in the order the report stored them.
                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(0).Value = "crdb_ado.dll"
                                        If mBDClasse = 2 Then
                                            myConnectionInfo.ConnectionInfo.Attributes.Collection(1).Value = mCatalogoInicial
                                        End If
                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(2).Value = "OLE DB (ADO)"
                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(4).Value = mDataSource


                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Auto Translate", "-1"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Connect Timeout", "15"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Data Source", mDataSource))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("General Timeout", "0"))
                                        If mBDClasse = 2 Then
                                            oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Initial Catalog", mCatalogoInicial))
                                        End If
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Integrated Security", IIf(mBDClasse <> 0, True, False)))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Locale Identifier", "1033"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("OLE DB Services", "-5"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Provider", mProvider))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Tag with columb collation when possible", "0"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Use DSN Default Properties", "False"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Use Encryption for Data", "0"))

                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(3).Value = ""

                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(3).Value = oAzureCnx


                                    End If

                                    'Preenchimento das informacoes.
                                    myConnectionInfo.ReportName = ReportFileNameExport
                                    ' ServerName takes mDataSource, which for class 2 is the
                                    ' Source= value cut from mCnxString.
                                    If mBDClasse <> 1 Then
                                        myConnectionInfo.ConnectionInfo.ServerName = mDataSource
                                    End If

                                    myConnectionInfo.ConnectionInfo.DatabaseName = mCatalogoInicial
                                    myConnectionInfo.ConnectionInfo.IntegratedSecurity = IIf(mBDClasse <> 0, True, False)
                                    myConnectionInfo.ConnectionInfo.UserID = mUsrID
                                    myConnectionInfo.ConnectionInfo.Password = mUsrPWD

                                    'Liga a base de dados
                                    myConnectionInfo.TableName = oPDRTable.Name
                                    oPDRTable.ApplyLogOnInfo(myConnectionInfo)

                                    If mBDClasse = 3 Or mBDClasse = 4 Then
                                        oPDRTable.Location = oPDRTable.Name
                                    End If
                                ' Class 4 follows the same steps as class 2, except that every
                                ' table's Location is then set to its plain name.
                                Case 4
                                    If UCase(myConnectionInfo.ConnectionInfo.Attributes.Collection(0).Value) <> "CRDB_ADO.DLL" Then

                                        'Limpa a coleção de atributos de conexão.
                                        oAzureCnx.Collection.Clear()

                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(0).Value = "crdb_ado.dll"
                                        If mBDClasse = 2 Then
                                            myConnectionInfo.ConnectionInfo.Attributes.Collection(1).Value = mCatalogoInicial
                                        End If
                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(2).Value = "OLE DB (ADO)"
                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(4).Value = mDataSource


                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Auto Translate", "-1"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Connect Timeout", "15"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Data Source", mDataSource))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("General Timeout", "0"))
                                        If mBDClasse = 2 Then
                                            oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Initial Catalog", mCatalogoInicial))
                                        End If
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Integrated Security", IIf(mBDClasse <> 0, True, False)))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Locale Identifier", "1033"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("OLE DB Services", "-5"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Provider", mProvider))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Tag with columb collation when possible", "0"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Use DSN Default Properties", "False"))
                                        oAzureCnx.Collection.Add(New CrystalDecisions.Shared.NameValuePair2("Use Encryption for Data", "0"))

                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(3).Value = ""

                                        myConnectionInfo.ConnectionInfo.Attributes.Collection(3).Value = oAzureCnx


                                    End If

                                    'Preenchimento das informacoes.
                                    myConnectionInfo.ReportName = ReportFileNameExport
                                    If mBDClasse <> 1 Then
                                        myConnectionInfo.ConnectionInfo.ServerName = mDataSource
                                    End If

                                    myConnectionInfo.ConnectionInfo.DatabaseName = mCatalogoInicial
                                    myConnectionInfo.ConnectionInfo.IntegratedSecurity = IIf(mBDClasse <> 0, True, False)
                                    myConnectionInfo.ConnectionInfo.UserID = mUsrID
                                    myConnectionInfo.ConnectionInfo.Password = mUsrPWD

                                    'Liga a base de dados
                                    myConnectionInfo.TableName = oPDRTable.Name
                                    oPDRTable.ApplyLogOnInfo(myConnectionInfo)

                                    ' Every class 4 table ends up with its bare table name as its
                                    ' location, whatever location the report stored.
                                    oPDRTable.Location = oPDRTable.Name
                            End Select

                        Next oPDRTable

                        'Sub Relatorios
                        For Each oSubReport In oReport.Subreports
                            ' In this branch, subreport tables get no logon changes; they are only
                            ' verified, and only for classes 3 and 4.
                            If mBDClasse = 3 Or mBDClasse = 4 Then
                                oSubReport.VerifyDatabase()
                            End If
                        Next oSubReport

                        If mBDClasse = 3 Or mBDClasse = 4 Then
                            oReport.VerifyDatabase()
                        End If

                End Select

                'Selection-Formula(passada na criacao do oReport)
10160:          If Trim(oReport.RecordSelectionFormula) = "" Then
                    ' When the report stores no formula, the caller's formula replaces it, even if
                    ' it is empty.
                    oReport.RecordSelectionFormula = mSeletionFormula
                Else
                    ' The caller's formula is joined with AND to the one stored in the report, each
                    ' in parentheses, e.g. "({A.x} = 1) AND ({A.y} > 2 OR {A.z} = 3)".
                    If Trim(mSeletionFormula) <> "" Then
                        oReport.RecordSelectionFormula = "(" + oReport.RecordSelectionFormula + ") AND (" + mSeletionFormula + ")"
                    End If
                End If

                'Formulas-(feita aqui pois nao existem no subreport)
10170:          If mTemFormula Then
                    ' Every stored formula is matched by exact name against every formula field of
                    ' the main report. Names with no match are ignored without an error.
                    For i = 0 To UBound(mFormula)
                        For Each oFormula As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition In oReport.DataDefinition.FormulaFields
                            If oFormula.Name = mFormula(i).Nome Then
                                oFormula.Text = mFormula(i).Valor
                            End If
                        Next oFormula
                    Next i
                End If

                'Parametros-(feitos aqui pois nao existem no subreport)
10180:          If mTemParam Then
                    ' Each parameter is looked up by name on the main report. A value that IsDate
                    ' accepts is added as a date, anything else as text. An unknown name raises
                    ' and fails the whole initialisation.
                    For i = 0 To UBound(mParam)
                        If IsDate(mParam(i).Valor) Then
                            oReport.ParameterFields(mParam(i).Nome).CurrentValues.Add(CDate(mParam(i).Valor))
                        Else
                            oReport.ParameterFields(mParam(i).Nome).CurrentValues.Add(mParam(i).Valor)
                        End If
                    Next i
                End If

                'Variacao das propriedades para os subrelatorios.
10190:          For i = 1 To mSubRels.Count

                    'Pega o subrelatorio.
10200:              oSubRelatorio = mSubRels.Item(i)
                    ' Collection items are 1-based, matching the loop bounds. Each subreport is
                    ' fetched by the name stored in its CRSubRelatorio.
                    mNomeSubRel = oSubRelatorio.Nome

                    'Abre o subreport.
10210:              oSubReport = oReport.OpenSubreport(mNomeSubRel)

                    'Adiciona informacoes (tabelas) do subrelatorio.
10220:              If mBDClasse <> 1 Then
                        ' Classes other than 1 are verified against the database before the
                        ' subreport's own formulas and parameters are applied.
                        oSubReport.VerifyDatabase()
                    End If

                    'Selection-Formula(passada na criacao do oReport)
10230:              If Trim(oSubRelatorio.SeletionFormula) <> "" Then
                        ' Same AND rule as the main report, applied only when the subreport already
                        ' has a formula.
                        oSubReport.RecordSelectionFormula = IIf(oSubReport.RecordSelectionFormula.Trim <> "", "(" & oSubReport.RecordSelectionFormula & ") AND (" & oSubRelatorio.SeletionFormula & ")", oSubRelatorio.SeletionFormula)
                    End If

                    'Formulas-(feitas aqui).
10240:              For Each oObjeto In oSubRelatorio.Formulas
                        ' Subreport formulas are matched by name, as for the main report. Names
                        ' with no match are ignored.
                        For Each oFormula As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition In oSubReport.DataDefinition.FormulaFields
                            If oFormula.Name = oObjeto.Nome Then
                                oFormula.Text = oObjeto.Valor
                            End If
                        Next oFormula
                    Next oObjeto

                    'Parametros-(feitos aqui pois nao existem no subreport)
10250:              For Each oObjeto In oSubRelatorio.Parametros
                        ' Subreport parameters are matched by ParameterFieldName over indexes 0 to
                        ' Count - 1. A name that does not match is skipped instead of raising,
                        ' unlike on the main report.
                        For j = 0 To oSubReport.ParameterFields.Count - 1
                            If oSubReport.ParameterFields(j).ParameterFieldName = oObjeto.Nome Then
                                If IsDate(oObjeto.Valor) Then
                                    oSubReport.ParameterFields(j).CurrentValues.Add(CDate(oObjeto.Valor))
                                Else
                                    oSubReport.ParameterFields(j).CurrentValues.Add(oObjeto.Valor)
                                End If
                            End If
                        Next j
                    Next oObjeto

10260:
                Next i

                'OK
10270:          fInicializaReport = True
            End If

        Catch ex As Exception
            mCodErro = 1
            ' Erl returns the last numeric label reached before the exception. Example: a failure
            ' while opening a subreport gives "Linha: 10210", which locates the step without a
            ' debugger.
            mMsgErro = String.Format("fInicializaReport (Tipo banco: {0}) - Linha: ", mBDClasse) & Erl() & " - " & ex.Message & vbNewLine & ex.StackTrace

        Finally

            myConnectionInfo = Nothing
            ' Only the last subreport held in oSubReport is closed and disposed here. That is the
            ' one from the last loop that assigned it.
            If Not (IsNothing(oSubReport)) Then
                oSubReport.Close()
                oSubReport.Dispose()
                oSubReport = Nothing
            End If
            oObjeto = Nothing
            oSubRelatorio = Nothing

        End Try

    End Function

    '----------------------------------------------------------------------
    'Descricao: Metodo construtor
    '----------------------------------------------------------------------
    Private Sub Class_Initialize_VB6()

    End Sub

    ''' <summary>
    ''' Parameterless constructor. The three credential fields stay Nothing, so Domain, User and Pwd
    ''' return Nothing.
    ''' </summary>
    Public Sub New()
        Class_Initialize_VB6()
    End Sub

    ''' <summary>
    ''' Name and value pair, filled by SetFormula and SetParametro. fInicializaReport matches Nome
    ''' against report fields and applies Valor.
    ''' </summary>
    Friend Structure TD_Registro
        Dim Nome As String
        Dim Valor As String
    End Structure
#End Region

End Class
