' Stand-in for ADO (ADODB), a COM library that is not served and whose COM doesn't run here. It
' holds only the members that CRRelMgr80 calls and hands the work on to System.Data.Odbc.
Imports System.Data.Odbc

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseServer
        adUseClient
    End Enum

    Public Class InternalProperty

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Public Sub New(ByVal pNome As String, ByVal pValor As Object)
            Name = pNome
            Value = pValor
        End Sub

    End Class

    Public Class Field
        Public Property Value As Object
    End Class

    ''' <summary>
    ''' Holds the first row of a result, which is all that its callers read.
    ''' </summary>
    Public Class Recordset

        Public ReadOnly Property Fields As New List(Of Field)
        Public ReadOnly Property EOF As Boolean

        Friend Sub New(ByVal pLeitor As IDataReader)
            EOF = Not pLeitor.Read()
            If EOF Then Exit Sub
            For i = 0 To pLeitor.FieldCount - 1
                Fields.Add(New Field With {.Value = pLeitor.GetValue(i)})
            Next
        End Sub

    End Class

    Public Class Connection

        Private mConexao As OdbcConnection

        Public Property ConnectionTimeout As Integer
        Public Property CursorLocation As CursorLocationEnum
        Public ReadOnly Property Properties As New List(Of InternalProperty)

        ''' <summary>
        ''' 1 when open, else 0.
        ''' </summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(mConexao IsNot Nothing AndAlso mConexao.State = ConnectionState.Open, 1, 0)
            End Get
        End Property

        ''' <summary>
        ''' "Data Source Name" is the DSN; "Extended Properties" tells the server and database that
        ''' the open connection reports, as "SERVERNODE={server};DATABASE=database".
        ''' </summary>
        Public Sub Open(ByVal pConnectionString As String)
            mConexao = New OdbcConnection(pConnectionString) With {.ConnectionTimeout = ConnectionTimeout}
            mConexao.Open()
            Dim oDados As New OdbcConnectionStringBuilder(pConnectionString)
            Properties.Clear()
            Properties.Add(New InternalProperty("Data Source Name", oDados("DSN")))
            Properties.Add(New InternalProperty("Extended Properties", "SERVERNODE={" & mConexao.DataSource & "};DATABASE=" & mConexao.Database))
        End Sub

        Public Function Execute(ByVal pComando As String, Optional ByRef pRegistros As Object = Nothing, Optional ByVal pOpcoes As Integer = -1) As Recordset
            Using oComando As New OdbcCommand(pComando, mConexao), oLeitor = oComando.ExecuteReader()
                Return New Recordset(oLeitor)
            End Using
        End Function

        Public Sub Close()
            mConexao.Close()
        End Sub

    End Class

End Namespace
