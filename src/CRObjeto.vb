''' <summary>
''' Holds one name and value pair as two strings, each starting as an empty string rather than
''' Nothing and set without any checks.
''' </summary>
Public Class CRObjeto

    Private mNome As String = ""
    Private mValor As String = ""

    Public Property Nome() As String
        Get
            Return mNome
        End Get
        Set(ByVal Value As String)
            mNome = Value
        End Set
    End Property

    Public Property Valor() As String
        Get
            Return mValor
        End Get
        Set(ByVal Value As String)
            mValor = Value
        End Set
    End Property

End Class
