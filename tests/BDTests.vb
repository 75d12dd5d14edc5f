Imports System.IO

''' <summary>BD, la verificación de conexión y el registro de sesiones contra el SQL Server del programa.</summary>
Public Class BDTests

    ''' <summary>
    ''' Path of today's log, with the slashes in the short date turned into dashes so the date can
    ''' sit in a file name.
    ''' </summary>
    Private Shared ReadOnly Archivo As String = Path.Combine(dirdellog, "Lannevex_Log_" & Date.Now.ToShortDateString().Replace("/", "-") & ".log")

    ''' <summary>
    ''' Log length before an action, or 0 when the file does not exist yet. LogDesde then returns
    ''' only the text added after that point, so entries left by earlier tests cannot satisfy a
    ''' check.
    ''' </summary>
    Private Shared Function Largo() As Integer
        Return If(File.Exists(Archivo), File.ReadAllText(Archivo).Length, 0)
    End Function

    Private Shared Function LogDesde(ByVal n As Integer) As String
        Return File.ReadAllText(Archivo).Substring(n)
    End Function

    Private Shared ReadOnly Property TituloBD As String
        Get
            Return "Servidor: " & mi_Servidor & "   BD: " & bdempresa
        End Get
    End Property

    <Fact>
    Sub EjecutarSQL_devuelve_False_con_el_numero_del_error_lo_registra_y_la_conexion_sigue_sirviendo()
        Preparar()
        Dim bd As New BD(StrCon)
        Dim n = Largo()
        Dim malo = "SELEC correlativo FRM addcalidadprotocolo"
        ' The misspelled keywords must make EjecutarSQL return False and leave 102, SQL Server's
        ' number for a syntax error, in number_ex. The log must then hold both the message and the
        ' failed text.
        Assert.False(bd.EjecutarSQL(malo))
        Assert.Equal(102, number_ex)
        Dim texto = LogDesde(n)
        Assert.Contains("ERROR – ‘" & mensaje_ex & "’", texto)
        Assert.Contains(malo, texto)

        ' An insert and then a delete on the same BD object, right after the failure, show the
        ' error did not leave that connection unusable. The count of 0 confirms the delete ran.
        Sql("INSERT INTO addcalidadprotocolo (correlativo, linea, texto) VALUES (@p0, 1, @p1)", 9301, "bd")
        Assert.True(bd.EjecutarSQL("DELETE FROM addcalidadprotocolo WHERE correlativo = 9301"))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM addcalidadprotocolo WHERE correlativo = @p0", 9301)))

        n = Largo()
        Dim vistos As New List(Of String)
        ' Responder is armed before the failing call, and Assert.Single then requires exactly one
        ' entry in vistos. 208 is SQL Server's number for an invalid object name.
        Responder(TituloBD, DialogResult.OK, vistos)
        Assert.False(bd.EjecutarSQL("SELECT * FROM tabla_inexistente"))
        Assert.Equal(208, number_ex)
        Assert.Single(vistos)
        texto = LogDesde(n)
        Assert.Contains("ERROR – ‘Al Ejecutar Consulta ’", texto)
        Assert.Contains(mensaje_ex, texto)
        Assert.Contains("tabla_inexistente", texto)
        bd.CerrarBD()
    End Sub

    <Fact>
    Sub obtenerDatos_lee_las_filas_y_con_error_da_Nothing_y_lo_avisa()
        Preparar()
        For i = 1 To 2
            Sql("INSERT INTO addcalidadprotocolo (correlativo, linea, texto) VALUES (@p0, @p1, @p2)", 9302, i, "línea " & i)
        Next
        Dim bd As New BD(StrCon)
        Dim leidos As New List(Of String)
        ' Rows are read in descending order, so the expected 2 before 1 also proves the ORDER BY
        ' reached the server. Using closes the reader before the error case.
        Using dr = bd.obtenerDatos("SELECT linea, texto FROM addcalidadprotocolo WHERE correlativo = 9302 ORDER BY linea DESC")
            While dr.Read()
                leidos.Add(dr.GetInt32(0) & ":" & dr("texto"))
            End While
        End Using
        Assert.Equal({"2:línea 2", "1:línea 1"}, leidos)

        Dim n = Largo()
        Dim vistos As New List(Of String)
        Responder(TituloBD, DialogResult.OK, vistos)
        ' On an error obtenerDatos gives Nothing instead of throwing, and still sets number_ex and
        ' logs the message.
        Assert.Null(bd.obtenerDatos("SELECT texto FROM tabla_inexistente"))
        Assert.Equal(208, number_ex)
        Assert.Single(vistos)
        Assert.Contains(mensaje_ex, LogDesde(n))
        bd.CerrarBD()
    End Sub

    <Fact>
    Sub ObtenerDataset_y_ConsultarSQL_dejan_en_Mensaje_el_exito_o_el_error()
        Preparar()
        Sql("INSERT INTO addcalidadprotocolo (correlativo, linea, texto) VALUES (@p0, 1, @p1)", 9303, "uno")
        ' Both methods run the same success and error checks, each on a fresh BD whose query is
        ' set with SetSentencia.
        Dim consultas As New List(Of Func(Of BD, DataSet)) From {Function(b) b.ObtenerDataset(), Function(b) b.ConsultarSQL()}
        For Each consulta In consultas
            Dim bd As New BD(StrCon)
            bd.SetSentencia("SELECT correlativo, texto FROM addcalidadprotocolo WHERE correlativo = 9303")
            Dim ds = consulta(bd)
            Assert.Equal("La consulta de datos fue Exitosa", bd.Mensaje)
            Dim fila = ds.Tables("TablaConsultada").Rows.Cast(Of DataRow).Single()
            Assert.Equal(9303, CInt(fila("correlativo")))
            Assert.Equal("uno", fila("texto"))

            bd.SetSentencia("SELECT texto FROM tabla_inexistente")
            ds = consulta(bd)
            ' A failed query yields a DataSet with no tables rather than Nothing, and the reason
            ' lands in Mensaje.
            Assert.Empty(ds.Tables)
            Assert.StartsWith("Se presento el Siguiente Error: ", bd.Mensaje)
            Assert.Contains("tabla_inexistente", bd.Mensaje)
        Next
    End Sub

    <Fact>
    Sub ConexionOK_y_validar_coneccion_segun_la_clave_y_con_una_mala_lo_registran()
        Preparar()
        Dim conexion As New ClsConexion
        ' BDD_ swaps the database name in StrCon, which SqlConnection.Database reads back from the
        ' string. It is then set back to bdempresa so the later checks use the program's database.
        conexion.BDD_("PELDAREX")
        Assert.Equal("PELDAREX", New SqlConnection(StrCon).Database)
        conexion.BDD_(bdempresa)
        Assert.True(ConexionOK())
        Assert.True(validar_coneccion())
        ' The good password is restored in Finally, so a failing assertion does not leave later
        ' tests with a bad one.
        Dim buena = pass
        Try
            pass = "clave-mala"
            Dim n = Largo()
            Assert.False(ConexionOK())
            Assert.Contains("Login failed", mensaje_error)
            Assert.Contains("Perdida de Conexión Sensor BD – ‘" & mensaje_error & "’", LogDesde(n))

            n = Largo()
            Dim vistos As New List(Of String)
            Responder("Error al Conectar", DialogResult.OK, vistos)
            Assert.False(validar_coneccion("prueba"))
            Assert.Single(vistos)
            Dim texto = LogDesde(n)
            Assert.Contains("Perdida de Conexión Sensor BD", texto)
            Assert.Contains("ERROR – ‘Sin Conexión prueba’", texto)
        Finally
            pass = buena
        End Try
    End Sub

    <Fact>
    Sub Insertar_Log_True_agrega_siempre_y_False_solo_si_no_hay_uno_igual()
        Preparar()
        Dim antes = login_id
        ' A fresh login_id from 8 hex digits of a new GUID makes the Log count start at 0. The
        ' counts 1, 1, 2 therefore reflect only these three calls.
        login_id = "bdtests-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Try
            Dim cuenta = Function() CInt(Sql("SELECT COUNT(*) FROM [PRIXUS].[dbo].[Log] WHERE login_id = @p0 AND empresa = @p1 AND sistema = 'Contabilidad' AND hostprocess = @p2", login_id, rutempresa, Process.GetCurrentProcess().Id))
            Insertar_Log(False)
            Assert.Equal(1, cuenta())
            Insertar_Log(False)
            Assert.Equal(1, cuenta())
            Insertar_Log(True)
            Assert.Equal(2, cuenta())
        Finally
            login_id = antes
        End Try
    End Sub

    <Fact>
    Sub Una_plantilla_de_mas_de_8000_bytes_se_guarda_actualiza_y_lee_entera()
        Preparar()
        ' Reads a row back by id through its own connection, which Fill opens and closes. It also
        ' checks the name, so a wrong row fails at once.
        Dim leer = Function(n As Integer) As Byte()
                       Dim da As New SqlDataAdapter("Select nombre_archivo,archivo FROM PriFormatos WHERE id=@id", New SqlConnection(StrCon))
                       da.SelectCommand.Parameters.Add(New SqlParameter("@id", n))
                       Dim ds As New DataSet
                       da.Fill(ds, "Archivo")
                       Assert.Equal("CERTIFICADO CALIDAD", ds.Tables(0).Rows(0)("nombre_archivo"))
                       Return ds.Tables(0).Rows(0)("archivo")
                   End Function
        ' VB array bounds are inclusive, so this holds 20001 bytes and the later ReDim 70001, both
        ' over 8000. The fixed seeds give the same data on each run.
        Dim datos(20000) As Byte
        Call New Random(3).NextBytes(datos)
        Dim id As Integer
        Using con As New SqlConnection(StrCon)
            ' INSERT and Select @@Identity go in one batch, so ExecuteScalar returns the new row's
            ' id from the first column of the first row.
            Dim cmd As New SqlCommand("      INSERT INTO priformatos (tipo,nombre_archivo,archivo)      VALUES('CAL','CERTIFICADO CALIDAD', @FileData)  Select @@Identity", con)
            cmd.Parameters.Add(New SqlParameter("@id", 0))
            cmd.Parameters.Add(New SqlParameter("@FileData", datos))
            con.Open()
            id = cmd.ExecuteScalar()
            Assert.Equal(datos, leer(id))

            ReDim datos(70000)
            Call New Random(4).NextBytes(datos)
            ' The update reuses the open connection. The read after Using confirms the larger
            ' content fully replaced the first.
            cmd = New SqlCommand("     UPDATE priformatos      SET archivo = @FileData     WHERE id=@id", con)
            cmd.Parameters.Add(New SqlParameter("@id", id))
            cmd.Parameters.Add(New SqlParameter("@FileData", datos))
            cmd.ExecuteNonQuery()
        End Using
        Assert.Equal(datos, leer(id))
    End Sub
End Class
