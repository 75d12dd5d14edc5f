' Lookup form that lists either sales documents (tipo 0) or addCalidadEnc certificate headers (any
' other tipo) in a read-only grid. When the form closes, the first cell of the chosen row is
' handed back through numerodoc and numerodoc2. On load it reads the user's level and profile.
' FILTRAR then builds the SQL from tipo, the searched column and that level, fills the grid and
' calls FormatGrid. Typing a printable key in one of the first three columns opens the search box,
' and Enter there reruns FILTRAR on that column, so tipo must be set before the form loads.
Imports System.Data.SqlClient
Imports System.io
Public Class ayuDocumentos
  
    ''' <summary>
    ''' Searched column index kept as text; 0, 1 and 2 pick the first, second or third field in
    ''' FILTRAR, and any other value adds no search condition.
    ''' </summary>
    Dim colum As String
    ''' <summary>
    ''' Access level read on load; in FILTRAR, 2 and 3 restrict documents by login, and any other
    ''' level adds no login filter.
    ''' </summary>
    Dim nivel As Integer = 0
    ''' <summary>
    ''' Profile code used at level 2 to also include documents entered by logins whose profile is
    ''' listed as a child of this one.
    ''' </summary>
    Dim per As Integer = 0
    Dim unUsuario As New Usuarios(StrCon)
    ''' <summary>
    ''' Set by the caller before showing the form; it picks the query, the form width and the column
    ''' layout, and any nonzero value selects the certificate list.
    ''' </summary>
    Public tipo As Integer = 0 ' 0 Doctos  - 1 Clientes
    ''' <summary>
    ''' Sets grid appearance, then the headers, widths and formats for the columns FILTRAR's query
    ''' returns for the current tipo. Any exception, such as a named column missing from the result,
    ''' silently stops formatting at that point.
    ''' </summary>
    Private Sub FormatGrid()
        Try
            dgvAyuda.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgvAyuda.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            Me.dgvAyuda.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            Me.dgvAyuda.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            With Me.dgvAyuda
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .AllowUserToOrderColumns = True
                .AllowUserToResizeRows = False
                .AlternatingRowsDefaultCellStyle.BackColor = Color.Beige
                .BackColor = Color.White
                .BackgroundColor = Color.Lavender
                .BorderStyle = BorderStyle.None
                .DisplayedRowCount(True)
                .Dock = DockStyle.Fill
                .Font = New Font("Tahoma", 8)
                .MultiSelect = False
                .ReadOnly = True
                .RowHeadersVisible = False
                .RowsDefaultCellStyle.BackColor = Color.LightSteelBlue
                .SelectionMode = DataGridViewSelectionMode.CellSelect
                .ShowEditingIcon = False

            End With

            If tipo = 0 Then
                With dgvAyuda.Columns("numinv")
                    .Width = 60
                    .HeaderText = "Número Documento"
                End With
                With dgvAyuda.Columns("fecdoc")
                    .Width = 70
                    .HeaderText = "Fecha Documento"
                End With
                With dgvAyuda.Columns("fecmod")
                    .Width = 70
                    .HeaderText = "Última Modificación"
                    .DefaultCellStyle.Format = "d"
                End With
                With dgvAyuda.Columns("rutcte")
                    .Width = 70
                    .HeaderText = "Rut Cliente"
                End With
                With dgvAyuda.Columns("nomcte")
                    .Width = 200
                    .HeaderText = "Nombre Cliente"
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End With
                With dgvAyuda.Columns("total")
                    .Width = 70
                    .HeaderText = "Total"
                    .ReadOnly = True
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    ' Example: a total of 1234567 shows as 1,234,567, with the current culture's
                    ' group separator, and 0 shows as 0.
                    .DefaultCellStyle.Format = "###,###,###,##0"
                End With
                With dgvAyuda.Columns("flgimp")
                    .Width = 50
                    .HeaderText = "Impreso"
                    .ReadOnly = True
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End With


                ' Hidden but still bound, because the loop below reads it to colour rows.
                With dgvAyuda.Columns("estado")
                    .Visible = False
                End With
                Dim dr As DataGridViewRow
                ' Rows with estado 9 are drawn in red; a DBNull estado is skipped before the
                ' numeric comparison.
                For Each dr In dgvAyuda.Rows
                    If Not IsDBNull(dr.Cells("estado").Value) Then
                        If dr.Cells("estado").Value = 9 Then
                            dr.DefaultCellStyle.ForeColor = Color.Red
                        End If
                    End If
                Next
            Else
                ' Certificate layout; these names match the columns selected from addCalidadEnc.
                With dgvAyuda.Columns("correlativo")
                    .Width = 60
                    .HeaderText = "correlativo"

                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End With
                With dgvAyuda.Columns("fecha")
                    .Width = 70
                    .HeaderText = "Fecha Certificado"
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    .DefaultCellStyle.Format = "d"
                End With
                With dgvAyuda.Columns("codsii")
                    .Width = 35
                    .HeaderText = "Tipo"
                End With
                With dgvAyuda.Columns("numdoc")
                    .Width = 70
                    .HeaderText = "Documento"
                End With


                With dgvAyuda.Columns("protocolo")
                    .Width = 25
                    .HeaderText = "Protocolo"
                End With
            End If
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' The document list needs the wider 796-pixel form, against 400 for certificates. Level and
    ''' profile must be read before FILTRAR, because its query depends on them.
    ''' </summary>
    Private Sub ayuDocumentos_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        If tipo = 0 Then
            Me.Size = New System.Drawing.Size(796, 190)
        Else
            Me.Size = New System.Drawing.Size(400, 190)
        End If

        unUsuario.login = login_id
        unUsuario.Leer_Nivel()
        nivel = unUsuario.nivel
        per = unUsuario.perfil
        ' With the box empty, @buscar is blank, so '%' + '' + '%' matches any non-null value in
        ' the searched column.
        txtBuscar.Clear()

        FILTRAR()
    End Sub
    Private Sub dgvAyuda_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dgvAyuda.KeyPress
        ' With no current cell (a search that found nothing), typing searches the last column again.
        ' Remembers the column the user typed in, so FILTRAR knows which field the search text
        ' applies to. Only the first three grid columns (number, RUT, name) open the search box.
        colum = If(dgvAyuda.CurrentCell Is Nothing, Val(colum), dgvAyuda.CurrentCell.ColumnIndex)
        ' Keys typed in columns below 0 or above 2 fall into empty cases and are ignored.
        Select Case colum
            Case Is < 0
            Case Is > 2
            Case Else

                Select Case e.KeyChar

                    ' Space through tilde is the printable ASCII range; control keys and accented
                    ' letters do not open the search box.
                    Case " "c To "~"c
                        Pn_Buscar.Visible = True
                        txtBuscar.Text = CStr(e.KeyChar)
                        txtBuscar.Focus()
                        ' Puts the caret after the typed character so the following keys extend
                        ' the search text.
                        txtBuscar.SelectionStart = 1
                End Select

        End Select

    End Sub
    Public Sub FILTRAR()

        Dim connection As New SqlConnection(StrCon)
        Dim selectSQL As String = ""
        Try

            ' Detaches the old table so the grid is empty if the query fails.
            dgvAyuda.DataSource = Nothing

            connection.Open()

            If tipo = 0 Then
                ' Only the 200 newest documents by fecdoc are returned. The RUT is joined to its
                ' check digit, so 12345678 and 9 become "12345678-9".
                selectSQL = " SELECT  TOP(200)  venEncabezado.numinv,"
                selectSQL &= " convert(varchar,conCtacte.rutcte) + '-' + convert(varchar,conCtacte.digcte) as rutcte , "
                selectSQL &= " conCtacte.nomcte,"
                selectSQL &= " venEncabezado.fecdoc,"
                selectSQL &= " venEncabezado.fecmod,"
                selectSQL &= " venEncabezado.total,"
                selectSQL &= " venEncabezado.flgimp,"
                selectSQL &= " venEncabezado.estado"
                selectSQL &= " FROM      conCtacte INNER JOIN"
                selectSQL &= " venEncabezado ON conCtacte.rutcte = venEncabezado.rutcte"
                selectSQL &= " WHERE venEncabezado.grudoc =" & grupodoc
                selectSQL &= " AND  venEncabezado.coddoc = " & codigodoc
                ' Level 3 sees only its own login's documents. Level 2 also sees documents from
                ' logins whose perfilVen is a child of per in venPerfilesHijos.
                Select Case nivel
                    Case 2
                        selectSQL &= " AND  (venEncabezado.loging = @login"
                        selectSQL &= " OR  venEncabezado.loging  IN (Select U.login"
                        selectSQL &= " FROM            venPerfilesHijos AS P INNER JOIN"
                        selectSQL &= "                       PELDAREX.dbo.Usuarios AS U ON P.CodperHijo = U.perfilVen"
                        selectSQL &= " WHERE P.CodigoPer =" & per
                        selectSQL &= " ))"
                    Case 3
                        selectSQL &= " AND  venEncabezado.loging = @login "
                End Select

                ' Example: colum 1 with search text "123" keeps documents whose rutcte contains
                ' 123 anywhere.
                Select Case colum

                    Case 0
                        selectSQL &= " AND VenEncabezado.numinv like '%' + @buscar + '%'"
                    Case 1
                        selectSQL &= " AND VenEncabezado.rutcte like '%' + @buscar + '%'"
                    Case 2
                        selectSQL &= " AND conCtacte.nomcte like '%' + @buscar + '%'"
                End Select
                selectSQL &= "Order by fecdoc desc"
            Else
                ' Certificates have no TOP limit or ORDER BY, so every row matching the search is
                ' returned.
                selectSQL &= " SELECT correlativo, codsii, numdoc, fecha, protocolo"
                selectSQL &= " FROM addCalidadEnc"
                Select Case colum
                    Case 0
                        selectSQL &= " WHERE correlativo like '%' + @buscar + '%'"
                    Case 1
                        selectSQL &= " WHERE codsii like '%' + @buscar + '%'"
                    Case 2
                        selectSQL &= " WHERE numdoc like '%' + @buscar + '%'"
                End Select

            End If


            Dim adapter As New SqlDataAdapter(selectSQL, connection)
            ' Both parameters are always added even when the query uses neither; a Nothing
            ' login_id is sent as an empty string.
            adapter.SelectCommand.Parameters.AddWithValue("@login", If(login_id, ""))
            adapter.SelectCommand.Parameters.AddWithValue("@buscar", txtBuscar.Text.Trim)
            Dim dataset As New DataSet
            adapter.Fill(dataset)
            dgvAyuda.DataSource = dataset.Tables(0)
            ' Formatting runs after binding because the named columns exist only once the table is
            ' attached.
            Call FormatGrid()
            connection.Close()
            Pn_Buscar.Visible = False
            dgvAyuda.Focus()
            ' Puts the cursor on the searched column of the first row, so the next keystroke
            ' searches the same field again. The first three columns are number, RUT and name for
            ' documents, and correlativo, codsii and numdoc for certificates.
            If dgvAyuda.RowCount >= 1 Then
                Select Case colum
                    Case 0
                        dgvAyuda.CurrentCell = dgvAyuda.Rows(0).Cells(0)
                    Case 1
                        dgvAyuda.CurrentCell = dgvAyuda.Rows(0).Cells(1)
                    Case 2
                        dgvAyuda.CurrentCell = dgvAyuda.Rows(0).Cells(2)
                    Case Else
                        Exit Sub
                End Select
            End If
        Catch eEndUser As Exception
            ' On any error the connection is closed and Log is called, and the grid stays empty
            ' since its source was cleared first.
            connection.Close()
            Call Log(dirdellog, String.Format("ERROR – ‘{0}’", "Error al Cargar Datos ", Name), eEndUser.StackTrace, True, _
                 MessageBoxIcon.Exclamation, "Error Conexión ", True)
        End Try

    End Sub
    ''' <summary>
    ''' Double-clicking returns the first cell of the current row, which is numinv for documents or
    ''' correlativo for certificates.
    ''' </summary>
    Private Sub dgvAyuda_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvAyuda.CellDoubleClick
        If dgvAyuda.CurrentRow Is Nothing Then Exit Sub
        Dim dr As DataGridViewRow = dgvAyuda.Rows(dgvAyuda.CurrentRow.Index)
        numerodoc = dr.Cells(0).Value
        numerodoc2 = dr.Cells(0).Value
        Me.Close()
    End Sub
    Private Sub txtBuscar_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtBuscar.KeyPress
        ' Enter runs the search with the text typed so far, then hides the search panel.
        If e.KeyChar = Chr(Keys.Enter) Then
            FILTRAR()
            Pn_Buscar.Visible = False
        End If
    End Sub
    Private Sub dgvAyuda_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvAyuda.KeyDown
        ' Enter and Escape both return the current row. With no current row, reading
        ' CurrentRow.Index throws, so both return values become 0 before closing.
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Escape Then
            Try
                Dim dr As DataGridViewRow = dgvAyuda.Rows(dgvAyuda.CurrentRow.Index)
                numerodoc = dr.Cells(0).Value
                numerodoc2 = dr.Cells(0).Value
            Catch ex As Exception
                numerodoc = 0
                numerodoc2 = 0
            End Try
            Me.Close()
        End If
    End Sub
    Private Sub ayuDocumentos_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Tag is cleared on every close, whichever way the form was closed.
        Me.Tag = ""

    End Sub

    Private Sub dgvAyuda_Sorted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgvAyuda.Sorted

        ' Sorting reorders rows, so FormatGrid runs again to reapply the layout and mark rows
        ' whose estado is 9 in red in their new order.
        FormatGrid()
    End Sub

   
End Class
