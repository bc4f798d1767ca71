Imports Microsoft.Win32

''' <summary>
''' Need the database, DSN and driver entry that stubs/banco-dsn.sh sets up.
''' </summary>
Public Class DsnTestes
    Inherits TesteComDialogos

    ''' <summary>
    ''' Names the registry key under HKEY_LOCAL_MACHINE that lists installed ODBC drivers, where the
    ''' driver check looks.
    ''' </summary>
    Private Const CHAVE_DRIVERS As String = "Software\ODBC\ODBCINST.INI\ODBC Drivers"

    Private Shared Function NovoGerenciadorDsn() As CRGerenciadorRelatorios
        Dim oGerenciador = NovoGerenciador()
        ' The DSN logon replaces the one set by NovoGerenciador.
        oGerenciador.LogOnServer("B1DSN", "b1usuario", "b1senha")
        oGerenciador.WindowTitle = "###40"
        Return oGerenciador
    End Function

    <Fact>
    Public Sub Classe4Metodo0_ServidorDeTodasAsTabelasVemDoDsn()
        Dim oTabelas = TabelasExportadas(NovoGerenciadorDsn())

        Assert.Equal(3, oTabelas.Count)
        ' Every table's server must be the connection text built from the DSN, not the name given
        ' to LogOnServer.
        Assert.All(oTabelas, Sub(l) Assert.Contains("| Servidor=DRIVER={B1CRHPROXY32};SERVERNODE=localhost;DATABASE=b1usuario | Banco=VENDAS | Usuário=b1usuario |", l))
    End Sub

    <Fact>
    Public Sub Classe4Metodo0_SemODriverFalha()
        Dim oChave = Registry.LocalMachine.OpenSubKey(CHAVE_DRIVERS, True)
        Dim oValor = oChave.GetValue("B1CRHPROXY32")
        ' Removing the driver entry changes machine-wide state. DisableTestParallelization keeps
        ' other tests from running meanwhile, and Finally restores the value even when an
        ' assertion fails.
        oChave.DeleteValue("B1CRHPROXY32")
        Try
            Dim oGerenciador = NovoGerenciadorDsn()
            ExportaComFalha(oGerenciador)
            Assert.Equal(1, oGerenciador.CodErro)
            Assert.StartsWith("Driver ODBC {B1CRHPROXY32} (CR Integrated) não encontrado!", oGerenciador.MsgErro)
        Finally
            oChave.SetValue("B1CRHPROXY32", oValor)
            oChave.Close()
        End Try
    End Sub

    <Fact>
    Public Sub GetSystemDriverODBC_ProcuraONomeNosDriversInstalados()
        ' The expected result hinges on the name alone: B1CRHPROXY32 must be installed and
        ' B1CRHPROXY64 absent.
        Assert.True(CRGerenciadorRelatorios.GetSystemDriverODBC("B1CRHPROXY32"))
        Assert.False(CRGerenciadorRelatorios.GetSystemDriverODBC("B1CRHPROXY64"))
    End Sub

End Class
