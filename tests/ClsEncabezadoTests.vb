''' <summary>La cabecera del documento de venta (ClsEncabezado) con sus procedimientos y tablas de db/.</summary>
Public Class ClsEncabezadoTests
    Implements IDisposable
    ''' <summary>
    ''' Values of the globals codigodoc, codigosuc and login_id as they stood after Preparar. The
    ''' tests overwrite all three: Enc sets codigodoc, and some tests set codigosuc or login_id.
    ''' Dispose puts them back.
    ''' </summary>
    Private ReadOnly globales() As String
    ''' <summary>
    ''' Titles of every modal box the watcher timer closed during the test. Dispose requires this
    ''' list to be empty, so any box, expected or not, fails the test.
    ''' </summary>
    Private ReadOnly cuadros As New List(Of String)
    Private ReadOnly vigia As Timer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with fresh configuration, a
    ''' fresh snapshot of the globals and its own watcher timer.
    ''' </summary>
    Sub New()
        Preparar()
        ' This must follow Preparar, which loads the configuration that fills these globals.
        globales = {codigodoc, codigosuc, login_id}
        vigia = Comun.Vigia(cuadros)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The globals are restored before the assertion, so a failing Assert.Empty still leaves
        ' them as the next test expects.
        codigodoc = globales(0)
        codigosuc = globales(1)
        login_id = globales(2)
        ' The watcher is stopped before cuadros is checked, so no box can be added while the list
        ' is inspected.
        vigia.Dispose()
        Assert.Empty(cuadros)
    End Sub

    ''' <summary>Cabecera (grudoc, coddoc, numinv) con pares columna, valor.</summary>
    Private Shared Sub Doc(ByVal g As Integer, ByVal c As Integer, ByVal n As Integer, ByVal ParamArray cv() As Object)
        ' Column names are pasted into the SQL text, and values travel as parameters numbered by
        ' position. For Doc(10, 5101, 1, "codsii", 33) the columns become "grudoc, coddoc, numinv,
        ' codsii", the placeholders "@p0, @p1, @p2, @p3" and the values {10, 5101, 1, 33}.
        Dim cols = "grudoc, coddoc, numinv", pars = "@p0, @p1, @p2", v As New List(Of Object) From {g, c, n}
        ' cv holds name, value pairs, so it must have an even length; with an odd count, cv(i + 1)
        ' reads past the end.
        For i = 0 To cv.Length - 1 Step 2
            cols &= ", " & cv(i)
            ' v.Count is read before the value is added, so each placeholder number equals that
            ' value's index in v.
            pars &= ", @p" & v.Count
            v.Add(cv(i + 1))
        Next
        Sql("INSERT INTO venencabezado (" & cols & ") VALUES (" & pars & ")", v.ToArray)
    End Sub

    Private Shared Sub Linea(ByVal g As Integer, ByVal c As Integer, ByVal n As Integer, ByVal l As Integer, ByVal descripcion As String)
        ' Each line gets product code "P" plus its line number and a quantity of 1, so lines of
        ' one document differ only in linea and descripcion.
        Sql("INSERT INTO vendetalle (grudoc, coddoc, numinv, linea, codpro, descripcion, cantidad) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1)", g, c, n, l, "P" & l, descripcion)
    End Sub

    Private Shared Function Col(ByVal columna As String, ByVal g As Integer, ByVal c As Integer, ByVal n As Integer) As Object
        ' Sql uses ExecuteScalar, so only the first column of the first row comes back, and
        ' Nothing when the key matches no row.
        Return Sql("SELECT " & columna & " FROM venencabezado WHERE grudoc = @p0 AND coddoc = @p1 AND numinv = @p2", g, c, n)
    End Function

    ''' <summary>Columnas separadas por comas, como texto unido por |.</summary>
    Private Shared Function Fila(ByVal columnas As String, ByVal g As Integer, ByVal c As Integer, ByVal n As Integer) As String
        ' concat_ws skips null columns, so a null among several columns drops out instead of
        ' leaving an empty field between bars.
        Return Col("concat_ws('|', " & columnas & ")", g, c, n)
    End Function

    ''' <summary>La cabecera como la arma quien la usa: globales y propiedades.</summary>
    Private Shared Function Enc(ByVal g As Integer, ByVal c As Integer, ByVal n As Integer) As ClsEncabezado
        ' The global codigodoc is set to the same document code before the object is built,
        ' mirroring what callers do.
        codigodoc = c
        Return New ClsEncabezado(StrCon) With {.grudoc = g, .coddoc = c, .numinv = n}
    End Function

    ''' <summary>Cada propiedad nombrada vale lo que la base guarda en su columna.</summary>
    Private Shared Sub ComoLaBase(ByVal e As ClsEncabezado, ByVal g As Integer, ByVal c As Integer, ByVal n As Integer, ByVal columnas As String)
        ' Names are separated by single spaces, and each must be both a column of venencabezado
        ' and a property of ClsEncabezado. The "name=" prefix on both sides makes a failed
        ' comparison report which column differed.
        For Each p In columnas.Split(" "c)
            Assert.Equal(p & "=" & CStr(Col(p, g, c, n)), p & "=" & CStr(CallByName(e, p, CallType.Get)))
        Next
    End Sub

    <Fact>
    Sub Lecturas_devuelven_lo_que_guarda_la_base()
        ' This customer row is read later by LeerSignature through rutcte 5101001.
        Sql("INSERT INTO conctacte VALUES (5101001, 'K', 'Cliente Lectura', 'Minería', 'Av. Uno 1', 'Ñuñoa', 'Santiago', 'S')")
        ' Every column gets a distinct non-default value, so any property loaded from the wrong
        ' column shows up in ComoLaBase.
        Doc(10, 5101, 51011, "codsii", 33, "fecdoc", #3/2/2026 10:30:15 AM#, "fecven", #4/1/2026#, "rutcte", 5101001,
            "tipref1", 801, "docref1", 41, "tipref2", 802, "docref2", 42, "fecref2", #2/20/2026#, "glosa", "Venta de lectura",
            "neto", 1000, "iva", 190, "total", 1190, "exento", 5, "codloc", 3, "codsuc", 6, "estado", 2, "flgimp", "S",
            "url", "http://dte/1", "caja", 4, "cajero", 7, "monpar", 1.5, "pordescuento", 2.5, "numinvfin", 9,
            "motivo", 1, "coment", "nota", "loging", "ana", "origen", 1)
        Dim e = Enc(10, 5101, 51011)
        Assert.True(e.Leer())
        Dim columnas = "numinvfin codsii fecdoc rutcte tipref1 docref1 tipref2 docref2 fecven monpar glosa neto iva total " &
            "exento codloc codsuc estado flgimp url caja cajero pordescuento fecref2 motivo coment loging origen"
        ComoLaBase(e, 10, 5101, 51011, columnas)
        ' ComoLaBase compares text, so the full date with its time of day is checked separately
        ' here.
        Assert.Equal(#3/2/2026 10:30:15 AM#, e.fecdoc)
        Assert.False(Enc(10, 5101, 51012).Leer())

        e = Enc(10, 5101, 51011)
        ' After an UPDATE, LeerTimeStamp must return a different value, so the timestamp follows
        ' each change to the row.
        Assert.True(e.LeerTimeStamp())
        Dim antes = e.timestamp
        Assert.False(String.IsNullOrEmpty(antes))
        Sql("UPDATE venencabezado SET glosa = 'otra' WHERE grudoc = 10 AND coddoc = 5101 AND numinv = 51011")
        Assert.True(e.LeerTimeStamp())
        Assert.NotEqual(antes, e.timestamp)

        e = Enc(10, 5101, 51011)
        Assert.True(e.LeerSignature())
        ' These five values exist only in conctacte, so LeerSignature must reach the customer
        ' through rutcte.
        Assert.Equal({"K", "Cliente Lectura", "Minería", "Av. Uno 1", "S"}, {e.digcte, e.nomcte, e.gircte, e.dirsuc, e.maniva})
        ComoLaBase(e, 10, 5101, 51011, "codsii fecdoc rutcte neto iva total exento tipref2 docref2 fecref2 motivo coment")
        Assert.False(Enc(10, 5101, 51012).LeerSignature())

        Assert.True(Enc(10, 5101, 51011).Existe())
        Assert.False(Enc(10, 5101, 51012).Existe())

        ' The object is built with numinv 0 and then given codsii and numinv, so FechaDocto is
        ' expected to find the document by codsii and numinv. Codsii 34 matches no stored document
        ' and returns False.
        e = Enc(10, 5101, 0)
        e.codsii = 33
        e.numinv = 51011
        Assert.True(e.FechaDocto())
        Assert.Equal(#3/2/2026 10:30:15 AM#, e.fecdoc)
        e.codsii = 34
        Assert.False(e.FechaDocto())

        ' Both notes share one date, but only the one for 5101 is expected to be found.
        Sql("INSERT INTO cotnotapedido VALUES (2, 5101, @p0), (3, 5102, @p0)", #1/15/2026 9:00:00 AM#)
        Assert.True(e.FechaNP("5101"))
        Assert.Equal(#1/15/2026 9:00:00 AM#, e.fecdoc)
        Assert.False(e.FechaNP("5102"))

        Assert.True(e.Leer_NP("33", "51011"))
        ' The third reference pair was never stored and must read back as "0".
        Assert.Equal({"801", "41", "802", "42", "0", "0"}, {e.tipref1, e.docref1, e.tipref2, e.docref2, e.tipref3, e.docref3})
        ' A document carrying only a first reference makes Leer_NP return False.
        Doc(10, 5101, 51013, "codsii", 33, "tipref1", 801, "docref1", 43)
        Assert.False(e.Leer_NP("33", "51013"))

        Sql("INSERT INTO invreferenciaskit VALUES (33, 5101, 1, 0)")
        Assert.True(e.EstadoKit("33", "5101"))
        Assert.False(e.EstadoKit("34", "5101"))

        ' At this point e.codsii is 34, which no stored row has. The count of one therefore shows
        ' that PrimerDoc leaves coddoc, numinv and codsii naming a stored document; coalesce
        ' treats a null codsii as 0.
        Assert.True(e.PrimerDoc())
        Assert.Equal(1L, Sql("SELECT count(*) FROM venencabezado WHERE coddoc = @p0 AND numinv = @p1 AND coalesce(codsii, 0) = @p2", CInt(e.coddoc), CInt(e.numinv), CInt(e.codsii)))
    End Sub

    ''' <summary>Una cabecera nueva con lo que Grabar exige (referencias y montos en 0).</summary>
    Private Shared Function Nueva(ByVal g As Integer, ByVal c As Integer, ByVal n As Integer) As ClsEncabezado
        ' Properties are set as strings through CallByName. Every reference pair and amount starts
        ' at "0" because Grabar requires them.
        Dim e = Enc(g, c, n)
        For Each p In "tipref1 docref1 tipref2 docref2 tipref3 docref3 tipref4 docref4 tipref5 docref5 monpar subtotal descuentos recargos neto iva total plapag exento ruttra totimpadi".Split(" "c)
            CallByName(e, p, CallType.Let, "0")
        Next
        e.codsii = 33
        e.fecdoc = #5/6/2026 11:12:13 AM#
        ' fecven is given as day-month-year text, while fecdoc is a Date.
        e.fecven = "06-06-2026"
        e.rutcte = 5201001
        e.flgimp = "N"
        Return e
    End Function

    <Fact>
    Sub Grabar_y_borrar_por_operatoria_vale_url_y_referencias()
        login_id = "grabador"
        ' Each document number uses a different Operatoria value, including the empty one, so the
        ' insert, update and delete paths run once for each value.
        Dim ops = {"=", "+", "-", ""}
        For n = 1 To ops.Length
            Dim e = Nueva(10, 5201, n)
            e.Operatoria = ops(n - 1)
            e.glosa = "nueva " & n
            e.numleg = "55" : e.gloser = "servicio"
            e.total = "100"
            ' The first Grabar inserts the new row, and the parameterless Grabar after the changes
            ' must update it in place.
            Assert.True(e.Grabar(0, True, False), "nueva " & ops(n - 1))
            e.glosa = "cambiada " & n
            e.total = CStr(200 + n)
            e.codloc = 4
            e.tipref1 = 33
            e.docref1 = "77"
            e.fecref1 = "01-05-2026"
            ' The discount is written with a decimal comma and must be stored as 1.5, as checked
            ' below.
            e.pordescuento = "1,5"
            Assert.True(e.Grabar(), "cambio " & ops(n - 1))
            Linea(10, 5201, n, 1, "línea")
            Dim l = Enc(10, 5201, n)
            Assert.True(l.Leer())
            ComoLaBase(l, 10, 5201, n, "codsii fecdoc fecven rutcte glosa total codloc tipref1 docref1 fecref1 pordescuento loging numleg gloser")
            ' loging comes from the global login_id set at the start of the test.
            Assert.Equal({"cambiada " & n, CStr(200 + n), "4", "77", "grabador"}, {l.glosa, l.total, l.codloc, l.docref1, l.loging})
            Assert.Equal(1.5D, Col("pordescuento", 10, 5201, n))
            Assert.Equal(#5/6/2026 11:12:13 AM#, l.fecdoc)
            ' Both fecing and fecmod must carry today's date after the insert and the update.
            Assert.Equal(Today, CDate(Col("fecing", 10, 5201, n)).Date)
            Assert.Equal(Today, CDate(Col("fecmod", 10, 5201, n)).Date)
        Next

        ' Document 1 already exists, so inserting it again must fail, leave the error number in
        ' number_ex and keep the stored glosa. Because Dispose requires cuadros to be empty, this
        ' failure must not open a box either.
        Dim usado = Nueva(10, 5201, 1)
        usado.Operatoria = "="
        usado.glosa = "repetida"
        Assert.False(usado.Grabar(0, True, False))
        Assert.Equal(2627, number_ex)
        Assert.Equal("cambiada 1", Col("glosa", 10, 5201, 1))

        For n = 1 To ops.Length
            Dim b = Enc(10, 5201, n)
            Assert.True(b.Leer())
            b.Operatoria = ops(n - 1)
            ' Borrar must remove the header and every one of its lines in vendetalle.
            Assert.True(b.Borrar())
            Assert.False(b.Existe())
            Assert.Equal(0L, Sql("SELECT count(*) FROM vendetalle WHERE coddoc = 5201 AND numinv = @p0", n))
        Next
        ' Deleting a document that does not exist returns False.
        Assert.False(Enc(10, 5201, 9).Borrar())

        ' A vale uses grudoc 30 and codsii 0. Borrar_Vale must remove its header and lines, just
        ' as Borrar does.
        Doc(30, 5202, 1, "codsii", 0, "codloc", 2, "codbod", 3)
        Linea(30, 5202, 1, 1, "vale")
        Dim v = Enc(30, 5202, 1)
        Assert.True(v.Leer())
        Assert.True(v.Borrar_Vale())
        Assert.False(v.Existe())
        Assert.Equal(0L, Sql("SELECT count(*) FROM vendetalle WHERE coddoc = 5202"))

        Doc(10, 5203, 1, "codsii", 33, "flgimp", "N")
        Doc(10, 5203, 2, "codsii", 33, "flgimp", "N")
        Dim u = Enc(10, 5203, 1)
        u.codsii = 33
        ' The apostrophe in the URL must reach the database intact. GrabaURL also sets flgimp to
        ' "S" and must touch only numinv 1, leaving document 2's url null.
        Assert.True(u.GrabaURL("http://dte/o'brien"))
        Assert.Equal("http://dte/o'brien|S", Fila("url, flgimp", 10, 5203, 1))
        Assert.True(IsDBNull(Col("url", 10, 5203, 2)))

        login_id = "referente"
        Dim r = Enc(10, 5203, 2)
        Assert.True(r.Leer())
        r.tipref1 = 52
        r.docref1 = 9001
        ' ActualizaReferencias writes the first reference pair and stamps logmod with the current
        ' login_id.
        Assert.True(r.ActualizaReferencias())
        Assert.Equal("52|9001|referente", Fila("tipref1, docref1, logmod", 10, 5203, 2))
    End Sub

    <Fact>
    Sub Numeracion_e_impreso()
        ' UltimoDocto with codloc 1 and caja 2 must pick 9, the higher of 7 and 9; 12 has another
        ' caja and 15 another grudoc. UltimoDocto_suc filters by the global codigosuc 4 instead of
        ' caja, so 7 and 12 qualify and 12 wins.
        Doc(10, 5301, 7, "codloc", 1, "caja", 2, "codsuc", 4)
        Doc(10, 5301, 9, "codloc", 1, "caja", 2, "codsuc", 5)
        Doc(10, 5301, 12, "codloc", 1, "caja", 3, "codsuc", 4)
        Doc(20, 5301, 15, "codloc", 1, "caja", 2, "codsuc", 4)
        Dim e = Enc(10, 5301, 0)
        e.codloc = 1
        e.caja = 2
        Assert.True(e.UltimoDocto())
        ' numinv is read back as text.
        Assert.Equal("9", e.numinv)
        codigosuc = 4
        Assert.True(e.UltimoDocto_suc())
        Assert.Equal("12", e.numinv)

        e.numinv = 7
        ' Only numinv 7 is marked; document 9 must still read "N".
        Assert.True(e.MarcaImpreso())
        Assert.Equal("S", Fila("flgimp", 10, 5301, 7))
        Assert.Equal("N", Fila("flgimp", 10, 5301, 9))
        Assert.True(e.DesMarcaImpreso())
        Assert.Equal("N", Col("flgimp", 10, 5301, 7))
    End Sub

    <Fact>
    Sub Registro_de_boletas()
        Dim e = Nueva(10, 5401, 100)
        e.codsii = 39
        ' The registro covers boletas 100 to 150 in a single row keyed by its first number.
        e.numinvfin = 150
        e.fecdoc = #7/8/2026#
        e.codloc = 2
        e.codcen = 3
        e.neto = 8400
        e.iva = 1596
        e.total = 9996
        Assert.True(e.Grabar_Registro_Boletas())
        Assert.Equal("150|39", Fila("numinvfin, codsii", 10, 5401, 100))

        Dim b = Enc(10, 5401, 120)
        ' Buscar_Boletas with numinv 120 must find the range 100 to 150 that contains it and load
        ' that range's fields. Boleta 151 lies outside the range and returns False.
        Assert.True(b.Buscar_Boletas())
        Assert.Equal({"100", "150", "2", "3", "9996"}, {b.numinv, b.numinvfin, b.codloc, b.codcen, b.total})
        ComoLaBase(b, 10, 5401, 100, "fecdoc neto iva exento")
        Assert.False(Enc(10, 5401, 151).Buscar_Boletas())

        b = Enc(10, 5401, 0)
        b.numinvfin = 130
        ' With numinv 0 and an end of 130, the range is found. With numinv 100, the range's own
        ' start, it is not.
        Assert.True(b.Buscar_BoletaAFinal())
        Assert.Equal({"100", "150"}, {b.numinv, b.numinvfin})
        b = Enc(10, 5401, 100)
        b.numinvfin = 130
        Assert.False(b.Buscar_BoletaAFinal())

        b.numinvfin = 200
        Assert.True(b.ActualizaCorrelativoFinal())
        Assert.Equal(200, Col("numinvfin", 10, 5401, 100))

        Assert.True(b.Leer())
        ' Borrar_Registro_Boletas runs after Leer, and afterwards 120 falls in no range.
        Assert.True(b.Borrar_Registro_Boletas())
        Assert.False(Enc(10, 5401, 120).Buscar_Boletas())
    End Sub

    <Fact>
    Sub Guias_de_despacho_se_consolidan_y_se_liberan()
        Doc(50, 5501, 300, "codsii", 50)
        Doc(50, 5501, 301, "codsii", 50)
        Dim g = Enc(50, 5501, 300)
        ' Only guide 300 moves to estado 5.
        Assert.True(g.MarcaCentralizacion_Guia())
        Assert.Equal("5", Fila("estado", 50, 5501, 300))
        Assert.Equal("0", Fila("estado", 50, 5501, 301))
        ' The first argument lands in doc_con and the second in tip_con.
        Assert.True(g.MarcaCentralizacion2_Guia("400", "5502"))
        Assert.Equal("5502|400", Fila("tip_con, doc_con", 50, 5501, 300))

        Dim f = Enc(10, 5502, 400)
        ' Invoice 5502/400 counts as coming from a guide, which also sets saltarstock to 1. A
        ' codsii 61 document pointing at 5502/401 does not make desde_guia true.
        Assert.True(f.desde_guia())
        Assert.Equal(1, f.saltarstock)
        Doc(10, 5503, 500, "codsii", 61, "tip_con", 5502, "doc_con", 401)
        Assert.False(Enc(10, 5502, 401).desde_guia())

        ' Unlinking resets tip_con and doc_con to 0. Afterwards desde_guia returns False and
        ' saltarstock is 0.
        Assert.True(f.elimina_consolidaguias("400", "5502"))
        Assert.Equal("0|0", Fila("tip_con, doc_con", 50, 5501, 300))
        Assert.False(f.desde_guia())
        Assert.Equal(0, f.saltarstock)

        g = Enc(50, 5501, 301)
        Assert.True(g.MarcaCentralizacion2_Guia("400", "5502"))
        ' devolver_saldos also clears the link on guide 301.
        Assert.True(f.devolver_saldos("400", "5502"))
        Assert.Equal("0|0", Fila("tip_con, doc_con", 50, 5501, 301))
    End Sub

    Private Shared Function Numeros(ByVal t As DataTable) As Integer()
        ' Rows come back in table order, so callers sort them when the order is not fixed.
        Return t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("numinv"))).ToArray
    End Function

    <Fact>
    Sub Listados_filtran_por_cada_argumento()
        ' El documento 1 cumple todos los filtros; cada uno de los demás difiere del 1 en una sola columna.
        Dim cols = {"rutcte", "flgimp", "codloc", "estado", "caja", "codpag", "loging", "codven", "cajero", "codcen"}
        Dim uno = {5601001, "S", 1, 1, 1, 1, "vende", 1, 1, 1}
        Dim otro = {5601002, "N", 2, 2, 2, 2, "otro", 2, 2, 2}
        ' Document n, for n from 2 to 11, takes the other value at column index n - 2; for
        ' example, document 3 differs only in flgimp "N". For document 1 the index is -1, so no
        ' column differs.
        For n = 1 To cols.Length + 1
            Dim cv As New List(Of Object) From {"fecdoc", #8/10/2026 3:00:00 PM#}
            For k = 0 To cols.Length - 1
                cv.AddRange({cols(k), If(k = n - 2, otro(k), uno(k))})
            Next
            Doc(10, 5601, n, cv.ToArray)
        Next
        ' These documents fall outside the day or belong to another grudoc, so they exercise the
        ' date and group filters.
        Doc(10, 5601, 20, "fecdoc", #8/9/2026#)
        Doc(10, 5601, 21, "fecdoc", #8/11/2026#)
        Doc(20, 5601, 22, "fecdoc", #8/10/2026#)
        Dim e = Enc(10, 5601, 0)
        ' An empty value leaves a filter off, and FlgImp "*" takes both printed and unprinted
        ' documents.
        Dim f As New Dictionary(Of String, String) From {{"GruDoc", "10"}, {"CodDoc", "5601"}, {"FecIni", ""}, {"FecFin", ""},
            {"Rut", ""}, {"FlgImp", "*"}, {"codloc", ""}, {"contab", ""}, {"puntoventa", ""}, {"codpag", ""}, {"vendedor", ""}, {"cajero", ""}}
        Dim todos = Enumerable.Range(1, 11).Concat({20, 21}).ToArray
        ' Without dates, every grudoc 10 document of code 5601 comes back: 1 to 11 plus 20 and 21,
        ' but not 22. Both lists are compared in descending order.
        Assert.Equal(todos.Reverse, Numeros(e.Lista_DocumentoS(f).Tables("TablaConsultada")).OrderByDescending(Function(x) x))
        Assert.Equal(todos.Count, e.Listado_reader(f).Rows.Count)

        ' Dates are day/month/year. With the same start and end day, documents stamped 3 PM that
        ' day still count, so the end bound covers the whole day.
        f("FecIni") = "10/08/2026"
        f("FecFin") = "10/08/2026"
        Assert.Equal(11, Numeros(e.Lista_DocumentoS(f).Tables(0)).Length)
        Assert.Equal(11, e.Listado_reader(f).Rows.Count)
        ' The keys follow the order of cols, so each filter takes document 1's value in the
        ' matching column, and only document 1 passes all of them.
        Dim claves = {"Rut", "FlgImp", "codloc", "contab", "puntoventa", "codpag", "login", "vendedor", "cajero", "unineg"}
        For k = 0 To claves.Length - 1
            f(claves(k)) = uno(k)
        Next
        Assert.Equal({1}, Numeros(e.Lista_DocumentoS(f).Tables(0)))
        ' With every other filter still at document 1's values, FlgImp "N" selects document 3, the
        ' one that differs only in flgimp.
        f("FlgImp") = "N"
        Assert.Equal({3}, Numeros(e.Listado_reader(f)))

        ' Guide 1 matches every filter in the second dictionary. Guides 2 to 6 each differ in one
        ' column: estado, codloc, motivo, rutcte, and a September date.
        Doc(50, 5602, 1, "fecdoc", #8/10/2026#, "rutcte", 5602001, "estado", 5, "codloc", 1, "motivo", 5)
        Doc(50, 5602, 2, "fecdoc", #8/10/2026#, "rutcte", 5602001, "estado", 0, "codloc", 1, "motivo", 5)
        Doc(50, 5602, 3, "fecdoc", #8/10/2026#, "rutcte", 5602001, "estado", 5, "codloc", 2, "motivo", 5)
        Doc(50, 5602, 4, "fecdoc", #8/10/2026#, "rutcte", 5602001, "estado", 5, "codloc", 1, "motivo", 1)
        Doc(50, 5602, 5, "fecdoc", #8/10/2026#, "rutcte", 5602002, "estado", 5, "codloc", 1, "motivo", 5)
        Doc(50, 5602, 6, "fecdoc", #9/10/2026#, "rutcte", 5602001, "estado", 5, "codloc", 1, "motivo", 5)
        Dim gu As New Dictionary(Of String, String) From {{"GruDoc", "50"}, {"CodDoc", "5602"}, {"FecIni", ""}, {"FecFin", ""},
            {"Rut", ""}, {"Filtro", ""}, {"codloc", ""}, {"solotraslado", ""}}
        ' With all filters empty, all six guides come back.
        Assert.Equal(6, Numeros(e.Lista_Guias(gu).Tables(0)).Length)
        gu = New Dictionary(Of String, String) From {{"GruDoc", "50"}, {"CodDoc", "5602"}, {"FecIni", "01/08/2026"}, {"FecFin", "31/08/2026"},
            {"Rut", "5602001"}, {"Filtro", "5"}, {"codloc", "1"}, {"solotraslado", "5"}}
        Assert.Equal({1}, Numeros(e.Lista_Guias(gu).Tables(0)))

        Doc(10, 5603, 1, "tipref1", 33, "docref1", 56031)
        Doc(10, 5603, 2, "tipref4", 33, "docref4", 56031)
        Doc(10, 5603, 3, "tipref2", 34, "docref2", 56031)
        Doc(10, 5603, 4, "tipref5", 33, "docref5", 56032)
        ' A reference matches in any of the five tipref/docref slots (here slots 1 and 4), but not
        ' with another type (34) or another number (56032).
        Assert.Equal({1, 2}, Numeros(e.ReferenciasDocumento(33, 56031)).OrderBy(Function(x) x))

        Sql("INSERT INTO pvtpagos VALUES (2, 'pago a', @p0), (2, 'pago c', @p0), (2, 'pago z', @p1), (1, 'pago y', @p0)",
            #12/30/2099 10:00:00 AM#, #12/29/2099 10:00:00 AM#)
        Dim ult = e.UltimaOperacion(33, 1)
        ' The test expects "pago c" and then "pago z" as the first two rows of UltimaOperacion(33,
        ' 1).
        Assert.Equal({"pago c", "pago z"}, {ult.Rows(0)(0), ult.Rows(1)(0)})
    End Sub

    <Fact>
    Sub Exportar_e_importar_un_rango()
        ' A unique temporary folder is created for each run and registered as the path of unit
        ' "x7", which the export and import calls receive.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "addon-intercambio-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ' chmod 777 opens the folder to every user, and WaitForExit lets the permission change
        ' finish before any file is written there.
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("chmod", "777 " & dir) With {.UseShellExecute = False}).WaitForExit()
        Sql("INSERT INTO venunidades VALUES (@p0, @p1)", "x7", dir)
        For n = 57011 To 57013
            ' Documents 57011 to 57013 are dated 1, 2 and 3 July 2031 at noon, and each gets two
            ' lines.
            Doc(10, 5701, n, "codsii", 33, "fecdoc", New Date(2031, 7, n - 57010, 12, 0, 0), "glosa", "exportada " & n, "total", n)
            Linea(10, 5701, n, 1, "uno " & n)
            Linea(10, 5701, n, 2, "dos " & n)
        Next
        Dim e = Enc(10, 5701, 0)
        ' Ticks make the file name unique for each run, and the apostrophe checks that a quote in
        ' the name survives export and import.
        Dim hora = "x'" & Now.Ticks
        ' Headers are chosen by date (1 to 2 July, two rows) and lines by document number (57011
        ' to 57012, four rows). Each call must leave exactly one message in mensajes_exp.
        Assert.True(e.Exportar_DocumentosE(hora, "01/07/2031", "02/07/2031", "0", "x7"))
        Assert.StartsWith("2 registros", Assert.Single(mensajes_exp))
        Assert.True(e.Exportar_DocumentosD(hora, "57011", "57012", "1", "x7"))
        Assert.StartsWith("4 registros", Assert.Single(mensajes_exp))
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "E" & hora & ".csv")))

        ' Everything of 57011 and 57012 is deleted, while 57013 loses its lines and gets a local
        ' glosa. This shows that the import restores only what the files hold.
        Sql("DELETE FROM vendetalle WHERE coddoc = 5701; DELETE FROM venencabezado WHERE coddoc = 5701 AND numinv < 57013")
        Sql("UPDATE venencabezado SET glosa = 'local' WHERE coddoc = 5701")
        Assert.True(e.Importar_Documentos("E" & hora & ".csv", 0, "x7"))
        Assert.StartsWith("2 registros", Assert.Single(mensajes_exp))
        Assert.True(e.Importar_Documentos("D" & hora & ".csv", 1, "x7"))
        Assert.StartsWith("4 registros", Assert.Single(mensajes_exp))
        For n = 57011 To 57012
            Dim l = Enc(10, 5701, n)
            Assert.True(l.Leer())
            Assert.Equal({"exportada " & n, CStr(n), "33"}, {l.glosa, l.total, l.codsii})
            Assert.Equal(New Date(2031, 7, n - 57010, 12, 0, 0), l.fecdoc)
            Assert.Equal("dos " & n, Sql("SELECT descripcion FROM vendetalle WHERE coddoc = 5701 AND numinv = @p0 AND linea = 2", n))
        Next
        ' Document 57013 was outside both exported ranges, so the import leaves it as changed
        ' locally.
        Assert.Equal("local", Col("glosa", 10, 5701, 57013))
        Assert.Equal(0L, Sql("SELECT count(*) FROM vendetalle WHERE numinv = 57013"))
        ' The folder is removed only when every assertion above has passed.
        IO.Directory.Delete(dir, True)
    End Sub

    <Fact>
    Sub Ds_Plantilla_reune_documento_lineas_cliente_y_ultimo_certificado()
        ' The company row for the configured rutempresa is replaced before the template is built.
        Sql("DELETE FROM registro WHERE rut = @p0 INSERT INTO registro (rut, dv, razonsocial) VALUES (@p0, '5', 'Empresa de Calidad')", CInt(rutempresa))
        Sql("INSERT INTO conctacte (rutcte, nomcte) VALUES (5801001, 'Cliente Plantilla')")
        Doc(10, 5801, 1, "codsii", 33, "rutcte", 5801001, "total", 5801)
        Doc(10, 5801, 2, "codsii", 33, "rutcte", 5801001, "total", 5802)
        ' Lines are inserted out of order, and the Detalle table must list them by linea, with no
        ' line from document 2.
        Linea(10, 5801, 1, 2, "segunda")
        Linea(10, 5801, 1, 1, "primera")
        Linea(10, 5801, 2, 1, "otra")
        ' The correlativos start above any existing ones, so the test's quality records do not
        ' collide with stored data.
        Dim c = CInt(Sql("SELECT coalesce(max(correlativo), 0) FROM addcalidadenc")) + 1
        For k = c To c + 1
            Sql("INSERT INTO addcalidadenc (correlativo, codsii, numdoc, protocolo) VALUES (@p0, 33, 1, 'P' + @p1)", k, CStr(k))
            Sql("INSERT INTO addcalidaddetalle VALUES (@p0, 1, 'pH', '7', @p1), (@p0, 2, 'Brix', '12', @p1)", k, CStr(k))
            Sql("INSERT INTO addcalidadprotocolo VALUES (@p0, 1, @p1)", k, "protocolo " & k)
        Next
        Dim e = Enc(10, 5801, 1)
        e.codsii = 33
        ' There are two certificates for codsii 33 and document 1, and only the later one, c + 1,
        ' must reach the quality tables.
        Dim ds = e.Ds_Plantilla(1, c)
        ' The DataSet must hold seven tables with exactly these names, in this order.
        Assert.Equal({"Datos Empresa", "Encabezado", "Detalle", "Datos Cliente", "Encabezado Calidad", "Detalle Calidad", "Protocolo"},
                     ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal("Empresa de Calidad", Assert.Single(ds.Tables("Datos Empresa").Rows)("razonsocial"))
        Assert.Equal(5801L, Assert.Single(ds.Tables("Encabezado").Rows)("total"))
        Assert.Equal({"primera", "segunda"}, ds.Tables("Detalle").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("descripcion"))))
        Assert.Equal("Cliente Plantilla", Assert.Single(ds.Tables("Datos Cliente").Rows)("nomcte"))
        Assert.Equal("P" & (c + 1), Assert.Single(ds.Tables("Encabezado Calidad").Rows)("protocolo"))
        Assert.Equal({CStr(c + 1), CStr(c + 1)}, ds.Tables("Detalle Calidad").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("resultado"))))
        Assert.Equal("protocolo " & (c + 1), Assert.Single(ds.Tables("Protocolo").Rows)("texto"))
    End Sub
End Class
