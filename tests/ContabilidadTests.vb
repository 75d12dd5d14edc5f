''' <summary>Parámetros contables (ClsParametrosCon) y plan de cuentas (ClsPlandeCuentas) contra la base del add-on.</summary>
Public Class ContabilidadTests
    Implements IDisposable

    ' Un error de SQL abre un cuadro (BD.Log): se cierra y se anota, y la prueba falla al terminar.
    Private ReadOnly cuadros As New List(Of String)
    ''' <summary>
    ''' The watcher closes any modal box opened during the test and records its title in cuadros.
    ''' </summary>
    Private ReadOnly vigia As Timer

    Sub New()
        Preparar()
        vigia = Comun.Vigia(cuadros)
    End Sub

    ''' <summary>El error esperado abrió un solo cuadro, que se olvida.</summary>
    Private Sub UnCuadro()
        ' This fails unless exactly one box was recorded, then clears the list so that Dispose's
        ' check covers only later boxes.
        Assert.Single(cuadros)
        cuadros.Clear()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        vigia.Dispose()
        ' Any box not cleared by UnCuadro fails the test here.
        Assert.Empty(cuadros)
    End Sub

    ''' <summary>
    ''' These are text properties of ClsParametrosCon, set and read by name through CallByName. Each
    ''' value carries an apostrophe to check quoting on write and read.
    ''' </summary>
    Private Shared ReadOnly Textos As String() = {"Afedefcompra", "Exedefcompra", "Ivadefcompra", "Adidefcompra", "Espdefcompra",
        "Retdefcompra", "Recdefcompra", "TotDefcompra", "Afedefventa", "Exedefventa", "Ivadefventa", "Adidefventa", "Espdefventa",
        "Retdefventa", "Recdefventa", "TotDefventa", "cyvconiva", "ctacentralizacion", "cred_proporcional", "sinderechocreditocheck",
        "cyvCentporDocumento", "honctabruto", "honctaretencion", "honctaliquido"}

    <Fact>
    Sub Parametros_Grabar_inserta_sin_fila_y_luego_actualiza_esa_fila()
        ' The table starts empty, so Leer returns False and the first Grabar inserts.
        Sql("DELETE FROM conParametros")
        Dim p As New ClsParametrosCon(StrCon)
        Assert.False(p.Leer())
        p.Largo_cla = 1 : p.Largo_sub = 2 : p.Largo_cta = 3 : p.Largo_cla_IFRS = 4 : p.Largo_sub_IFRS = 5 : p.Largo_cta_IFRS = 6
        p.Foliacion = 1 : p.Periodo = 2091 : p.Mes = 7 : p.FechaFija = 1 : p.Fecha = #3/25/2091#
        For Each n In Textos
            CallByName(p, n, CallType.Let, n & "'w")
        Next
        ' A count of one after the first Grabar shows that a single row was inserted.
        Assert.True(p.Grabar())
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM conParametros")))
        Dim r As New ClsParametrosCon(StrCon)
        Assert.True(r.Leer())
        For Each n In Textos
            Assert.Equal(n & "'w", CallByName(r, n, CallType.Get))
            CallByName(p, n, CallType.Let, n & "'x")
        Next
        p.Mes = 8
        ' Leer_Periodo for a year with no period returns False. The next Grabar must still update
        ' the existing row, as the count of one shows, rather than insert a second one.
        p.agno = "2099"
        Assert.False(p.Leer_Periodo())
        Assert.True(p.Grabar())
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM conParametros")))

        Dim q As New ClsParametrosCon(StrCon)
        Assert.True(q.Leer())
        ' Periodo stays 2091, while Mes becomes 8 from the second save.
        Assert.Equal({1, 2, 3, 4, 5, 6, 1, 2091, 8, 1}, {q.Largo_cla, q.Largo_sub, q.Largo_cta, q.Largo_cla_IFRS, q.Largo_sub_IFRS,
                                                      q.Largo_cta_IFRS, q.Foliacion, q.Periodo, q.Mes, q.FechaFija})
        Assert.Equal(#3/25/2091#, q.Fecha)
        For Each n In Textos
            Assert.Equal(n & "'x", CallByName(q, n, CallType.Get))
        Next
        ' The table is left empty for other tests.
        Sql("DELETE FROM conParametros")
    End Sub

    <Fact>
    Sub Parametros_Grabar_Periodo_inserta_el_año_y_luego_actualiza_sus_meses()
        Dim p As New ClsParametrosCon(StrCon) With {.agno = "2091"}
        Assert.False(p.Leer_Periodo())
        p.mes03 = True : p.mes12 = True
        ' A new year inserts a row with unset months as 0, loging and logmod "admin", and fecing
        ' today.
        Assert.True(p.Grabar_Periodo())
        Assert.Equal("0,1,1,admin,admin," & Today.ToString("yyyy-MM-dd"),
                     Sql("SELECT concat_ws(',', mes01, mes03, mes12, loging, logmod, fecing) FROM ConPeriodos WHERE año = 2091"))

        Dim q As New ClsParametrosCon(StrCon) With {.agno = "2091"}
        Assert.True(q.Leer_Periodo())
        Assert.Equal({False, True, True}, {q.mes01, q.mes03, q.mes12})
        q.mes03 = False : q.mes01 = True
        Assert.True(q.Grabar_Periodo())
        ' Because Leer_Periodo found the year, Grabar_Periodo updates the same row, so there is
        ' still one row for 2091.
        Assert.Equal("1,1,0,1", Sql("SELECT concat_ws(',', COUNT(*), MAX(mes01), MAX(mes03), MAX(mes12)) FROM ConPeriodos WHERE año = 2091"))
        q.agno = "2092"
        ' A failed Leer_Periodo clears month flags that were set before, so 2092 is saved with
        ' every month off.
        Assert.False(q.Leer_Periodo())
        Assert.Equal({False, False}, {q.mes01, q.mes12})
        Assert.True(q.Grabar_Periodo())
        Assert.Equal("0,0", Sql("SELECT concat_ws(',', mes01, mes12) FROM ConPeriodos WHERE año = 2092"))

        Dim n As New ClsParametrosCon(StrCon) With {.agno = "2091"}
        ' Without a prior Leer_Periodo, Grabar_Periodo tries to insert 2091 again and must fail,
        ' opening one box.
        Assert.False(n.Grabar_Periodo())
        UnCuadro()
    End Sub

    <Fact>
    Sub Parametros_Fecha_Server_da_la_fecha_del_servidor()
        ' The result is compared with the database's current_date, not the client clock.
        Assert.Equal(CDate(Sql("SELECT current_date")), New ClsParametrosCon(StrCon).Fecha_Server())
    End Sub

    Private Shared Function Cuenta(periodo As Integer, cta As String) As ClsPlandeCuentas
        Return New ClsPlandeCuentas(StrCon) With {.Periodo = periodo, .Cuenta = cta}
    End Function

    Private Shared Sub Fila(tabla As String, periodo As Integer, cuenta As String, Optional nat As Integer = 0, Optional cla As Integer = 0,
                            Optional subc As Integer = 0, Optional ifrs As String = Nothing)
        ' A missing ifrs is stored as null; tabla is pasted into the SQL text.
        Sql("INSERT INTO " & tabla & " (periodo, cuenta, naturaleza, clase, subclase, ifrs) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
            periodo, cuenta, nat, cla, subc, If(ifrs, DBNull.Value))
    End Sub

    Private Shared Function Hay(tabla As String, periodo As Integer, cuenta As String) As Boolean
        ' This is True only when exactly one row matches.
        Return CInt(Sql("SELECT COUNT(*) FROM " & tabla & " WHERE periodo = @p0 AND cuenta = @p1", periodo, cuenta)) = 1
    End Function

    <Fact>
    Sub Plan_Grabar_inserta_y_despues_de_Leer_actualiza_la_cuenta()
        Dim c = Cuenta(2091, "1101001")
        Assert.False(c.Leer())
        With c
            .Descripcion = "Caja" : .MarcaCtacte = 1 : .MarcaDocumento = 2 : .MarcaItem = 3 : .MarcaMoneda = 4 : .MarcaNegocio = 5
            .marcaFlujo = 6 : .TipoAnalisis = 7 : .Ifrs = "I-1" : .ClasForm1847 = "F1847" : .CodForm22 = "F22" : .Naturaleza = 1
            .Clase = 1 : .Subclase = 1 : .Imputacion = 1 : .Loging = "ana" : .Logmod = "ana"
        End With
        ' The insert stamps loging, logmod and fecing.
        Assert.True(c.Grabar())
        Assert.Equal("ana,ana", Sql("SELECT loging || ',' || logmod FROM conPlanCuentas WHERE cuenta = '1101001' AND fecing IS NOT NULL"))

        Dim l = Cuenta(2091, "1101001")
        Assert.True(l.Leer())
        Assert.Equal({"Caja", "I-1", "F1847", "F22"}, {l.Descripcion, l.Ifrs, l.ClasForm1847, l.CodForm22})
        ' marcaFlujo is left out here and checked in the database after the update.
        Assert.Equal({1, 2, 3, 4, 5, 7, 1, 1, 1, 1}, {l.MarcaCtacte, l.MarcaDocumento, l.MarcaItem, l.MarcaMoneda, l.MarcaNegocio,
                                                   l.TipoAnalisis, CInt(l.Naturaleza), CInt(l.Clase), CInt(l.Subclase), CInt(l.Imputacion)})
        ' Setting Subclase to Nothing stores 0. The update keeps loging "ana" and takes logmod
        ' "bea".
        l.Descripcion = "Caja d'Or" : l.Subclase = Nothing : l.Logmod = "bea"
        Assert.True(l.Grabar())
        Assert.Equal("1,Caja d'Or,6,0,ana,bea", Sql("SELECT concat_ws(',', COUNT(*), MAX(descripcion), MAX(marcaflujo), MAX(subclase), MAX(loging), MAX(logmod)) " &
                                                  "FROM conPlanCuentas WHERE cuenta = '1101001' AND fecing IS NOT NULL"))
        ' A fresh object for an existing account, saved without Leer, must fail and open one box.
        Assert.False(Cuenta(2091, "1101001").Grabar())
        UnCuadro()
    End Sub

    <Fact>
    Sub Plan_Borrar_quita_la_cuenta_del_periodo_de_la_tabla_del_tipo()
        For Each t In {"conPlanCuentas", "conPlanIFRS"}
            Fila(t, 2091, "B1") : Fila(t, 2092, "B1")
        Next
        ' Type 1 deletes from conPlanCuentas and type 2 from conPlanIFRS, each only in the
        ' object's period.
        Assert.True(Cuenta(2091, "B1").Borrar(1))
        Assert.Equal({False, True, True}, {Hay("conPlanCuentas", 2091, "B1"), Hay("conPlanCuentas", 2092, "B1"), Hay("conPlanIFRS", 2091, "B1")})
        Assert.True(Cuenta(2092, "B1").Borrar(2))
        Assert.Equal({True, False, True}, {Hay("conPlanIFRS", 2091, "B1"), Hay("conPlanIFRS", 2092, "B1"), Hay("conPlanCuentas", 2092, "B1")})
    End Sub

    <Fact>
    Sub Plan_IFRS_Grabar_inserta_y_actualiza_y_Borrar_IFRS_quita_todos_los_periodos()
        Fila("conPlanIFRS", 2092, "I9")
        Dim c = Cuenta(2091, "I9")
        Assert.False(c.Leer_IFRS())
        c.Descripcion = "Activo" : c.Naturaleza = 1 : c.Loging = "ana" : c.Logmod = "ana"
        ' Grabar_IFRS writes to conPlanIFRS only; no conPlanCuentas row appears for I9.
        Assert.True(c.Grabar_IFRS())
        Dim l = Cuenta(2091, "I9")
        Assert.True(l.Leer_IFRS())
        l.Descripcion = "Activo IFRS" : l.Logmod = "bea"
        Assert.True(l.Grabar_IFRS())
        Assert.Equal("1,Activo IFRS,ana,bea", Sql("SELECT concat_ws(',', COUNT(*), MAX(descripcion), MAX(loging), MAX(logmod)) FROM conPlanIFRS WHERE periodo = 2091 AND cuenta = 'I9'"))
        Assert.False(Cuenta(2091, "I9").Grabar_IFRS())
        UnCuadro()
        Assert.False(Hay("conPlanCuentas", 2091, "I9"))
        ' Borrar_IFRS removes the account in every period, including the 2092 row inserted
        ' directly.
        Assert.True(l.Borrar_IFRS())
        Assert.False(Hay("conPlanIFRS", 2091, "I9") Or Hay("conPlanIFRS", 2092, "I9"))
    End Sub

    <Fact>
    Sub Plan_Eliminar_quita_la_naturaleza_clase_o_subclase_en_todos_los_periodos()
        For Each t In {"conPlanCuentas", "conPlanIFRS"}
            ' The rows are E1 97/1/1 in 2091, E2 97/1/2 in 2092, E3 97/2/1 and E4 98/1/1. Each
            ' Eliminar call removes one more row, regardless of period.
            Fila(t, 2091, "E1", 97, 1, 1) : Fila(t, 2092, "E2", 97, 1, 2) : Fila(t, 2091, "E3", 97, 2, 1) : Fila(t, 2091, "E4", 98, 1, 1)
        Next
        Dim c As New ClsPlandeCuentas(StrCon) With {.Naturaleza = 97, .Clase = 1, .Subclase = 1}
        Dim quedan = Function(t As String) CStr(Sql("SELECT string_agg(cuenta, ',' ORDER BY cuenta) FROM " & t & " WHERE cuenta LIKE 'E_'"))
        For Each tipo In {1, 2}
            ' Index 0 is padding, so tipo indexes the table name directly.
            Dim t = {"", "conPlanCuentas", "conPlanIFRS"}(tipo)
            Assert.Equal("E1,E2,E3,E4", quedan(t))
            ' Eliminar_Subclase removes only 97/1/1 (E1), Eliminar_Clase then removes 97/1 (E2),
            ' and Eliminar_Naturaleza removes 97 (E3). E4, with naturaleza 98, stays.
            Assert.True(c.Eliminar_Subclase(tipo))
            Assert.Equal("E2,E3,E4", quedan(t))
            Assert.True(c.Eliminar_Clase(tipo))
            Assert.Equal("E3,E4", quedan(t))
            Assert.True(c.Eliminar_Naturaleza(tipo))
            Assert.Equal("E4", quedan(t))
        Next
    End Sub

    <Fact>
    Sub Plan_Uso_busca_comprobantes_del_año_o_cuentas_que_apuntan_a_la_IFRS()
        Sql("INSERT INTO conComprobantes (numero, cuenta, fecha) VALUES (1, 'U1', '2091-12-31')")
        Fila("conPlanCuentas", 2091, "U2", ifrs:="UI")
        ' Uso(1) looks for a voucher with the account dated in the period's year, so period 2092
        ' gives False. Uso(2) looks for a conPlanCuentas account of that period whose ifrs column
        ' points to the given account.
        Assert.Equal({True, False, False}, {Cuenta(2091, "U1").Uso(1), Cuenta(2092, "U1").Uso(1), Cuenta(2091, "U2").Uso(1)})
        Assert.Equal({True, False, False}, {Cuenta(2091, "UI").Uso(2), Cuenta(2092, "UI").Uso(2), Cuenta(2091, "U1").Uso(2)})
    End Sub

    <Fact>
    Sub Plan_Existen_mira_el_periodo_de_la_cuenta_o_toda_la_tabla()
        Fila("conPlanCuentas", 2093, "X1")
        Fila("conPlanIFRS", 2094, "X2")
        ' With a first argument of 1, Existen checks only the object's period in the table of the
        ' given type: 2093 has a conPlanCuentas row and 2094 an IFRS row.
        Assert.Equal({True, False, False, True}, {Cuenta(2093, "").Existen(1, 1), Cuenta(2093, "").Existen(1, 2),
                                                  Cuenta(2094, "").Existen(1, 1), Cuenta(2094, "").Existen(1, 2)})
        ' With 0, the whole table counts, so 2095, which has no rows, still returns True.
        Assert.Equal({True, True}, {Cuenta(2095, "").Existen(0, 1), Cuenta(2095, "").Existen(0, 2)})
    End Sub
End Class
