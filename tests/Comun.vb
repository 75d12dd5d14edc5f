''' <summary>
''' Ayudas de las pruebas: la configuración del programa (config.ini junto al ejecutable) y el usuario que
''' contesta los cuadros de mensaje y maneja las pantallas.
''' </summary>
Module Comun
    ''' <summary>Deja las variables globales como las deja el arranque (Inicio.Cargar_Configuracion).</summary>
    Sub Preparar()
        Assert.True(Cargar_Configuracion(), "sin conexión: " & mensaje_error)
        msg_error_bd = False
    End Sub

    ''' <summary>Ejecuta una sentencia con parámetros (@p0, @p1, ...) y devuelve el primer valor.</summary>
    Function Sql(ByVal sentencia As String, ByVal ParamArray valores() As Object) As Object
        Using con As New SqlConnection(StrCon)
            Dim cmd As New SqlCommand(sentencia, con)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Contesta, como lo haría el usuario, el próximo cuadro cuyo título es titulo, pulsando el botón que da
    ''' resultado (Mono los reconoce por su texto: Yes, No, Cancel, OK). El temporizador corre en el bucle del
    ''' cuadro modal del mismo hilo; se devuelve para pararlo si el cuadro no llega.
    ''' </summary>
    Function Responder(ByVal titulo As String, ByVal resultado As DialogResult, Optional ByVal vistos As List(Of String) = Nothing) As Timer
        Dim t As New Timer With {.Interval = 150}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If f.Text = titulo AndAlso f.Modal Then
                                       Dim b = Botones(f).FirstOrDefault(Function(x) x.Text.Replace("&", "") = resultado.ToString)
                                       If b Is Nothing Then Continue For
                                       t.Stop()
                                       If vistos IsNot Nothing Then vistos.Add(f.Text)
                                       b.PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Cierra cada cuadro modal que se abra (un error de SQL abre uno en BD.Log) y anota su título en cuadros.</summary>
    Function Vigia(ByVal cuadros As List(Of String)) As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                   cuadros.Add(f.Text)
                                   f.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Function Botones(ByVal c As Control) As IEnumerable(Of Button)
        Return c.Controls.OfType(Of Button).Concat(c.Controls.Cast(Of Control).SelectMany(Function(h) Botones(h)))
    End Function

    ''' <summary>Ejecuta accion sobre el formulario ya mostrado (dentro de su bucle modal) y luego cierra si sigue abierto.</summary>
    Sub Mostrar(ByVal frm As Form, ByVal accion As Action)
        AddHandler frm.Shown, Sub()
                                  Application.DoEvents()
                                  accion()
                              End Sub
        frm.ShowDialog()
    End Sub
End Module
