' Stand-in for CrystalDecisions.CrystalReports.Engine, the Crystal Reports engine: a renderer that no
' registry serves and that can't run here. It holds only the types and members that CRRelMgr80
' calls. Load reads a plain-text report definition (XML, see README.md) in place of a binary .rpt;
' a report renders as plain lines computed from its current state, and Export writes those lines
' in the format asked for (a real PDF through iTextSharp).
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' Raised while logging on: ErrorID &amp;H1700 for a table with no server, &amp;H1800 for one with
    ''' no user and no integrated security.
    ''' </summary>
    Public Class EngineException
        Inherits Exception

        Public ReadOnly Property ErrorID As Integer

        Public Sub New(ByVal pErrorID As Integer, ByVal pMensagem As String)
            MyBase.New(pMensagem)
            ErrorID = pErrorID
        End Sub

    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String = ""
        Public Property Text As String = ""
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New List(Of FormulaFieldDefinition)
    End Class

    Public Class ParameterField

        Public Property ParameterFieldName As String = ""
        Public ReadOnly Property CurrentValues As New List(Of Object)

    End Class

    Public Class ParameterFields
        Inherits List(Of ParameterField)

        ''' <summary>
        ''' A name the report doesn't hold throws, as the engine does.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal pNome As String) As ParameterField
            Get
                Dim oCampo = Find(Function(p) p.ParameterFieldName = pNome)
                If oCampo Is Nothing Then Throw New ArgumentException("Parâmetro não encontrado no relatório: " & pNome)
                Return oCampo
            End Get
        End Property

    End Class

    Public Class Table

        Private mLogOnInfo As New TableLogOnInfo

        Public Property Name As String = ""
        Public Property Location As String = ""

        ''' <summary>
        ''' The table's logon itself, so a change to it is kept even before ApplyLogOnInfo.
        ''' </summary>
        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Return mLogOnInfo
            End Get
        End Property

        Public Sub ApplyLogOnInfo(ByVal pLogOnInfo As TableLogOnInfo)
            mLogOnInfo = pLogOnInfo
        End Sub

    End Class

    Public Class Tables
        Inherits List(Of Table)

        Public Sub Dispose()
        End Sub

    End Class

    Public Class Database

        Public ReadOnly Property Tables As New Tables

        Public Sub Dispose()
        End Sub

    End Class

    Public Class ReportDocument

        Private mNome As String = ""
        Private mCarregado As Boolean
        Private mSubrelatorio As Boolean

        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property ParameterFields As New ParameterFields
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property ExportOptions As New ExportOptions

        Public ReadOnly Property Name As String
            Get
                Return mNome
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return mCarregado
            End Get
        End Property

        Public Sub Load(ByVal pArquivo As String, ByVal pMetodo As OpenReportMethod)
            Carrega(XElement.Load(pArquivo))
        End Sub

        Private Sub Carrega(ByVal pDefinicao As XElement)
            mNome = If(pDefinicao.@Name, "")
            SummaryInfo.ReportTitle = If(pDefinicao.@Title, mNome)
            RecordSelectionFormula = If(CStr(pDefinicao.Element("SelectionFormula")), "")

            For Each oTabela In pDefinicao.Elements("Table")
                Dim oNova As New Table With {.Name = oTabela.@Name, .Location = If(oTabela.@Location, oTabela.@Name)}
                With oNova.LogOnInfo.ConnectionInfo
                    .ServerName = If(oTabela.@Server, "")
                    .DatabaseName = If(oTabela.@Database, "")
                    .UserID = If(oTabela.@User, "")
                    CarregaAtributos(oTabela, .Attributes)
                End With
                Database.Tables.Add(oNova)
            Next

            For Each oFormula In pDefinicao.Elements("Formula")
                DataDefinition.FormulaFields.Add(New FormulaFieldDefinition With {.Name = oFormula.@Name, .Text = oFormula.Value})
            Next

            For Each oParametro In pDefinicao.Elements("Parameter")
                ParameterFields.Add(New ParameterField With {.ParameterFieldName = oParametro.@Name})
            Next

            For Each oDefinicao In pDefinicao.Elements("Subreport")
                Dim oSub As New ReportDocument With {.mSubrelatorio = True}
                oSub.Carrega(oDefinicao)
                Subreports.Add(oSub)
            Next

            mCarregado = True
        End Sub

        Private Shared Sub CarregaAtributos(ByVal pElemento As XElement, ByVal pAtributos As DbConnectionAttributes)
            For Each oAtributo In pElemento.Elements("Attribute")
                If oAtributo.Elements("Attribute").Any() Then
                    Dim oInternos As New DbConnectionAttributes
                    CarregaAtributos(oAtributo, oInternos)
                    pAtributos.Collection.Add(New NameValuePair2(oAtributo.@Name, oInternos))
                Else
                    pAtributos.Collection.Add(New NameValuePair2(oAtributo.@Name, If(oAtributo.@Value, "")))
                End If
            Next
        End Sub

        Public Function OpenSubreport(ByVal pNome As String) As ReportDocument
            Dim oSub = Subreports.Find(Function(s) s.Name = pNome)
            If oSub Is Nothing Then Throw New ArgumentException("Subrelatório não encontrado no relatório: " & pNome)
            Return oSub
        End Function

        ''' <summary>
        ''' Logs on every table of this report (not of its subreports).
        ''' </summary>
        Public Sub VerifyDatabase()
            For Each oTabela In Database.Tables
                With oTabela.LogOnInfo.ConnectionInfo
                    If Trim(.ServerName) = "" Then
                        Throw New EngineException(&H1700, "Falha ao conectar: a tabela " & oTabela.Name & " não tem servidor.")
                    End If
                    If Trim(.UserID) = "" AndAlso Not .IntegratedSecurity Then
                        Throw New EngineException(&H1800, "Falha no logon: a tabela " & oTabela.Name & " não tem usuário.")
                    End If
                End With
            Next
        End Sub

        ''' <summary>
        ''' Logs on this report and every subreport, as rendering does.
        ''' </summary>
        Friend Sub VerificaTudo()
            VerifyDatabase()
            Subreports.ForEach(Sub(s) s.VerificaTudo())
        End Sub

        ''' <summary>
        ''' The rendered report, a line of fields each: title, selection formula, formulas,
        ''' parameters, tables with their applied logon (never the password), then each subreport.
        ''' </summary>
        Friend Function Campos() As List(Of String())
            Dim oLinhas As New List(Of String())
            oLinhas.Add({If(mSubrelatorio, "Subrelatório", "Relatório"), SummaryInfo.ReportTitle})
            oLinhas.Add({"Seleção", RecordSelectionFormula})
            For Each oFormula In DataDefinition.FormulaFields
                oLinhas.Add({"Fórmula", oFormula.Name, oFormula.Text})
            Next
            For Each oCampo In ParameterFields
                oLinhas.Add({"Parâmetro", oCampo.ParameterFieldName}.Concat(oCampo.CurrentValues.Select(
                    Function(v) If(TypeOf v Is Date, "Data " & CDate(v).ToString("yyyy-MM-dd"), "Texto " & CStr(v)))).ToArray())
            Next
            For Each oTabela In Database.Tables
                With oTabela.LogOnInfo.ConnectionInfo
                    oLinhas.Add({"Tabela", oTabela.Name, "Local=" & oTabela.Location, "Servidor=" & .ServerName,
                                 "Banco=" & .DatabaseName, "Usuário=" & .UserID,
                                 "Segurança integrada=" & .IntegratedSecurity}.Concat(.Attributes.Pares()).ToArray())
                End With
            Next
            For Each oSub In Subreports
                oLinhas.AddRange(oSub.Campos())
            Next
            Return oLinhas
        End Function

        Friend Function Linhas() As IEnumerable(Of String)
            Return Campos().Select(Function(c) c(0) & ": " & String.Join(" | ", c.Skip(1)))
        End Function

        ''' <summary>
        ''' Writes to the DiskFileDestinationOptions file, or for HTML32 and HTML40 to
        ''' HTMLBaseFolderName and HTMLFileName.
        ''' </summary>
        Public Sub Export()
            Dim oFormato = ExportOptions.ExportFormatType
            Dim sCaminho As String
            If oFormato = ExportFormatType.HTML32 OrElse oFormato = ExportFormatType.HTML40 Then
                Dim oHTML = DirectCast(ExportOptions.ExportFormatOptions, HTMLFormatOptions)
                sCaminho = Path.Combine(oHTML.HTMLBaseFolderName, oHTML.HTMLFileName)
            Else
                sCaminho = ExportOptions.DestinationOptions.DiskFileName
            End If

            Select Case oFormato
                Case ExportFormatType.PortableDocFormat
                    Using oArquivo As New FileStream(sCaminho, FileMode.Create)
                        Dim oDocumento As New iTextSharp.text.Document()
                        iTextSharp.text.pdf.PdfWriter.GetInstance(oDocumento, oArquivo)
                        oDocumento.Open()
                        For Each sLinha In Linhas()
                            oDocumento.Add(New iTextSharp.text.Paragraph(sLinha))
                        Next
                        oDocumento.Close()
                    End Using
                Case ExportFormatType.CharacterSeparatedValues, ExportFormatType.TabSeperatedText
                    Dim oOpcoes = TryCast(ExportOptions.ExportFormatOptions, CharacterSeparatedValuesFormatOptions)
                    ' Tab-separated text always uses tabs; only character-separated values take a separator.
                    Dim sSeparador = If(oFormato = ExportFormatType.TabSeperatedText, vbTab,
                                        If(oOpcoes IsNot Nothing, oOpcoes.SeparatorText, ","))
                    File.WriteAllLines(sCaminho, Campos().Select(Function(c) String.Join(sSeparador, c)))
                Case Else
                    File.WriteAllLines(sCaminho, {oFormato.ToString()}.Concat(Linhas()))
            End Select
        End Sub

        ''' <summary>
        ''' Stands in for the printer: the rendered lines go to standard output, once a copy. A
        ''' start and end page of 0 print every page.
        ''' </summary>
        Public Sub PrintToPrinter(ByVal pCopias As Integer, ByVal pAgrupar As Boolean, ByVal pPaginaInicial As Integer, ByVal pPaginaFinal As Integer)
            Dim oLinhas = Linhas().ToList()
            For iCopia = 1 To pCopias
                Console.WriteLine("Impressora: cópia {0} de {1}, páginas {2}", iCopia, pCopias,
                                  If(pPaginaInicial = 0 AndAlso pPaginaFinal = 0, "todas", pPaginaInicial & " a " & pPaginaFinal))
                For Each sLinha In oLinhas
                    Console.WriteLine(sLinha)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Leaves the definition in place, so a parent report still renders a closed subreport.
        ''' </summary>
        Public Sub Close()
            mCarregado = False
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

    End Class

End Namespace
