' Stand-in for SQL Server: one TDS 7.4 session (the subset SqlClient uses), each batch run on PostgreSQL.
Public Class Sesion
    Private Shared ultimo As Integer = 50
    Private Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Private ReadOnly tcp As TcpClient, red As NetworkStream, spid As Integer
    Private tam As Integer = 4096, siguiente As Integer = 4096
    Private pg As NpgsqlConnection, esquema As String
    Private o As MemoryStream, w As BinaryWriter

    Public Sub New(c As TcpClient)
        tcp = c
        red = c.GetStream()
        spid = Interlocked.Increment(ultimo)
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo, estado As Integer
                Dim d = Leer(tipo, estado)
                o = New MemoryStream()
                w = New BinaryWriter(o)
                Dim seguir = True
                Select Case tipo
                    Case &H12 : PreLogin()
                    Case &H10 : seguir = Login(d)
                    Case 1, 3
                        If (estado And &H18) <> 0 Then Reiniciar()
                        Dim p = BitConverter.ToInt32(d, 0)
                        If tipo = 1 Then Lote(Encoding.Unicode.GetString(d, p, d.Length - p), Nothing, False) Else Rpc(d, p)
                    ' Unlike SQL Server, a running batch cannot be cancelled here. Each batch runs
                    ' to the end before the next packet is read, so an attention only gets its
                    ' acknowledging DONE.
                    Case 6 : Done(&HFD, &H20, 0, 0)
                    Case Else : Throw New InvalidDataException("packet type " & tipo)
                End Select
                Enviar()
                tam = siguiente
                If Not seguir OrElse pg IsNot Nothing AndAlso pg.State <> Data.ConnectionState.Open Then Exit Do
            Loop
        Catch ex As EndOfStreamException
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("session " & spid & ": " & ex.Message)
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            tcp.Close()
        End Try
    End Sub

    Private Function Leer(ByRef tipo As Integer, ByRef estado As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte, primero = True
        Do
            red.ReadExactly(h, 0, 8)
            If primero Then tipo = h(0) : estado = h(1) : primero = False
            Dim b((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
            red.ReadExactly(b, 0, b.Length)
            ms.Write(b, 0, b.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Sub Enviar()
        Dim b = o.ToArray(), pos = 0, id = 1, fin = False
        Do
            Dim n = Math.Min(tam - 8, b.Length - pos)
            fin = pos + n >= b.Length
            Dim h As Byte() = {4, If(fin, 1, 0), (n + 8) >> 8, (n + 8) And 255, (spid >> 8) And 255, spid And 255, id And 255, 0}
            red.Write(h, 0, 8)
            red.Write(b, pos, n)
            pos += n
            id += 1
        Loop Until fin
    End Sub

    Private Sub BVar(s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub EnvChange(tipo As Integer, nuevo As String, viejo As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + 2 * (nuevo.Length + viejo.Length)))
        w.Write(CByte(tipo))
        BVar(nuevo)
        BVar(viejo)
    End Sub

    Private Sub Done(token As Integer, estado As Integer, cmd As Integer, filas As Long)
        w.Write(CByte(token))
        w.Write(CUShort(estado))
        w.Write(CUShort(cmd))
        w.Write(filas)
    End Sub

    Private Sub Err(num As Integer, clase As Integer, msg As String)
        Dim srv = Environment.MachineName
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + 2 * msg.Length + 1 + 2 * srv.Length + 1 + 4))
        w.Write(num)
        w.Write(CByte(1))
        w.Write(CByte(clase))
        w.Write(CUShort(msg.Length))
        w.Write(Encoding.Unicode.GetBytes(msg))
        BVar(srv)
        BVar("")
        w.Write(1)
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = not supported, INSTOPT, MARS off.
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            16, 0, 3, 232, 0, 0, 2, 0, 0})
    End Sub

    Private Function Login(d As Byte()) As Boolean
        Dim texto = Function(k As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, k), BitConverter.ToUInt16(d, k + 2) * 2)
        Dim usuario = texto(40), catalogo = texto(68)
        Dim pb = BitConverter.ToUInt16(d, 44), clave(BitConverter.ToUInt16(d, 46) * 2 - 1) As Byte
        For i = 0 To clave.Length - 1
            Dim x = d(pb + i) Xor &HA5
            clave(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
        Next
        If catalogo = "" Then catalogo = "master"
        Try
            Dim cs As New NpgsqlConnectionStringBuilder With {.Host = Ajustes("pghost"), .Port = CInt(Ajustes("pgport")), .Pooling = False,
                .Database = Ajustes("pgdatabase"), .Username = usuario, .Password = Encoding.Unicode.GetString(clave)}
            pg = New NpgsqlConnection(cs.ConnectionString)
            pg.Open()
            ' The requested database becomes a lower-cased PostgreSQL schema in the single
            ' database from the settings. Unlike SQL Server, a login naming no database gets
            ' master rather than the login's default database.
            esquema = catalogo.ToLowerInvariant()
            Using c As New NpgsqlCommand("SELECT 1 FROM pg_namespace WHERE nspname = $1", pg)
                c.Parameters.Add(New NpgsqlParameter With {.Value = esquema})
                If c.ExecuteScalar() Is Nothing Then Throw New ErrorSql(4060, "Cannot open database """ & catalogo & """ requested by the login. The login failed.")
            End Using
            Preparar()
        Catch ex As Exception
            Dim pe = TryCast(ex, PostgresException), es = TypeOf ex Is ErrorSql
            Console.Error.WriteLine("login " & usuario & ": " & ex.Message)
            If pe IsNot Nothing AndAlso pe.SqlState.StartsWith("28") Then
                Err(18456, 14, "Login failed for user '" & usuario & "'.")
            Else
                Err(If(es, 4060, If(pe IsNot Nothing AndAlso pe.SqlState = "3D000", 4060, 50000)), If(es, 11, 14), ex.Message)
            End If
            Done(&HFD, 2, 0, 0)
            Return False
        End Try
        EnvChange(1, catalogo, "master")
        w.Write(New Byte() {&HE3, 8, 0, 7, 5})
        w.Write(Colacion)
        w.Write(CByte(0))
        Dim prog = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + 2 * prog.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVar(prog)
        w.Write(New Byte() {16, 0, 3, 232})
        siguiente = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767)
        EnvChange(4, siguiente.ToString(), tam.ToString())
        Done(&HFD, 0, 0, 0)
        Return True
    End Function

    Private Sub Preparar()
        ' Day-first date parsing is fixed for every session, whereas in SQL Server the order
        ' follows the session's language or SET DATEFORMAT.
        Using c As New NpgsqlCommand("SET search_path TO """ & esquema.Replace("""", """""") & """, public; SET DateStyle TO 'ISO, DMY'", pg)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' The pooled connection's reset (RESETCONNECTION status bit) is a fresh PostgreSQL session state.
    Private Sub Reiniciar()
        Using c As New NpgsqlCommand("DISCARD ALL", pg)
            c.ExecuteNonQuery()
        End Using
        Preparar()
        w.Write(New Byte() {&HE3, 3, 0, 18, 0, 0})
    End Sub

    Private Sub Rpc(d As Byte(), p As Integer)
        Dim prm As New Dictionary(Of String, Object), sql As String
        Try
            Dim r As New BinaryReader(New MemoryStream(d))
            r.BaseStream.Position = p
            Dim nl = r.ReadUInt16(), nombre = "", id = 0
            If nl = &HFFFF Then id = r.ReadUInt16() Else nombre = Encoding.Unicode.GetString(r.ReadBytes(nl * 2))
            r.ReadUInt16()
            Dim nombres As New List(Of String), vals As New List(Of Object)
            While r.BaseStream.Position < d.Length
                Dim n = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c).ToLowerInvariant()
                Dim omitido = (r.ReadByte() And 2) <> 0
                Dim v = Valor(r)
                nombres.Add(n)
                vals.Add(If(omitido, Nothing, v))
            End While
            ' Only sp_executesql, by name or by id 10, and procedures called by name are accepted;
            ' any other procedure id fails with 2812 where SQL Server would run it. A named
            ' procedure becomes a PostgreSQL function call with named arguments, and parameters
            ' flagged as default are left out so that the function's own defaults apply.
            If id = 10 OrElse nombre.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                sql = CStr(vals(0))
                For i = 2 To vals.Count - 1
                    prm(nombres(i)) = vals(i)
                Next
            ElseIf id = 0 Then
                Dim args As New List(Of String)
                For i = 0 To vals.Count - 1
                    If vals(i) Is Nothing Then Continue For
                    prm(nombres(i)) = vals(i)
                    args.Add(nombres(i) & " => @" & nombres(i))
                Next
                sql = "SELECT * FROM " & nombre & "(" & String.Join(", ", args) & ")"
            Else
                Throw New ErrorSql(2812, "Could not find stored procedure id " & id & ".")
            End If
        Catch ex As Exception
            Fallo(ex, "RPC")
            Fin(True, 2)
            Return
        End Try
        Lote(sql, prm, True)
    End Sub

    Private Function Valor(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H24, &H6A, &H6C, &H28, &H2A
                Dim es = 0
                If t = &H2A Then es = r.ReadByte() Else If t <> &H28 Then r.ReadByte()
                If t = &H6A OrElse t = &H6C Then r.ReadByte() : es = r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CLng(b(0)), If(n = 2, CLng(BitConverter.ToInt16(b, 0)), If(n = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H24 : Return New Guid(b)
                    Case &H6F
                        If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0)) * 10000)
                    Case &H28 : Return New Date(Dias(b, 0) * TimeSpan.TicksPerDay)
                    Case &H2A
                        Dim f As Long = 0
                        For k = n - 4 To 0 Step -1
                            f = f * 256 + b(k)
                        Next
                        Return New Date(Dias(b, n - 3) * TimeSpan.TicksPerDay + f * CLng(10 ^ (7 - es)))
                    Case Else
                        Dim m = New BigInteger(b.Skip(1).Concat({CByte(0)}).ToArray()).ToString().PadLeft(es + 1, "0"c)
                        If es > 0 Then m = m.Insert(m.Length - es, ".")
                        Return If(b(0) = 0, "-", "") & m
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim max = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5)
                Dim b As Byte() = Nothing
                If max = &HFFFF Then
                    If r.ReadUInt64() <> &HFFFFFFFFFFFFFFFFUL Then
                        Dim ms As New MemoryStream
                        Do
                            Dim n = r.ReadInt32()
                            If n = 0 Then Exit Do
                            ms.Write(r.ReadBytes(n))
                        Loop
                        b = ms.ToArray()
                    End If
                Else
                    Dim n = r.ReadUInt16()
                    If n <> &HFFFF Then b = r.ReadBytes(n)
                End If
                If b Is Nothing Then Return DBNull.Value
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(b)
                If t = &HA7 OrElse t = &HAF Then Return Encoding.Latin1.GetString(b)
                Return b
        End Select
        Throw New ErrorSql(50000, "Parameter type 0x" & t.ToString("X2") & " not supported.")
    End Function

    Private Shared Function Dias(b As Byte(), k As Integer) As Long
        Return b(k) Or CLng(b(k + 1)) << 8 Or CLng(b(k + 2)) << 16
    End Function

    Private Shared Function ParamPg(v As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter
        If TypeOf v Is Byte() Then
            p.NpgsqlDbType = NpgsqlDbType.Bytea
        ElseIf TypeOf v Is Date Then
            p.NpgsqlDbType = NpgsqlDbType.Timestamp
        Else
            p.NpgsqlDbType = NpgsqlDbType.Unknown
            If TypeOf v Is Boolean Then v = If(v, "1", "0") Else If v IsNot DBNull.Value Then v = Convert.ToString(v, CultureInfo.InvariantCulture)
        End If
        p.Value = v
        Return p
    End Function

    Private Function Comando(p As Paso, prm As Dictionary(Of String, Object), tx As NpgsqlTransaction) As NpgsqlCommand
        Dim c As New NpgsqlCommand(p.Sql, pg, tx)
        For Each n In p.Nombres
            If prm Is Nothing OrElse Not prm.ContainsKey(n) Then Throw New ErrorSql(137, "Must declare the scalar variable ""@" & n & """.")
            If prm(n) Is Nothing Then Throw New ErrorSql(8178, "The parameterized query expects the parameter '@" & n & "', which was not supplied.")
            c.Parameters.Add(ParamPg(prm(n)))
        Next
        Return c
    End Function

    ' Runs a batch (or an RPC) in one transaction; the first error ends it and is sent as an ERROR token.
    Private Sub Lote(sql As String, prm As Dictionary(Of String, Object), rpc As Boolean)
        Dim tx As NpgsqlTransaction = Nothing, marca = o.Length
        Try
            tx = pg.BeginTransaction()
            Dim pasos = Plan(sql), i = 0
            While i < pasos.Count
                marca = o.Length
                Using c = Comando(pasos(i), prm, tx)
                    If pasos(i).Salto < 0 Then
                        Correr(c, tx, rpc)
                    ElseIf CInt(c.ExecuteScalar()) = 0 Then
                        i += pasos(i).Salto
                    End If
                End Using
                i += 1
            End While
            tx.Commit()
            Fin(rpc, 0)
        Catch ex As Exception
            Try
                If tx IsNot Nothing Then tx.Rollback()
            Catch
            End Try
            ' In SQL Server, statements commit one by one and many errors let the batch go on.
            ' Here the whole batch is rolled back, and output written for the failing step is cut
            ' off before the error token.
            o.SetLength(marca)
            o.Position = marca
            Fallo(ex, sql)
            Fin(rpc, 2)
        End Try
    End Sub

    Private Sub Fin(rpc As Boolean, estado As Integer)
        If rpc Then
            w.Write(CByte(&H79))
            ' The return status is always 0 and no RETURNVALUE tokens follow, so output parameters
            ' never come back, unlike SQL Server.
            w.Write(0)
        End If
        Done(If(rpc, &HFE, &HFD), estado, 0, 0)
    End Sub

    Private Sub Fallo(ex As Exception, sql As String)
        Dim num = 50000, msg = ex.Message, pe = TryCast(ex, PostgresException)
        If TypeOf ex Is ErrorSql Then num = CType(ex, ErrorSql).Numero
        If pe IsNot Nothing Then
            msg = pe.MessageText
            Select Case pe.SqlState
                Case "42601" : num = 102
                Case "42P01" : num = 208
                Case "42703" : num = 207
                Case "23505" : num = 2627
                Case "3F000", "3D000" : num = 4060
            End Select
        End If
        Console.Error.WriteLine("error " & num & ": " & msg & " | " & sql.Replace(vbCr, " ").Replace(vbLf, " "))
        ' The severity is always 16, and only the SQLSTATEs above get SQL Server error numbers;
        ' any other failure is reported as 50000.
        Err(num, 16, msg)
    End Sub

    Private Sub Correr(c As NpgsqlCommand, tx As NpgsqlTransaction, rpc As Boolean)
        Dim cursores As New List(Of String), filas As Integer, campos As Integer
        Using r = c.ExecuteReader()
            campos = r.FieldCount
            If campos = 1 AndAlso (r.GetDataTypeName(0) = "refcursor" OrElse r.GetDataTypeName(0) = "void") Then
                While r.Read()
                    If Not r.IsDBNull(0) AndAlso r.GetDataTypeName(0) = "refcursor" Then cursores.Add(r.GetString(0))
                End While
            ElseIf campos > 0 Then
                Resultado(r, rpc)
            End If
            r.Close()
            filas = r.RecordsAffected
        End Using
        If campos = 0 Then Done(If(rpc, &HFF, &HFD), &H11, &HC3, Math.Max(filas, 0))
        For Each n In cursores
            Using f As New NpgsqlCommand("FETCH ALL FROM """ & n.Replace("""", """""") & """", pg, tx)
                Correr(f, tx, rpc)
            End Using
        Next
    End Sub

    ' One result set: COLMETADATA, ROWs and a DONE with its row count.
    Private Sub Resultado(r As NpgsqlDataReader, rpc As Boolean)
        ' Every row is read into memory before COLMETADATA is written, unlike SQL Server, which
        ' streams rows. The numeric scale below needs all rows first.
        Dim n = r.FieldCount, tipos(n - 1) As Integer, largos(n - 1) As Integer, filas As New List(Of Object())
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            filas.Add(v)
        End While
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For i = 0 To n - 1
            Dim nom = r.GetDataTypeName(i), k = nom.IndexOf("("c)
            If k > 0 Then nom = nom.Substring(0, k)
            Select Case nom
                Case "smallint" : tipos(i) = &H26 : largos(i) = 2
                Case "integer" : tipos(i) = &H26 : largos(i) = 4
                Case "bigint" : tipos(i) = &H26 : largos(i) = 8
                Case "boolean" : tipos(i) = &H68 : largos(i) = 1
                Case "real" : tipos(i) = &H6D : largos(i) = 4
                Case "double precision" : tipos(i) = &H6D : largos(i) = 8
                Case "numeric" : tipos(i) = &H6C
                    For Each f In filas
                        ' Unlike SQL Server, which reports the declared scale, a numeric column's
                        ' scale here is the largest among its returned values, or 0 with no rows.
                        ' For example, 1.5 and 2.25 give scale 2, so 1.5 is sent as 150.
                        If TypeOf f(i) Is Decimal Then largos(i) = Math.Max(largos(i), (Decimal.GetBits(CDec(f(i)))(3) >> 16) And 255)
                    Next
                Case "date" : tipos(i) = &H28
                Case "timestamp without time zone", "timestamp with time zone" : tipos(i) = &H6F : largos(i) = 8
                Case "bytea" : tipos(i) = &HA5
                Case Else : tipos(i) = &HE7
            End Select
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(CByte(tipos(i)))
            Select Case tipos(i)
                Case &H6C : w.Write(New Byte() {17, 38, CByte(largos(i))})
                Case &H28
                Case &HA5 : w.Write(&HFFFFUS)
                Case &HE7 : w.Write(&HFFFFUS) : w.Write(Colacion)
                Case Else : w.Write(CByte(largos(i)))
            End Select
            BVar(If(r.GetName(i) = "?column?", "", r.GetName(i)))
        Next
        For Each f In filas
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Celda(tipos(i), largos(i), f(i))
            Next
        Next
        Done(If(rpc, &HFF, &HFD), &H11, &HC1, filas.Count)
    End Sub

    Private Sub Celda(t As Integer, l As Integer, v As Object)
        If v Is DBNull.Value Then
            If t = &HA5 OrElse t = &HE7 Then w.Write(&HFFFFFFFFFFFFFFFFUL) Else w.Write(CByte(0))
            Return
        End If
        Select Case t
            Case &H26
                w.Write(CByte(l))
                If l = 2 Then w.Write(CShort(v)) Else If l = 4 Then w.Write(CInt(v)) Else w.Write(CLng(v))
            Case &H68 : w.Write(CByte(1)) : w.Write(CByte(If(v, 1, 0)))
            Case &H6D
                w.Write(CByte(l))
                If l = 4 Then w.Write(CSng(v)) Else w.Write(CDbl(v))
            Case &H6C
                Dim b = Decimal.GetBits(CDec(v)), m = (New BigInteger(CUInt(b(2))) << 64) + (New BigInteger(CUInt(b(1))) << 32) + CUInt(b(0))
                m *= BigInteger.Pow(10, l - ((b(3) >> 16) And 255))
                Dim x(15) As Byte, y = m.ToByteArray()
                Array.Copy(y, x, Math.Min(16, y.Length))
                w.Write(CByte(17))
                w.Write(CByte(If(b(3) < 0, 0, 1)))
                w.Write(x)
            Case &H28
                Dim d = If(TypeOf v Is DateOnly, CType(v, DateOnly).DayNumber, CDate(v).Ticks \ TimeSpan.TicksPerDay)
                w.Write(New Byte() {3, d And 255, (d >> 8) And 255, (d >> 16) And 255})
            Case &H6F
                Dim f = CDate(v)
                ' A timestamp with time zone is sent as datetime in this machine's local time,
                ' dropping its offset. Times are rounded to 1/300 second, as datetime stores them.
                If f.Kind = DateTimeKind.Utc Then f = f.ToLocalTime()
                Dim t300 = CLng(Math.Round(f.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)), d = (f.Date - New Date(1900, 1, 1)).Days
                If t300 >= 300L * 86400 Then t300 = 0 : d += 1
                w.Write(CByte(8))
                w.Write(d)
                w.Write(CUInt(t300))
            Case Else
                Dim b = If(t = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub
End Class
