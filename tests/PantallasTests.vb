''' <summary>
''' Las pantallas del add-on manejadas como un usuario bajo Xvfb: teclas con SendKeys, el ratón y Escape como
''' eventos del servidor X, los cuadros contestados con Responder.
''' </summary>
Public Class PantallasTests

    ''' <summary>
    ''' Polls like the other helper but checks before sleeping and defaults to five seconds; the
    ''' result is the condition's final value.
    ''' </summary>
    Private Shared Function Esperar(ByVal condicion As Func(Of Boolean), Optional ByVal segundos As Double = 5) As Boolean
        Dim fin = Now.AddSeconds(segundos)
        While Now < fin AndAlso Not condicion()
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condicion()
    End Function

    ' Xvfb corre sin gestor de ventanas; las pruebas hacen su parte: marcar en la raíz la ventana activa
    ' (_NET_ACTIVE_WINDOW), que Mono lee para saber a qué formulario van las teclas.
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal nombre As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal d As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (ByVal d As IntPtr, ByVal nombre As String, ByVal existe As Boolean) As IntPtr
    Private Declare Function XChangeProperty Lib "libX11.so.6" (ByVal d As IntPtr, ByVal w As IntPtr, ByVal prop As IntPtr, ByVal tipo As IntPtr,
        ByVal formato As Integer, ByVal modo As Integer, ByVal datos As IntPtr(), ByVal n As Integer) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal d As IntPtr) As Integer
    Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (ByVal d As IntPtr, ByVal keysym As IntPtr) As Byte
    ''' <summary>
    ''' The event goes in as an array of 24 Long values, matching the Xlib XEvent union whose slots
    ''' EventosX fills.
    ''' </summary>
    Private Declare Function XSendEvent Lib "libX11.so.6" (ByVal d As IntPtr, ByVal w As IntPtr, ByVal propagar As Boolean, ByVal mascara As IntPtr, ByVal ev As Long()) As Integer

    ''' <summary>
    ''' Pulsa teclas (sintaxis de SendKeys) con el foco en c y su formulario activo, de una en una: Mono manda cada
    ''' envío al control que tiene el foco en ese momento.
    ''' </summary>
    Private Shared Sub Teclas(ByVal c As Control, ByVal teclas As String)
        ' The display connection lives only long enough to set the property and is closed before
        ' any key is sent.
        Dim d = XOpenDisplay(IntPtr.Zero)
        ' Publishes c's form as the active window on the root, so the keys sent afterwards reach
        ' that form and not whichever window Mono last saw as active.
        XChangeProperty(d, XDefaultRootWindow(d), XInternAtom(d, "_NET_ACTIVE_WINDOW", False), New IntPtr(33), 32, 0, {c.FindForm.Handle}, 1)
        XCloseDisplay(d)
        c.Focus()
        Application.DoEvents()
        ' The pattern yields either a braced key name or a single character, so
        ' "{DOWN}{DOWN}{ENTER}" becomes three sends and "22" two; DoEvents after each lets a focus
        ' change caused by one key apply before the next.
        For Each t As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(teclas, "{[^}]+}|.")
            SendKeys.SendWait(t.Value)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Eventos del servidor X a la ventana de c en el punto p, como los de un teclado o ratón: KeyPress 2,
    ''' KeyRelease 3 (detalle = keycode), ButtonPress 4, ButtonRelease 5 (detalle = botón).
    ''' </summary>
    Private Shared Sub EventosX(ByVal c As Control, ByVal detalle As Long, ByVal p As Point, ByVal ParamArray tipos() As Integer)
        Dim d = XOpenDisplay(IntPtr.Zero)
        For Each tipo In tipos
            ' A fresh zeroed array per event keeps fields from the previous event out; every slot
            ' not set stays zero.
            Dim ev(23) As Long ' XKeyEvent / XButtonEvent: tipo, display, ventana, raíz, x, y, detalle, same_screen
            ev(0) = tipo : ev(3) = d : ev(4) = c.Handle : ev(5) = XDefaultRootWindow(d)
            ' Slot 8 packs x into the low 32 bits and y into the high 32 bits; the detail goes
            ' into the high half of slot 10, leaving its low half zero, and slot 11 sets
            ' same_screen.
            ev(8) = p.X Or CLng(p.Y) << 32 : ev(10) = detalle << 32 : ev(11) = 1
            ' One mask bit per event type: KeyPress 2 gives 1, KeyRelease 3 gives 2, ButtonPress 4
            ' gives 4, ButtonRelease 5 gives 8.
            XSendEvent(d, c.Handle, False, New IntPtr(1 << (tipo - 2)), ev)
        Next
        XCloseDisplay(d)
        ' Pumping messages after closing lets the form handle the delivered events before the
        ' caller checks results.
        Application.DoEvents()
    End Sub

    ''' <summary>Escape por el servidor X: SendKeys de Mono no traduce {ESC} (la tecla llega como Keys.None).</summary>
    Private Shared Sub Escape(ByVal c As Control)
        c.Focus()
        Dim d = XOpenDisplay(IntPtr.Zero)
        ' X events carry keycodes, not keysyms, so the Escape keysym is translated through this
        ' display's keyboard mapping first.
        Dim keycode = XKeysymToKeycode(d, New IntPtr(&HFF1B))
        XCloseDisplay(d)
        ' A press followed by a release at the control's origin; the point plays no part for a
        ' key.
        EventosX(c, keycode, Point.Empty, 2, 3)
        ' Waits up to two seconds for the form to hide; the result is ignored and the caller
        ' asserts what it needs.
        Esperar(Function() Not c.FindForm.Visible, 2)
    End Sub

    ''' <summary>Doble clic en el punto p de c, con el puntero allí (DataGridView mira dónde está).</summary>
    Private Shared Sub DobleClic(ByVal c As Control, ByVal p As Point)
        ' The real pointer is moved over the target because DataGridView checks where the pointer
        ' is, not only the event coordinates.
        Cursor.Position = c.PointToScreen(p)
        ' Button 1 pressed and released twice in a row makes the double click.
        EventosX(c, 1, p, 4, 5, 4, 5)
    End Sub

    Private Shared Function Centro(ByVal r As Rectangle) As Point
        ' Integer halves: a Rectangle at (10, 20) sized 31 by 9 gives (25, 24).
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    ''' <summary>Muestra frm y hace accion en él; si sigue abierto lo cierra, para que la prueba no quede esperando.</summary>
    Private Shared Sub Ver(ByVal frm As Form, ByVal accion As Action)
        Mostrar(frm, Sub()
                         Try
                             accion()
                         Finally
                             ' Runs even when an assertion throws, so a failing action never
                             ' leaves the form open with the test waiting; a form the action
                             ' already closed is left alone.
                             If frm.Visible Then frm.Close()
                         End Try
                     End Sub)
    End Sub

    '---------------------------------------------------------------- Diseñador de plantillas

    ' El diseñador como lo abre Inicio (add-on, Tag = código SII 933), o fuera del add-on; al terminar se desecha,
    ' como lo haría quien lo abre, y suelta sus manejadores de los eventos globales de Stimulsoft.
    Private Shared Sub Diseñador(ByVal id As Long, ByVal accion As Action(Of FrmDiseñaDocVentas), Optional ByVal addon As Boolean = True)
        Preparar()
        ' Deleting before inserting keeps exactly one venDocumentos row with codsii 933 across
        ' runs.
        Sql("DELETE FROM venDocumentos WHERE codsii = 933")
        Sql("INSERT INTO venDocumentos (grudoc, coddoc, codsii) VALUES (10, 933, 933)")
        ' WHERE NOT EXISTS adds the company row for the current rutempresa only once, however many
        ' tests call this.
        Sql("INSERT INTO Registro (rut, razonsocial) SELECT @p0, 'Empresa Prueba' WHERE NOT EXISTS (SELECT 1 FROM Registro WHERE rut = @p0)", CInt(rutempresa))
        Using frm As New FrmDiseñaDocVentas With {.addon = addon, .Tag = "933", .iddiseño = id}
            Ver(frm, Sub() accion(frm))
        End Using
    End Sub

    Private Shared Function Nueva(ByVal tabla As String, ByVal nombre As String, ByVal texto As String) As Long
        ' The insert and SELECT @@Identity run in one batch, so the new row's id comes back; the
        ' file is stored as UTF-8 bytes of a minimal StiReport holding texto inside Template.
        Return Sql("INSERT INTO " & tabla & " (tipo, nombre_archivo, archivo) VALUES ('CAL', @p0, @p1) SELECT @@Identity", nombre,
                   Text.Encoding.UTF8.GetBytes("<StiReport><ReportName /><Template>" & texto & "</Template></StiReport>"))
    End Function

    Private Shared Function Plantilla(ByVal id As Long) As String
        ' Decodes the stored bytes back to text so tests can search for the Template content.
        Return Text.Encoding.UTF8.GetString(Sql("SELECT archivo FROM PriFormatos WHERE id = @p0", id))
    End Function

    Private Shared Function Editor(ByVal frm As FrmDiseñaDocVentas) As TextBox
        ' Single throws unless the designer has exactly one direct TextBox child, the editor the
        ' tests type into.
        Return frm.designerControl1.Controls.OfType(Of TextBox).Single
    End Function

    Private Shared Sub Boton(ByVal frm As FrmDiseñaDocVentas, ByVal texto As String)
        ' The button is found by its exact Text; Single fails on a missing or repeated caption.
        frm.designerControl1.Controls.OfType(Of ToolStrip).Single.Items.Cast(Of ToolStripItem).Single(Function(b) b.Text = texto).PerformClick()
        Application.DoEvents()
    End Sub

    <Fact>
    Sub Diseñador_sin_plantilla_crea_una_en_blanco_con_los_datos_y_Guardar_actualiza_esa_fila()
        Preparar()
        Dim otra = Nueva("PriFormatos", "PRUEBA", "Otra")
        ' otra is then rewritten to "Cambiada" outside the designer; the later check that it still
        ' says so shows that saving the new template wrote only its own row.
        Diseñador(otra, Sub(frm) frm.Close())
        Sql("UPDATE PriFormatos SET archivo = @p0 WHERE id = @p1", Text.Encoding.UTF8.GetBytes("<StiReport><ReportName /><Template>Cambiada</Template></StiReport>"), otra)
        ' Expected count once the blank template exists: one more row than now.
        Dim filas As Long = Sql("SELECT COUNT(*) FROM PriFormatos") + 1
        ' Answers Yes to the Confirmación box expected while opening with id 0, which leads to the
        ' blank template being created.
        Responder("Confirmación", DialogResult.Yes)
        Diseñador(0, Sub(frm)
                         Dim id = frm.iddiseño
                         ' The designer adopts the id of the row it inserted, the highest in the
                         ' table.
                         Assert.Equal(id, CLng(Sql("SELECT MAX(id) FROM PriFormatos")))
                         Assert.Equal(filas, CLng(Sql("SELECT COUNT(*) FROM PriFormatos")))
                         Dim datos = frm.designerControl1.Controls.OfType(Of TreeView).Single.Nodes.Cast(Of TreeNode)
                         ' Seven roots in this order; index 4 is "Encabezado Calidad", whose
                         ' fields are checked next.
                         Assert.Equal({"Datos Empresa", "Encabezado", "Detalle", "Datos Cliente", "Encabezado Calidad", "Detalle Calidad", "Protocolo"}, datos.Select(Function(n) n.Text))
                         Assert.Equal({"correlativo", "codsii", "numdoc", "fecha", "protocolo"}, datos(4).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                         Assert.Contains("numinv", datos(1).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                         Assert.Contains("nomcte", datos(3).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                         Teclas(Editor(frm), "Lote aprobado")
                         Boton(frm, "Save")
                         ' Save updates the same row rather than inserting, so the id stays
                         ' unchanged.
                         Assert.Equal(id, frm.iddiseño)
                         Assert.Contains("<Template>Lote aprobado</Template>", Plantilla(id))
                         Assert.Contains(">Cambiada<", Plantilla(otra))
                         frm.Close()
                         Assert.False(frm.Visible)
                     End Sub)
        ' Closing after the save adds no further row.
        Assert.Equal(filas, CLng(Sql("SELECT COUNT(*) FROM PriFormatos")))
    End Sub

    <Fact>
    Sub Diseñador_al_cerrar_con_cambios_pregunta_Cancelar_sigue_abierto_Si_guarda_No_descarta()
        Preparar()
        Dim id = Nueva("PriFormatos", "PRUEBA", "Original")
        Diseñador(id, Sub(frm)
                          Teclas(Editor(frm), "^{END} uno")
                          Dim vistos As New List(Of String)
                          ' Cancel on the close prompt must keep the form open and save nothing;
                          ' vistos proves that a single prompt appeared.
                          Responder("Confirmación", DialogResult.Cancel, vistos)
                          frm.Close()
                          Assert.True(frm.Visible)
                          Assert.Equal(1, vistos.Count)
                          Assert.Contains(">Original<", Plantilla(id))
                          ' A fresh Yes for the second close saves and then closes, so the
                          ' template becomes "Original uno".
                          Responder("Confirmación", DialogResult.Yes)
                          frm.Close()
                          Assert.False(frm.Visible)
                      End Sub)
        Assert.Contains(">Original uno<", Plantilla(id))
        Diseñador(id, Sub(frm)
                          Teclas(Editor(frm), "^{END} dos")
                          ' No discards the edit: the stored template keeps " uno" and never gets
                          ' " dos".
                          Responder("Confirmación", DialogResult.No)
                          frm.Close()
                          Assert.False(frm.Visible)
                      End Sub)
        Assert.Contains(">Original uno<", Plantilla(id))
    End Sub

    <Fact>
    Sub Diseñador_Abrir_carga_la_plantilla_de_un_archivo()
        Preparar()
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), "plantilla933.mrt")
        IO.File.WriteAllText(archivo, "<StiReport><ReportName>Archivo</ReportName><Template>Desde archivo</Template></StiReport>")
        Dim id = Nueva("PriFormatos", "PRUEBA", "Original")
        Diseñador(id, Sub(frm)
                          ' Boton(frm, "Open") blocks while the file dialog is modal, so this
                          ' timer drives the dialog from inside that modal loop, looking every 200
                          ' ms for an open modal form titled "Open".
                          Dim t As New Timer With {.Interval = 200}
                          AddHandler t.Tick, Sub()
                                                 Dim dlg = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Text = "Open")
                                                 If dlg Is Nothing Then Return
                                                 ' Stopped before typing because Teclas pumps
                                                 ' messages, which could fire another tick and type
                                                 ' the path twice.
                                                 t.Stop()
                                                 Teclas(dlg.ActiveControl, archivo)
                                                 Botones(dlg).First(Function(b) b.Text = "Open").PerformClick()
                                             End Sub
                          t.Start()
                          Boton(frm, "Open")
                          ' The editor shows only the Template content of the loaded file.
                          Assert.Equal("Desde archivo", Editor(frm).Text)
                          Boton(frm, "Save")
                          Assert.Contains(">Desde archivo<", Plantilla(id))
                      End Sub)
    End Sub

    <Fact>
    Sub Diseñador_fuera_del_add_on_guarda_la_plantilla_en_la_fila_de_VenFormatos_que_leyo()
        Preparar()
        ' Removing earlier rows with this name leaves just the one inserted next, so the final
        ' SELECT reads that row.
        Sql("DELETE FROM VenFormatos WHERE nombre_archivo = 'CERTIFICADO DE CALIDAD'")
        Nueva("VenFormatos", "CERTIFICADO DE CALIDAD", "Original")
        Dim filas As Long = Sql("SELECT COUNT(*) FROM PriFormatos")
        Diseñador(0, Sub(frm)
                         Teclas(Editor(frm), "^{END} uno")
                         Boton(frm, "Save")
                     End Sub, False)
        ' With addon False nothing is written to PriFormatos; the edit lands in the VenFormatos
        ' row that was read.
        Assert.Equal(filas, CLng(Sql("SELECT COUNT(*) FROM PriFormatos")))
        Assert.Contains(">Original uno<", Text.Encoding.UTF8.GetString(Sql("SELECT archivo FROM VenFormatos WHERE nombre_archivo = 'CERTIFICADO DE CALIDAD'")))
    End Sub

    <Fact>
    Sub Diseñador_si_la_consulta_falla_lo_avisa_y_se_cierra_sin_ofrecer_una_en_blanco()
        Preparar()
        Dim vistos As New List(Of String)
        ' Both answers are armed before the failure; a Confirmación box would only appear if a
        ' blank template were offered.
        Dim t = {Responder("Confirmación", DialogResult.No, vistos), Responder("Error", DialogResult.OK, vistos)}
        ' Renaming the table makes the designer's query fail, while Nueva inserts into the renamed
        ' table so the id still exists.
        Sql("ALTER TABLE PriFormatos RENAME TO PriFormatos_x")
        Try
            Diseñador(Nueva("PriFormatos_x", "PRUEBA", "Guardada"), Sub(frm) Application.DoEvents())
        Finally
            ' Restoring the name and stopping both responders happens even if the designer throws,
            ' so later tests find the table and no stray answer is left.
            Sql("ALTER TABLE PriFormatos_x RENAME TO PriFormatos")
            Array.ForEach(t, Sub(x) x.Stop())
        End Try
        ' Only the Error box appeared, so the designer never asked about a blank template.
        Assert.Equal({"Error"}, vistos)
    End Sub

    '---------------------------------------------------------------- Ayuda de documentos y certificados

    Private Shared Sub Usuario(ByVal login As String, ByVal nivel As Integer, ByVal perfil As Integer)
        ' Delete then insert lets each run redefine the user with the given nivel and perfilVen.
        Sql("DELETE FROM PELDAREX.dbo.Usuarios WHERE login = @p0", login)
        Sql("INSERT INTO PELDAREX.dbo.Usuarios (login, nivel, perfilVen) VALUES (@p0, @p1, @p2)", login, nivel, perfil)
    End Sub

    ' Documentos del grupo 91, tipo 501 (y uno del 502): número, RUT, días desde el 1-1-2025, estado, login.
    Private Shared Sub Documentos()
        Preparar()
        Sql("DELETE FROM venEncabezado WHERE grudoc = 91")
        Sql("DELETE FROM conCtacte WHERE rutcte IN (91000001, 91000002)")
        Sql("INSERT INTO conCtacte (rutcte, digcte, nomcte) VALUES (91000001, '1', 'ALFA PRUEBA'), (91000002, 'K', 'BETA PRUEBA')")
        Usuario("pt_jefe", 2, 71)
        Usuario("pt_vend", 3, 72)
        Usuario("pt_otro", 3, 73)
        Usuario("pt_todo", 1, 74)
        Sql("DELETE FROM venPerfilesHijos WHERE CodigoPer = 71")
        ' Profile 72, pt_vend's, becomes a child of 71, pt_jefe's, which the level 2 test relies
        ' on.
        Sql("INSERT INTO venPerfilesHijos (CodigoPer, CodperHijo) VALUES (71, 72)")
        ' Each array holds numinv, rutcte, a day offset from the base date, estado, login and
        ' coddoc; 7055 is the only one with coddoc 502.
        For Each d In {({7011, 91000001, 10, 0, "pt_vend", 501}), ({7022, 91000002, 60, 9, "pt_jefe", 501}), ({7033, 91000001, 30, 0, "pt_otro", 501}),
                       ({7044, 91000002, 90, 0, "pt_vend", 501}), ({7055, 91000001, 95, 0, "pt_vend", 502})}
            Sql("INSERT INTO venEncabezado (grudoc, coddoc, numinv, rutcte, fecdoc, estado, loging, total) VALUES (91, @p5, @p0, @p1, @p2, @p3, @p4, 1190)",
                d(0), d(1), New Date(2025, 1, 1).AddDays(d(2)), d(3), d(4), d(5))
        Next
        ' The form reads these globals; numerodoc is cleared so any value afterwards comes from
        ' the form.
        grupodoc = "91"
        codigodoc = "501"
        numerodoc = Nothing
    End Sub

    Private Shared Function Columna(ByVal frm As ayuDocumentos, ByVal nombre As String) As String
        ' Joins each row's formatted cell with commas, so one string compares both content and
        ' order.
        Return String.Join(",", frm.dgvAyuda.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(nombre).FormattedValue))
    End Function

    <Fact>
    Sub Documentos_lista_los_del_grupo_y_tipo_mas_nuevos_primero_en_rojo_los_nulos_y_Enter_devuelve_el_numero()
        Documentos()
        login_id = "pt_todo"
        Dim frm As New ayuDocumentos
        Ver(frm, Sub()
                     ' Newest first by fecdoc: day offsets 90, 60, 30 and 10; 7055 is left out as
                     ' coddoc 502.
                     Assert.Equal("7044,7022,7033,7011", Columna(frm, "numinv"))
                     Assert.Equal("91000002-K,91000002-K,91000001-1,91000001-1", Columna(frm, "rutcte"))
                     Assert.Equal("BETA PRUEBA", frm.dgvAyuda.Rows(0).Cells("nomcte").Value)
                     ' Only 7022, the row with estado 9, is painted red.
                     Assert.Equal({Color.Empty, Color.Red, Color.Empty, Color.Empty},
                                  frm.dgvAyuda.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.DefaultCellStyle.ForeColor))
                     ' From the first row two Downs reach the third, 7033, and Enter returns its
                     ' number.
                     Teclas(frm.dgvAyuda, "{DOWN}{DOWN}{ENTER}")
                 End Sub)
        Assert.Equal("7033", numerodoc)
    End Sub

    <Fact>
    Sub Documentos_nivel_3_ve_solo_los_suyos_y_nivel_2_tambien_los_de_sus_perfiles_hijos()
        Documentos()
        ' Level 3 pt_vend sees only its own 501 documents; level 2 pt_jefe adds its own 7022 plus
        ' those of child profile 72, but not 7033 from pt_otro's profile 73.
        For Each caso In {({"pt_vend", "7044,7011"}), ({"pt_jefe", "7044,7022,7011"})}
            login_id = caso(0)
            Dim frm As New ayuDocumentos
            Ver(frm, Sub() Assert.Equal(caso(1), Columna(frm, "numinv")))
        Next
    End Sub

    <Fact>
    Sub Documentos_lo_escrito_en_la_columna_numero_rut_o_nombre_y_Enter_filtra_por_esa_columna()
        Documentos()
        login_id = "pt_todo"
        Dim frm As New ayuDocumentos
        Ver(frm, Sub()
                     ' Typing on the grid opens the search panel holding the typed text; Enter
                     ' then filters by the current column, here numinv, leaving 7022.
                     Teclas(frm.dgvAyuda, "22")
                     Assert.True(frm.Pn_Buscar.Visible)
                     Assert.Equal("22", frm.txtBuscar.Text)
                     Teclas(frm.txtBuscar, "{ENTER}")
                     Assert.False(frm.Pn_Buscar.Visible)
                     Assert.Equal("7022", Columna(frm, "numinv"))
                     ' Right moves the current cell to rutcte, so the next search matches that
                     ' column.
                     Teclas(frm.dgvAyuda, "{RIGHT}91000001{ENTER}")
                     Assert.Equal("7033,7011", Columna(frm, "numinv"))
                     Assert.Equal("rutcte", frm.dgvAyuda.CurrentCell.OwningColumn.Name)
                     ' The name match ignores case: "beta" finds BETA PRUEBA.
                     Teclas(frm.dgvAyuda, "{RIGHT}beta{ENTER}")
                     Assert.Equal("7044,7022", Columna(frm, "numinv"))
                     Teclas(frm.dgvAyuda, "gama{ENTER}")
                     Assert.Equal("", Columna(frm, "numinv"))
                     ' After "gama" emptied the grid, "alfa" still finds rows that were absent
                     ' from the earlier result, so each search starts from the full list.
                     Teclas(frm.dgvAyuda, "alfa{ENTER}")
                     Assert.Equal("7033,7011", Columna(frm, "numinv"))
                 End Sub)
    End Sub

    <Fact>
    Sub Documentos_doble_clic_y_Escape_devuelven_el_numero_de_la_fila()
        Documentos()
        login_id = "pt_todo"
        Dim frm As New ayuDocumentos
        ' Row index 1 holds 7022 in newest-first order; the double click returns its number.
        Ver(frm, Sub() DobleClic(frm.dgvAyuda, Centro(frm.dgvAyuda.GetCellDisplayRectangle(2, 1, False))))
        Assert.Equal("7022", numerodoc)
        frm = New ayuDocumentos
        Ver(frm, Sub()
                     ' Three Downs from the first row land on 7011, which Escape returns.
                     Teclas(frm.dgvAyuda, "{DOWN}{DOWN}{DOWN}")
                     Escape(frm.dgvAyuda)
                 End Sub)
        Assert.Equal("7011", numerodoc)
    End Sub

    <Fact>
    Sub Certificados_lista_los_certificados_y_devuelve_el_correlativo_elegido()
        Preparar()
        Sql("DELETE FROM addCalidadEnc WHERE correlativo IN (880001, 880002)")
        ' Both rows share one fecha, shown in the grid with dashes between day, month and year.
        Sql("INSERT INTO addCalidadEnc (correlativo, codsii, numdoc, fecha, protocolo) VALUES (880001, 33, 7011, @p0, 'P-881'), (880002, 52, 7022, @p0, 'P-882')", New Date(2025, 5, 2))
        numerodoc = Nothing
        ' tipo 1 makes the form list addCalidadEnc certificates instead of sales documents.
        Dim frm As New ayuDocumentos With {.tipo = 1}
        Ver(frm, Sub()
                     Dim filas = frm.dgvAyuda.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join(" ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.FormattedValue))).ToList
                     Assert.Contains("880001 33 7011 02-05-2025 P-881", filas)
                     Assert.Contains("880002 52 7022 02-05-2025 P-882", filas)
                     Dim vistos As New List(Of String)
                     ' The caption, trailing space included, must match the error box exactly;
                     ' vistos stays empty if the search raises none.
                     Dim t = Responder("Error Conexión ", DialogResult.OK, vistos)
                     Teclas(frm.dgvAyuda, "880002{ENTER}")
                     t.Stop()
                     Assert.Empty(vistos)
                     Assert.Equal("880002", Columna(frm, "correlativo"))
                     ' The first Enter applied the filter; this one returns the only remaining
                     ' correlativo.
                     Teclas(frm.dgvAyuda, "{ENTER}")
                 End Sub)
        Assert.Equal("880002", numerodoc)
    End Sub

    '---------------------------------------------------------------- Ayuda del plan de cuentas

    ' Periodo 2091 con largos 2, 3 y 4: naturaleza, clase, subclase, imputación, descripción, marcas ítem y negocio.
    Private Shared Function PlanDeCuentas(ByVal ParamArray tag() As String) As ayuPlandeCuenta
        Preparar()
        Sql("DELETE FROM conParametros")
        ' Lengths 2, 3 and 4 set the padded segments of codes such as 1-01-001-0002.
        Sql("INSERT INTO conParametros (largo_cla, largo_sub, largo_cta) VALUES (2, 3, 4)")
        Sql("DELETE FROM conPlanCuentas WHERE periodo = 2091")
        ' Each array is naturaleza, clase, subclase, imputación, descripción and optionally
        ' marcaItem and marcaNegocio; rows with imputación 0 are headings.
        For Each c In {({1, 0, 0, 0, "ACTIVO"}), ({1, 1, 0, 0, "ACTIVO CIRCULANTE"}), ({1, 1, 1, 0, "DISPONIBLE"}), ({1, 1, 1, 1, "Caja Chica"}),
                       ({1, 1, 1, 2, "Banco Estado", 1, 1}), ({1, 1, 2, 0, "DEUDORES"}), ({1, 1, 2, 5, "Clientes", 0, 1}), ({2, 0, 0, 0, "PASIVO"}),
                       ({2, 1, 0, 0, "PASIVO CIRCULANTE"}), ({2, 1, 1, 0, "OBLIGACIONES"}), ({2, 1, 1, 3, "Préstamo banco", 1, 0})}
            ' cuenta gets the bare concatenation of the first four numbers, so 1, 1, 1, 2 gives
            ' "1112"; arrays without marks store 0 for both.
            Sql("INSERT INTO conPlanCuentas (periodo, cuenta, descripcion, naturaleza, clase, subclase, imputacion, marcaItem, marcaNegocio) VALUES (2091, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                String.Concat(c.Take(4)), c(4), c(0), c(1), c(2), c(3), If(c.Length > 5, c(5), 0), If(c.Length > 5, c(6), 0))
        Next
        ' Cleared so the assertions see only what the form returns.
        retornoString = ""
        ' The Tag carries the period first, then the tipo, then for tipo 1 the marks to match.
        Return New ayuPlandeCuenta With {.Tag = tag}
    End Function

    Private Shared Function Arbol(ByVal nodos As DevComponents.AdvTree.NodeCollection) As String
        ' Each node becomes "|", Level - 1 spaces, its text, a space and its second cell, then its
        ' children recursively; a level 3 node gives "|  1-01-001-0000 DISPONIBLE".
        Return String.Concat(nodos.Select(Function(n) "|" & New String(" "c, n.Level - 1) & n.Text & " " & n.Cells(1).Text & Arbol(n.Nodes)))
    End Function

    Private Shared Function Nodo(ByVal nodos As TreeNodeCollection, ByVal codigo As String) As TreeNode
        For Each n As TreeNode In nodos
            ' Depth first, returning the first node whose text starts with codigo; Nothing when
            ' none matches.
            If n.Text.StartsWith(codigo) Then Return n
            Dim h = Nodo(n.Nodes, codigo)
            If h IsNot Nothing Then Return h
        Next
        Return Nothing
    End Function

    <Fact>
    Sub Plan_de_cuentas_arma_el_arbol_busca_por_descripcion_Espacio_recorre_y_Enter_devuelve_la_cuenta()
        Dim frm = PlanDeCuentas("2091", "0")
        Ver(frm, Sub()
                     Assert.Equal("|1-00-000-0000 ACTIVO| 1-01-000-0000 ACTIVO CIRCULANTE|  1-01-001-0000 DISPONIBLE|   1-01-001-0001 Caja Chica" &
                                  "|   1-01-001-0002 Banco Estado|  1-01-002-0000 DEUDORES|   1-01-002-0005 Clientes|2-00-000-0000 PASIVO" &
                                  "| 2-01-000-0000 PASIVO CIRCULANTE|  2-01-001-0000 OBLIGACIONES|   2-01-001-0003 Préstamo banco",
                                  Arbol(frm.AdvTree1.Nodes(0).Nodes))
                     ' "banco" matches Banco Estado and Préstamo banco regardless of case; the
                     ' first result is selected and its Tag holds only the imputación segment.
                     Teclas(frm.TextBox1, "banco{ENTER}")
                     Assert.Equal("2 Resultados", frm.LblInfo.Text)
                     Assert.Equal("1-01-001-0002", frm.AdvTree1.SelectedNode.Text)
                     Assert.Equal("0002", frm.AdvTree1.SelectedNode.Tag)
                     ' Space moves to the next result and wraps from the last back to the first.
                     Teclas(frm.AdvTree1, " ")
                     Assert.Equal("2-01-001-0003", frm.AdvTree1.SelectedNode.Text)
                     Teclas(frm.AdvTree1, " ")
                     Assert.Equal("1-01-001-0002", frm.AdvTree1.SelectedNode.Text)
                     Teclas(frm.AdvTree1, "{ENTER}")
                 End Sub)
        ' Enter returns the selected code without dashes.
        Assert.Equal("1010010002", retornoString)
    End Sub

    <Fact>
    Sub Plan_de_cuentas_busca_el_codigo_sin_guiones_y_solo_una_cuenta_de_imputacion_se_devuelve()
        Dim frm = PlanDeCuentas("2091", "0")
        Ver(frm, Sub()
                     ' Down switches the combo to the second search mode.
                     Teclas(frm.ComboBox1, "{DOWN}")
                     Assert.Equal("Por Código", frm.ComboBox1.Text)
                     Teclas(frm.TextBox1, "101002{ENTER}")
                     Assert.Equal("1 Resultados", frm.LblInfo.Text)
                     Assert.Equal("1-01-002-0005", frm.AdvTree1.SelectedNode.Text)
                     ' Up moves to the heading 1-01-002-0000; Enter there leaves the form open.
                     Teclas(frm.AdvTree1, "{UP}{ENTER}")
                     Assert.Equal("1-01-002-0000", frm.AdvTree1.SelectedNode.Text)
                     Dim tv = frm.AdvTree1.Controls.OfType(Of TreeView).Single
                     ' A double click on a heading keeps the form open with nothing returned; one
                     ' on an imputation account returns its code.
                     DobleClic(tv, Centro(Nodo(tv.Nodes, "1-01-001-0000").Bounds))
                     Assert.True(frm.Visible)
                     Assert.Equal("", retornoString)
                     DobleClic(tv, Centro(Nodo(tv.Nodes, "1-01-002-0005").Bounds))
                 End Sub)
        Assert.Equal("1010020005", retornoString)
    End Sub

    <Fact>
    Sub Plan_de_cuentas_tipo_1_deja_solo_las_cuentas_con_las_marcas_pedidas()
        ' With marks 1 and 0 only Préstamo banco (1, 0) survives among imputation accounts; Caja
        ' Chica, Banco Estado and Clientes drop out, while every heading stays, even DISPONIBLE
        ' and DEUDORES with no children left.
        Dim frm = PlanDeCuentas("2091", "1", "1", "0")
        Ver(frm, Sub() Assert.Equal("|1-00-000-0000 ACTIVO| 1-01-000-0000 ACTIVO CIRCULANTE|  1-01-001-0000 DISPONIBLE|  1-01-002-0000 DEUDORES" &
                                    "|2-00-000-0000 PASIVO| 2-01-000-0000 PASIVO CIRCULANTE|  2-01-001-0000 OBLIGACIONES|   2-01-001-0003 Préstamo banco",
                                    Arbol(frm.AdvTree1.Nodes(0).Nodes)))
    End Sub

End Class
