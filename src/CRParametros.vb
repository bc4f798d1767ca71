''' <summary>
''' Keeps one shared image directory path string, which stays empty until some code in the assembly
''' assigns it.
''' </summary>
Module CRParametros

    Public DiretorioImagem As String = ""

End Module
