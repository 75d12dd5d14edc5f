Imports System.Data.SqlClient

''' <summary>
''' Maestro de tipos de documento de la empresa (venDocumentos).
''' </summary>
Public Class ClsMDocumentos
    ''' <summary>
    ''' Connection string for Consultar, which opens and closes its own connection on every query.
    ''' </summary>
    Private _strCon As String
    Private _codsii As String
    Private _coddoc As String
    Private _grupo As String

    Sub New(ByVal strCon As String)
        _strCon = strCon
    End Sub

    Public Property CodSII() As String
        Get
            Return _codsii
        End Get
        Set(ByVal Value As String)
            _codsii = Value
        End Set
    End Property

    Public Property coddoc() As String
        Get
            Return _coddoc
        End Get
        Set(ByVal Value As String)
            _coddoc = Value
        End Set
    End Property

    Public Property Grupo() As String
        Get
            Return _grupo
        End Get
        Set(ByVal Value As String)
            _grupo = Value
        End Set
    End Property

    ''' <summary>
    ''' Busca el tipo de documento cuyo código SII es CodSII y deja su código en coddoc.
    ''' </summary>
    Function BuscaCodSII() As Boolean
        ' Val turns CodSII into a number, so a blank or non-numeric value searches code 0, and
        ' TOP(1) without ORDER BY returns one of several matches. With no match or a failed query,
        ' coddoc keeps its previous value.
        Dim valor As Object = Consultar("SELECT TOP(1) coddoc FROM venDocumentos WHERE codsii = @codsii", "@codsii", Val(_codsii))
        If valor Is Nothing Then Return False
        _coddoc = valor
        Return True
    End Function

    ''' <summary>
    ''' Indica si existe el tipo de documento de Grupo y coddoc.
    ''' </summary>
    Function Leer() As Boolean
        ' Both keys pass through Val as in BuscaCodSII. False covers both a missing row and a
        ' query that failed.
        Return Consultar("SELECT coddoc FROM venDocumentos WHERE grudoc = @grudoc AND coddoc = @coddoc", "@grudoc", Val(_grupo), "@coddoc", Val(_coddoc)) IsNot Nothing
    End Function

    ''' <summary>
    ''' The arguments after sql are name/value pairs, so their count must be even. The result is the
    ''' first column of the first row, or Nothing when there is no row, the value is NULL or any
    ''' exception occurs; an exception is logged with the SQL text.
    ''' </summary>
    Private Function Consultar(ByVal sql As String, ByVal ParamArray parametros() As Object) As Object
        Try
            Using con As New SqlConnection(_strCon)
                Dim cmd As New SqlCommand(sql, con)
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(parametros(i), parametros(i + 1))
                Next
                con.Open()
                Dim valor As Object = cmd.ExecuteScalar()
                If IsDBNull(valor) Then Return Nothing
                Return valor
            End Using
        Catch ex As Exception
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), sql, False, MessageBoxIcon.Error, "Documentos", True)
            Return Nothing
        End Try
    End Function
End Class
