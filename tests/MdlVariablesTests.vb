Imports System.IO

''' <summary>Ayudas de MdlVariables: globos, registro en archivo, cuadros de mensaje y registro de eventos.</summary>
Public Class MdlVariablesTests

    ''' <summary>
    ''' Polls condicion every 20 ms and pumps the message loop so timers and form closing can run,
    ''' until it holds or segundos elapse; the check after the loop lets a condition that turns true
    ''' right at the deadline still count.
    ''' </summary>
    Private Shared Function Esperar(ByVal condicion As Func(Of Boolean), ByVal segundos As Double) As Boolean
        Dim fin = Now.AddSeconds(segundos)
        While Now < fin
            Application.DoEvents()
            If condicion() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condicion()
    End Function

    <Fact>
    Sub Mensaje_Balloom_abre_cada_tipo_con_sus_textos_y_se_cierra_solo()
        ' Index tipo - 1 maps kinds 1 to 4 onto these balloon classes in order.
        Dim tipos = {GetType(BalloonInfo), GetType(BalloonAlert), GetType(BalloonError), GetType(BalloonCierre)}
        Using dueño As New Form
            For tipo As Integer = 1 To 4
                Mensaje_Balloom(dueño, "Título " & tipo, "Texto " & tipo, 1, tipo)
                ' Single also proves the previous balloon is gone, since each iteration waits for
                ' its balloon to close before the next opens.
                Dim globo = Application.OpenForms.OfType(Of DevComponents.DotNetBar.Balloon).Single()
                Assert.IsType(tipos(tipo - 1), globo)
                Assert.Equal("<b>Título " & tipo & "</b>", globo.CaptionText)
                Assert.Equal("<b>Texto " & tipo & "</b>", globo.Text)
                Assert.True(globo.Visible)
                ' The balloon must survive the first half second and then dispose itself within
                ' three more, which bounds its lifetime from both sides.
                Assert.False(Esperar(Function() globo.IsDisposed, 0.5), "se cerró antes de su tiempo")
                Assert.True(Esperar(Function() globo.IsDisposed, 3), "no se cerró solo")
            Next
            ' Kind 5 is outside 1 to 4 and must open no balloon at all.
            Mensaje_Balloom(dueño, "x", "y", 1, 5)
            Assert.Empty(Application.OpenForms.OfType(Of DevComponents.DotNetBar.Balloon))
        End Using
    End Sub

    <Fact>
    Sub ErrorLog_pone_la_cabecera_una_vez_por_dia_y_luego_cada_entrada()
        ' A fresh GUID-named folder guarantees no log from an earlier run, so the header count
        ' below starts from zero.
        Dim dir = Path.Combine(Path.GetTempPath(), "addon-log-" & Guid.NewGuid.ToString("N"))
        ErrorLog(dir, "primero", "detalle uno")
        Dim archivo = Directory.GetFiles(dir).Single()
        ' The file name carries today's short date with slashes turned into dashes, giving one
        ' file per day.
        Assert.Equal("Lannevex_Log_" & Date.Now.ToShortDateString().Replace("/", "-") & ".log", Path.GetFileName(archivo))
        ErrorLog(dir, "segundo", "detalle dos")
        trace(42, "Fallo")
        Log(dir, "tercero", "detalle tres", False)
        Dim texto = File.ReadAllText(archivo)
        ' Three writes to the same day's file must yield a single header.
        Assert.Equal(1, CountOf(texto, "SISTEMA:"))
        Assert.Contains("detalle uno", texto)
        Assert.Contains("==> primero", texto)
        Assert.Contains("==> segundo", texto)
        Assert.Contains("detalle dos", texto)
        Assert.Contains("==> tercero", texto)
        ' trace writes to the global dirdellog folder, not to dir, under the same daily file name.
        Assert.Contains("TRACE – ‘FalloEn linea :42’", File.ReadAllText(Path.Combine(dirdellog, Path.GetFileName(archivo))))
        Directory.Delete(dir, True)
    End Sub

    Private Shared Function CountOf(ByVal texto As String, ByVal parte As String) As Integer
        ' Removing every occurrence and dividing the lost length by the part's length counts
        ' non-overlapping matches: "SISTEMA:" twice removes 16 characters, and 16 \ 8 = 2.
        Return (texto.Length - texto.Replace(parte, "").Length) \ parte.Length
    End Function

    <Fact>
    Sub Los_cuadros_de_mensaje_devuelven_el_boton_que_pulsa_el_usuario()
        Dim vistos As New List(Of String)
        ' Each answer is armed before the call that shows the box, because a message box blocks
        ' until dismissed; the caption selects which box the answer goes to.
        Responder("Confirmación", DialogResult.Cancel, vistos)
        Assert.Equal(CInt(DialogResult.Cancel), Pregunta_Msgbox("¿Guardar?"))
        Responder("Confirmación", DialogResult.Yes, vistos)
        Assert.Equal(CInt(DialogResult.Yes), Pregunta_Msgbox("¿Guardar?"))
        Responder("Confirmación", DialogResult.No, vistos)
        Assert.Equal(CInt(DialogResult.No), PreguntaSimple_Msgbox())
        Responder("Error", DialogResult.OK, vistos)
        Error_Msgbox("malo")
        Responder("Alerta", DialogResult.OK, vistos)
        Alerta_Msgbox("cuidado")
        Responder("Información", DialogResult.OK, vistos)
        Info_Msgbox("dato")
        Responder("Título del log", DialogResult.OK, vistos)
        ' With its flag True, Log also shows a box using the given icon and caption, here with
        ' Nothing as detail.
        Log(Path.GetTempPath(), "con cuadro", Nothing, True, MessageBoxIcon.Error, "Título del log")
        ' Seven boxes were shown, one per armed answer.
        Assert.Equal(7, vistos.Count)
    End Sub

    <Fact>
    Sub WriteToEventLog_deja_la_entrada_en_el_registro_de_eventos()
        Dim texto = "prueba " & Guid.NewGuid.ToString
        Assert.True(WriteToEventLog(texto))
        Using registro As New EventLog("Prixus Ventas")
            ' The newest entry is the last one in the collection; the GUID makes the message
            ' unique to this run.
            Dim entrada = registro.Entries.Cast(Of EventLogEntry).Last()
            Assert.Equal(texto, entrada.Message)
            Assert.Equal("Alremex Company", entrada.Source)
            Assert.Equal(EventLogEntryType.Error, entrada.EntryType)
        End Using
    End Sub
End Class
