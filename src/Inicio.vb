''' <summary>
''' Arranque del add-on: lee config.ini, valida la conexión, registra la sesión y abre la pantalla pedida:
'''   diseno CODSII [IDDISEÑO] | documentos GRUPO CODDOC | certificados | cuentas PERIODO TIPO [ITEM UNINEG]
''' </summary>
Module Inicio

    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        ' Nothing else runs without a valid configuration.
        If Not Cargar_Configuracion() Then Exit Sub
        Insertar_Log(True)

        ' With no argument, the usage text is printed. Each mode reads its extra arguments by
        ' position: diseno needs one, and documentos and cuentas need two.
        Select Case If(args.Length > 0, args(0), "")
            Case "diseno"
                Dim frm As New FrmDiseñaDocVentas
                frm.addon = True
                frm.Tag = args(1)
                If args.Length > 2 Then frm.iddiseño = args(2)
                frm.ShowDialog()
                Console.WriteLine(frm.iddiseño)
            ' documentos passes group and code through the globals grupodoc and codigodoc, while
            ' certificados sets tipo 1. Both print numerodoc afterwards.
            Case "documentos", "certificados"
                Dim frm As New ayuDocumentos
                If args(0) = "documentos" Then
                    grupodoc = args(1)
                    codigodoc = args(2)
                Else
                    frm.tipo = 1
                End If
                frm.ShowDialog()
                Console.WriteLine(numerodoc)
            Case "cuentas"
                Dim frm As New ayuPlandeCuenta
                ' The optional ITEM and UNINEG default to "0", so cuentas P T gives the Tag {"P",
                ' "T", "0", "0"}.
                frm.Tag = New String() {args(1), args(2), If(args.Length > 3, args(3), "0"), If(args.Length > 4, args(4), "0")}
                frm.ShowDialog()
                Console.WriteLine(retornoString)
            Case Else
                Console.WriteLine("Uso: diseno CODSII [IDDISEÑO] | documentos GRUPO CODDOC | certificados | cuentas PERIODO TIPO [ITEM UNINEG]")
        End Select
    End Sub

    ''' <summary>
    ''' Lee config.ini en las variables globales, arma StrCon y valida la conexión.
    ''' </summary>
    Public Function Cargar_Configuracion() As Boolean
        Try
            Dim ini As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each linea As String In IO.File.ReadAllLines(dirini)
                ' Lines without '=' are skipped. The key ends at the first '=' and the value keeps
                ' the rest, so password=a=b gives "a=b". Keys ignore case, and a repeated key
                ' keeps its last value.
                If linea.Contains("=") Then ini(linea.Split("=")(0).Trim) = linea.Substring(linea.IndexOf("=") + 1).Trim
            Next
            ' If any of these six keys is missing, the lookup throws and ends in the Catch, so all
            ' six are required.
            mi_Servidor = ini("servidor")
            bdempresa = ini("empresa")
            usuario = ini("usuario")
            pass = ini("password")
            rutempresa = ini("rut")
            login_id = ini("login")
        Catch ex As Exception
            Log(dirdellog, String.Format("ERROR – ‘{0}’", "Configuración no válida: " + dirini), ex.Message, True, MessageBoxIcon.Error, "Configuración", True)
            Return False
        End Try

        Dim conexion As New ClsConexion
        conexion.BDD_(bdempresa)
        Return validar_coneccion()
    End Function

End Module
