' Stand-in for CrystalDecisions.Shared, part of the Crystal Reports engine, which no registry
' serves and which can't run here. It holds only the types and members that CRRelMgr80 calls:
' logon information, connection attributes and export options.
Namespace CrystalDecisions.Shared

    Public Enum OpenReportMethod
        OpenReportByDefault = 0
    End Enum

    ''' <summary>
    ''' The numbers are those of crExpFormatType in CRRelMgr80 (General.vb), which assigns them.
    ''' </summary>
    Public Enum ExportFormatType
        NoFormat = 0
        CrystalReport = 1
        RichText = 2
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        HTML32 = 6
        HTML40 = 7
        Text = 9
        CharacterSeparatedValues = 10
        TabSeperatedText = 11
        Xml = 13
    End Enum

    ''' <summary>
    ''' The numbers are those of crExpDestinationType in CRRelMgr80 (General.vb).
    ''' </summary>
    Public Enum ExportDestinationType
        NoDestination = 0
        DiskFile = 1
    End Enum

    Public Class NameValuePair2

        Public Property Name As String
        Public Property Value As Object

        Public Sub New(ByVal pNome As String, ByVal pValor As Object)
            Name = pNome
            Value = pValor
        End Sub

    End Class

    Public Class DbConnectionAttributes

        Public ReadOnly Property Collection As New List(Of NameValuePair2)

        ''' <summary>
        ''' "Nome=Valor" pairs; a value that holds attributes of its own shows its pairs in
        ''' parentheses.
        ''' </summary>
        Friend Function Pares() As IEnumerable(Of String)
            Return Collection.Select(Function(p) p.Name & "=" &
                If(TypeOf p.Value Is DbConnectionAttributes,
                   "(" & String.Join("; ", DirectCast(p.Value, DbConnectionAttributes).Pares()) & ")",
                   Convert.ToString(p.Value)))
        End Function

    End Class

    Public Class ConnectionInfo

        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property IntegratedSecurity As Boolean
        Public ReadOnly Property Attributes As New DbConnectionAttributes

    End Class

    Public Class TableLogOnInfo

        Public Property TableName As String = ""
        Public Property ReportName As String = ""
        Public ReadOnly Property ConnectionInfo As New ConnectionInfo

    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String = ""
    End Class

    Public Class HTMLFormatOptions
        Public Property HTMLBaseFolderName As String = ""
        Public Property HTMLFileName As String = ""
        Public Property HTMLEnableSeparatedPages As Boolean
        Public Property HTMLHasPageNavigator As Boolean
        Public Property FirstPageNumber As Integer
        Public Property LastPageNumber As Integer
    End Class

    Public Class CharacterSeparatedValuesFormatOptions
        Public Property SeparatorText As String = ","
    End Class

    Public Class ExportOptions

        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property DestinationOptions As DiskFileDestinationOptions
        Public Property ExportFormatOptions As Object

        ''' <summary>
        ''' Another name for ExportFormatOptions.
        ''' </summary>
        Public Property FormatOptions As Object
            Get
                Return ExportFormatOptions
            End Get
            Set(ByVal value As Object)
                ExportFormatOptions = value
            End Set
        End Property

        Public Shared Function CreateCharacterSeparatedValuesFormatOptions() As CharacterSeparatedValuesFormatOptions
            Return New CharacterSeparatedValuesFormatOptions
        End Function

    End Class

End Namespace
