Imports System
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class BD
    ''' <summary>
    ''' Statement text run by ConsultarSQL and ObtenerDataset; it must be set through SetSentencia
    ''' before calling either of them.
    ''' </summary>
    Dim _sentenciaSQL As String
    Dim _mensaje As String
    Friend pkregistro As Boolean
    Private info As String = ""
    Dim filas_afectadas As Integer

    ''' <summary>
    ''' Holds the outcome of the last ConsultarSQL or ObtenerDataset call: either the success text
    ''' or the error prefix followed by the exception message.
    ''' </summary>
    Public Property Mensaje() As String
        Get
            Return _mensaje
        End Get
        Set(ByVal valor As String)
            _mensaje = valor
        End Set
    End Property

    Public Sub SetSentencia(ByVal sentencia As String)
        _sentenciaSQL = sentencia
    End Sub

    Dim conBD As SqlConnection
    Dim miTran As SqlTransaction
    ''' <summary>
    ''' Constructing a SqlConnection does not open it; the query methods open it when first needed.
    ''' If the string is rejected, conBD stays Nothing, so the handler checks it before reading
    ''' DataSource and Database.
    ''' </summary>
    Public Sub New(ByVal strCon As String)
        Try
            conBD = New SqlConnection(strCon)
        Catch ex As Exception
            If conBD IsNot Nothing Then
                info = "Servidor: " + conBD.DataSource.ToString + "   BD: " + conBD.Database.ToString
            End If
            mensaje_ex = ex.Message
            Log(dirdellog, String.Format("ERROR – ‘{0}’", "Problemas al Abrir Base de Datos - " + info), ex.Message.Trim, True, Windows.Forms.MessageBoxIcon.Exclamation, "Error de Conexión", True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the shared connection on demand and leaves it open afterwards, so callers close it
    ''' with CerrarBD. On a SqlException it records the message and number and returns False. Nuevo
    ''' and MostrarMsg are not read.
    ''' </summary>
    Public Function EjecutarSQL(ByVal sql As String, Optional ByVal Nuevo As Boolean = False, Optional ByVal MostrarMsg As Boolean = True) As Boolean
        Try
            If (conBD.State = ConnectionState.Closed) Then conBD.Open()
            Dim cmd As SqlCommand = New SqlCommand(sql, conBD)
            cmd.CommandTimeout = 90
            cmd.ExecuteNonQuery()

            Return True
        Catch SQlEx As SqlException
            info = "Servidor: " + conBD.DataSource.ToString + "   BD: " + conBD.Database.ToString
            ' Select Case True runs the first case that holds, so errors 102 and 108 are matched
            ' before the "SP_" text test. The statement is upper-cased before that test, so "exec
            ' sp_x" also matches.
            Select Case True
                Case SQlEx.Number = 102
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", SQlEx.Message), info + " - " + SQlEx.StackTrace + sql, msg_error_bd, Windows.Forms.MessageBoxIcon.Error, info, True)
                Case SQlEx.Number = 108
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", SQlEx.Message), info + " - " + SQlEx.StackTrace + sql, msg_error_bd, Windows.Forms.MessageBoxIcon.Error, info, True)
                Case sql.ToUpper.Contains("SP_")
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", SQlEx.Message), info + " - " + SQlEx.StackTrace + sql, msg_error_bd, Windows.Forms.MessageBoxIcon.Error, info, True)
                Case Else
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", "Al Ejecutar Consulta "), SQlEx.Message + " - " + info + "-" + SQlEx.StackTrace + sql, True, Windows.Forms.MessageBoxIcon.Error, info, True)
            End Select
            mensaje_ex = SQlEx.Message
            number_ex = SQlEx.Number
            Return False
        Catch ex As Exception
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info + " - " + ex.StackTrace + sql, False, Windows.Forms.MessageBoxIcon.Error, info, True)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' sql goes to the SqlCommand constructor, so at run time it must be a string. The connection
    ''' stays open because the returned reader reads through it; the caller must close the reader
    ''' before using CerrarBD or running another command. On a SqlException the result is Nothing.
    ''' </summary>
    Public Function obtenerDatos(ByVal sql As Object, ByVal ParamArray parametros() As SqlParameter) As SqlDataReader
        Dim dt As SqlDataReader = Nothing
        Try
            If (conBD.State = ConnectionState.Closed) Then conBD.Open()
            Dim cmd As SqlCommand = New SqlCommand(sql, conBD)
            cmd.Parameters.AddRange(parametros)
            dt = cmd.ExecuteReader
            cmd.Dispose()
        Catch ex As SqlException
            info = "Servidor: " + conBD.DataSource.ToString + "   BD: " + conBD.Database.ToString
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & sql & " - " & ex.StackTrace, True, Windows.Forms.MessageBoxIcon.Error, info, True)
            mensaje_ex = ex.Message
            number_ex = ex.Number
            dt = Nothing
        Catch ex As Exception
            info = "Servidor: " + conBD.DataSource.ToString + "   BD: " + conBD.Database.ToString
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info + " - " + ex.StackTrace, True, Windows.Forms.MessageBoxIcon.Error, info, True)
        Finally
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Fills a table named "TablaConsultada" using the stored statement. On failure it returns an
    ''' empty DataSet instead of throwing, so check Mensaje to tell an error from an empty result.
    ''' </summary>
    Public Function ConsultarSQL() As DataSet
        Dim ds As DataSet
        Try
            If (conBD.State = ConnectionState.Closed) Then conBD.Open()

            Dim da As SqlDataAdapter = New SqlDataAdapter(_sentenciaSQL, conBD)
            ds = New DataSet
            da.Fill(ds, "TablaConsultada")
            Mensaje = "La consulta de datos fue Exitosa"
            Return ds
        Catch ex As Exception
            Mensaje = "Se presento el Siguiente Error: " + ex.Message
            Return New DataSet()
        Finally
            ' Runs after both success and failure, so this method never leaves the connection
            ' open.
            conBD.Close()
        End Try
    End Function

    Private Enum AlgoritmoDeEncriptacion
        MD5
        SHA
        TRIPLE_DESC
    End Enum
    ''' <summary>
    ''' XORs each input character's code with a key character, cycling through the key when the
    ''' input is longer. Each result becomes two hex digits: three input characters give six hex
    ''' characters, and empty input gives an empty string.
    ''' </summary>
    Public Function EncriptaQuery(Pass As String) As String
        Dim password As String = "CLAVE_SECRETA"
        Dim COri As String, CPass As String, Rutina As String = ""
        For i As Integer = 1 To Len(Pass)
            COri = Mid(Pass, i, 1)
            CPass = Mid(password, ((i - 1) Mod Len(password)) + 1, 1)
            Rutina = Rutina & Right("0" & Hex(Asc(CPass) Xor Asc(COri)), 2)
        Next
        Return Rutina
    End Function

    ''' <summary>
    ''' Follows the same steps as ConsultarSQL, including the table name, closing in Finally and
    ''' returning an empty DataSet on error.
    ''' </summary>
    Public Function ObtenerDataset() As DataSet
        Dim ds As DataSet
        Try
            If (conBD.State = ConnectionState.Closed) Then conBD.Open()

            Dim da As SqlDataAdapter = New SqlDataAdapter(_sentenciaSQL, conBD)
            ds = New DataSet
            da.Fill(ds, "TablaConsultada")
            Mensaje = "La consulta de datos fue Exitosa"
            Return ds
        Catch ex As Exception
            Mensaje = "Se presento el Siguiente Error: " + ex.Message
            Return New DataSet()
        Finally
            conBD.Close()
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection only if it is open, so calling it twice is harmless.
    ''' </summary>
    Public Sub CerrarBD()
        If (conBD.State = ConnectionState.Open) Then conBD.Close()
    End Sub
End Class
