''' <summary>
''' Groups a name, a selection formula string, and two Visual Basic Collections, one for formulas
''' and one for parameters. Each instance starts with empty strings and its own new, empty
''' Collections. The getters return those same Collection objects, so items added through them stay
''' on the instance. The setters replace the whole Collection with whatever the caller passes.
''' </summary>
Public Class CRSubRelatorio

    Private mNome As String = ""
    Private mSelFormula As String = ""
    Private mFormulas As New Collection
    Private mParams As New Collection

    Public Property Nome() As String
        Get
            Return mNome
        End Get
        Set(ByVal Value As String)
            mNome = Value
        End Set
    End Property

    Public Property SeletionFormula() As String
        Get
            Return mSelFormula
        End Get
        Set(ByVal Value As String)
            mSelFormula = Value
        End Set
    End Property

    Public Property Formulas() As Collection
        Get
            Return mFormulas
        End Get
        Set(ByVal Value As Collection)
            mFormulas = Value
        End Set
    End Property

    Public Property Parametros() As Collection
        Get
            Return mParams
        End Get
        Set(ByVal Value As Collection)
            mParams = Value
        End Set
    End Property

    Private Sub Class_Initialize_VB6()
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_VB6()
    End Sub

End Class
