''' <summary>
''' A caller of CRRelMgr80: shows a report with Action and runs until its viewer closes or, given an
''' output file and a format code, exports it with Exporta.
''' Uso: Exemplo relatorio servidor usuario senha [arquivo formato] [nome=valor ...]
''' </summary>
Module Exemplo

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Uso: Exemplo relatorio servidor usuario senha [arquivo formato] [nome=valor ...]")
            Return 2
        End If

        Dim oRelatorios As New CRRelMgr80.CRGerenciadorRelatorios
        oRelatorios.ReportFileName = args(0)
        oRelatorios.LogOnServer(args(1), args(2), args(3))

        Dim iIndice As Short = 0
        For Each sParametro In args.Skip(4).Where(Function(a) a.Contains("="))
            oRelatorios.SetParametro(sParametro, iIndice)
            iIndice += 1
        Next

        Dim oSaida = args.Skip(4).Where(Function(a) Not a.Contains("=")).ToArray()
        Dim bOk As Boolean
        If oSaida.Length >= 2 Then
            oRelatorios.PrintFileName = oSaida(0)
            oRelatorios.PrintFormatType = CInt(oSaida(1))
            bOk = oRelatorios.Exporta(False)
        Else
            oRelatorios.WindowTitle = "Relatório " & Path.GetFileName(args(0))
            bOk = oRelatorios.Action(1)
            If bOk Then Application.Run(Application.OpenForms(0))
        End If

        If Not bOk Then
            Console.WriteLine("CodErro: " & oRelatorios.CodErro)
            Console.WriteLine("MsgErro: " & oRelatorios.MsgErro)
            Return 1
        End If
        Return 0
    End Function

End Module
