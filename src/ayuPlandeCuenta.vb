' Shows the chart of accounts for one period as a four-level tree and lets the user pick an
' account, which is passed back through retornoString as its code without dashes before the form
' closes. On load, the caller's Tag supplies the period and filter flags, segment widths come from
' ClsParametrosCon, and Carga_Plan fills the tree from the four result sets of sp_conPlandeCuenta.
' A search rebuilds the tree, highlights matching accounts and selects the first one. Space in the
' tree then steps through the remaining matches held in resultados, which is refilled from
' resultadosori when it runs out. Only level 4 nodes, the accounts, can be returned, by
' double-click or Enter.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient


Public Class ayuPlandeCuenta
    Dim Periodo As Integer
    ''' <summary>
    ''' Widths used to zero-pad each code segment; the first is fixed at 1 and the other three are
    ''' read from the parameters on load.
    ''' </summary>
    Dim lnatu As Integer
    Dim lclas As Integer
    Dim lsub As Integer
    Dim lcue As Integer
    Dim ParametrosCon As ClsParametrosCon

    Private tipo As Integer
    Private item As Integer
    Private unineg As Integer

    ''' <summary>
    ''' resultados is the queue of search matches still to visit with Space; resultadosori keeps the
    ''' full list so the cycle can restart.
    ''' </summary>
    Dim resultados As New List(Of String)
    Dim resultadosori As New List(Of String)

    Private Sub ayuPlandeCuenta_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ParametrosCon = New ClsParametrosCon(StrCon)
        ParametrosCon.Leer()

        Dim parametros() As String
        ' Tag must hold a string array with the period and the type, plus the item and business
        ' unit flags at indexes 2 and 3 when the type is not zero; with type 0, two elements are
        ' enough.
        parametros = Me.Tag

        ''recupera periodo de tag
        Periodo = parametros(0)

        ''recupera tipo e item
        tipo = parametros(1)
        If tipo <> 0 Then
            item = parametros(2)
            unineg = parametros(3)
        End If

        lnatu = 1
        lclas = ParametrosCon.Largo_cla
        lsub = ParametrosCon.Largo_sub
        lcue = ParametrosCon.Largo_cta

        ' Carga_Plan must run after the widths are set, since arma_codigo pads with them while
        ' building node texts.
        Carga_Plan()
        ' Index 0 makes a search compare descriptions; any other index compares account codes.
        ComboBox1.SelectedIndex = 0
        TextBox1.Clear()
        TextBox1.Focus()
        TextBox1.Select()
        LblInfo.Text = ""

    End Sub

    Private Sub Carga_Plan()
        LblInfo.Text = "Cargando..."
        ' Lets the label repaint before the query blocks the UI thread.
        Application.DoEvents()

        AdvTree1.Nodes(0).CollapseAll()
        ' Clearing the root's children makes each call a full rebuild, which also drops any
        ' highlight style left by an earlier search.
        AdvTree1.Nodes(0).Nodes.Clear()
        Dim cn As New SqlConnection(StrCon)
        cn.Open()
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter("", cn)
        da.SelectCommand.CommandText = "sp_conPlandeCuenta"
        da.SelectCommand.CommandType = CommandType.StoredProcedure

        da.SelectCommand.Parameters.Clear()
        da.SelectCommand.Parameters.AddWithValue("@periodo", Periodo)
        da.SelectCommand.Parameters.AddWithValue("@tipo", tipo)


        ' Only type 1 sends marcaItem and marcaNegocio, and only for flag values 0 or 1. Both 0
        ' maps to 3 for each; otherwise each flag is passed as is, so item 1 and unineg 0 send 1
        ' and 0. Any other type, or other flag values, send just period and type.
        Select Case tipo
            Case 1 ''solo utiliza niveles inferiores
                Select Case True
                    Case item = 1 And unineg = 1

                        da.SelectCommand.Parameters.AddWithValue("@marcaItem", 1)
                        da.SelectCommand.Parameters.AddWithValue("@marcaNegocio", 1)
                    Case item = 0 And unineg = 0

                        da.SelectCommand.Parameters.AddWithValue("@marcaItem", 3)
                        da.SelectCommand.Parameters.AddWithValue("@marcaNegocio", 3)
                    Case item = 1 And unineg = 0
                        da.SelectCommand.Parameters.AddWithValue("@marcaItem", 1)
                        da.SelectCommand.Parameters.AddWithValue("@marcaNegocio", 0)

                    Case item = 0 And unineg = 1
                        da.SelectCommand.Parameters.AddWithValue("@marcaItem", 0)
                        da.SelectCommand.Parameters.AddWithValue("@marcaNegocio", 1)
                End Select
        End Select
        da.Fill(ds, "Imputacion")
        cn.Close()

        ' The procedure must return four result sets in this order: natures, classes, subclasses
        ' and accounts; a missing one throws here.
        Dim dt As DataTable = ds.Tables(0)
        Dim dt1 As DataTable = ds.Tables(1)
        Dim dt2 As DataTable = ds.Tables(2)
        Dim dt3 As DataTable = ds.Tables(3)
        AdvTree1.CellEdit = False

        Dim tempnode As DevComponents.AdvTree.Node
        Dim tempnode1 As DevComponents.AdvTree.Node
        Dim tempnode2 As DevComponents.AdvTree.Node
        Dim newnode As DevComponents.AdvTree.Node

        ' Every child table is scanned in full for each parent row and matched on the key columns
        ' of all higher levels. A class goes under its nature, a subclass under its class within
        ' that nature, and an account under its subclass within both. Rows with no matching parent
        ' are not shown.
        For Each da_r As DataRow In dt.Rows
            tempnode = New DevComponents.AdvTree.Node()
            tempnode.Image = My.Resources.FolderClosed
            tempnode.Cells.Add(New DevComponents.AdvTree.Cell(da_r("descripcion").ToString))
            ' Folder nodes get an empty account segment, which arma_codigo pads to zeros, so their
            ' text looks like an account code ending in zeros.
            tempnode.Text = arma_codigo(da_r("Naturaleza"), da_r("Clase"), da_r("Subclase"), "")
            tempnode.Tag = da_r("Naturaleza").ToString.PadLeft(lnatu, "0")
            AdvTree1.Nodes(0).Nodes.Add(tempnode)
            For Each da_r1 As DataRow In dt1.Rows
                If da_r("Naturaleza") = da_r1("Naturaleza") Then
                    tempnode1 = New DevComponents.AdvTree.Node()
                    tempnode1.Image = My.Resources.FolderClosed
                    tempnode1.Cells.Add(New DevComponents.AdvTree.Cell(da_r1("descripcion").ToString))
                    tempnode1.Text = arma_codigo(da_r1("Naturaleza"), da_r1("Clase"), da_r1("Subclase"), "")
                    tempnode1.Tag = da_r1("clase").ToString.PadLeft(lclas, "0")
                    tempnode.Nodes.Add(tempnode1)
                    For Each da_r2 As DataRow In dt2.Rows
                        If da_r1("Clase") = da_r2("Clase") And da_r1("Naturaleza") = da_r2("Naturaleza") Then
                            tempnode2 = New DevComponents.AdvTree.Node()
                            tempnode2.Image = My.Resources.FolderClosed
                            tempnode2.Cells.Add(New DevComponents.AdvTree.Cell(da_r2("descripcion").ToString))
                            tempnode2.Text = arma_codigo(da_r2("Naturaleza"), da_r2("Clase"), da_r2("Subclase"), "")
                            tempnode2.Tag = da_r2("subclase").ToString.PadLeft(lsub, "0")
                            tempnode1.Nodes.Add(tempnode2)
                            For Each da_r3 As DataRow In dt3.Rows
                                If da_r3("SubClase") = da_r2("SubClase") And da_r3("Clase") = da_r2("Clase") And da_r3("Naturaleza") = da_r2("Naturaleza") Then
                                    newnode = New DevComponents.AdvTree.Node()
                                    newnode.Image = My.Resources.Accounting16
                                    newnode.Cells.Add(New DevComponents.AdvTree.Cell(da_r3("descripcion").ToString))
                                    ' The description also goes into Name. Search reads it from
                                    ' Cells(1), the cell added just above, while Cells(0) shows
                                    ' the code from Text.
                                    newnode.Name = da_r3("descripcion").ToString
                                    newnode.Text = arma_codigo(da_r3("Naturaleza"), da_r3("Clase"), da_r3("Subclase"), da_r3("imputacion"))

                                    ' Tag holds only the padded account segment, not the full
                                    ' code.
                                    newnode.Tag = da_r3("imputacion").ToString.PadLeft(lcue, "0")
                                    tempnode2.Nodes.Add(newnode)
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next

        AdvTree1.Nodes(0).Expand()

        AdvTree1.AllowUserToReorderColumns = False
        AdvTree1.MultiNodeDragDropAllowed = False
        AdvTree1.DragDropEnabled = False
        LblInfo.Text = ""

    End Sub

    Private Sub AdvTree1_NodeDoubleClick(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree1.NodeDoubleClick
        ' Level 4 is the account level, below root, nature, class and subclass. retornoString gets
        ' the code without dashes, so 1-01-03-0025 becomes 101030025.
        If e.Node.Level = 4 Then
            retornoString = e.Node.Text.Replace("-", "")
            Me.Close()
        End If
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        AdvTree1.MultiSelect = True
        LblInfo.Text = "Buscando..."
        Application.DoEvents()
        ' Reloading first clears styles and collapses the tree, so only the new matches end up
        ' highlighted and expanded; an empty search therefore just resets the tree.
        Carga_Plan()

        If TextBox1.Text.Trim = "" Then
            Exit Sub
        End If

        Dim style1 As New DevComponents.DotNetBar.ElementStyle()
        style1.TextColor = Color.Navy
        style1.Font = New Font(AdvTree1.Font.FontFamily, AdvTree1.Font.Size, FontStyle.Bold)
        style1.Name = "groupstyle"

        resultados = New List(Of String)
        resultadosori = New List(Of String)

        Dim primenom As String = ""
        Dim cont As Integer
        Dim nombre As String
        Dim nombres As String
        ' Only the fourth level is searched; folder descriptions and codes are never matched.
        For Each anode As DevComponents.AdvTree.Node In AdvTree1.Nodes(0).Nodes
            For Each asnode1 As DevComponents.AdvTree.Node In anode.Nodes

                For Each asnode2 As DevComponents.AdvTree.Node In asnode1.Nodes


                    For Each asnode3 As DevComponents.AdvTree.Node In asnode2.Nodes

                        If ComboBox1.SelectedIndex = 0 Then
                            nombre = asnode3.Cells(1).Text
                            ' Description search ignores case by uppercasing both sides.
                            If asnode3.Cells(1).Text.ToUpper.Contains(TextBox1.Text.ToUpper) Then
                                ' Expands nature, class and subclass so the match is visible.
                                asnode3.Parent.Parent.Parent.Expand()
                                asnode3.Parent.Parent.Expand()
                                asnode3.Parent.Expand()
                                asnode3.Style = style1
                                resultados.Add(asnode3.Text)
                                resultadosori.Add(asnode3.Text)
                                cont += 1
                                If primenom = "" Then
                                    primenom = asnode3.Text
                                End If
                            End If
                        Else
                            nombre = asnode3.Cells(0).Text
                            nombres = asnode3.Cells(0).Text.Replace("-", "") 'quitamos los guiones, para que pueda encontrar en cuentas

                            ' Code search is case-sensitive and matches either the dashed text or
                            ' the same text without dashes, so typing 10103 finds 1-01-03-0025.
                            If nombre.Contains(TextBox1.Text) Or nombres.Contains(TextBox1.Text) Then
                                asnode3.Parent.Parent.Parent.Expand()
                                asnode3.Parent.Parent.Expand()
                                asnode3.Parent.Expand()
                                asnode3.Style = style1
                                resultados.Add(asnode3.Text)
                                resultadosori.Add(asnode3.Text)
                                cont += 1
                                If primenom = "" Then
                                    primenom = asnode3.Text
                                End If
                            End If
                        End If

                    Next


                Next
            Next
        Next

        AdvTree1.Focus()
        If resultados.Count > 0 Then
            ' The first match is selected right away, so it is removed from the queue and the
            ' first Space moves on to the second.
            resultados.RemoveAt(0)
            AdvTree1.SelectedNode = AdvTree1.FindNodeByText(primenom)

        End If

        ' cont counts every match, including the one already selected.
        LblInfo.Text = cont.ToString & " Resultados"
    End Sub

    ''' <summary>
    ''' Walks a standard TreeView depth first with an explicit stack and collects each node whose
    ''' text equals nodeText, or contains it when matchWholeWord is False. Children are pushed in
    ''' order, so later siblings are popped first.
    ''' </summary>
    Private Function FindNodeText(ByVal treeView As System.Windows.Forms.TreeView, ByVal nodeText As String, ByVal matchWholeWord As Boolean) As List(Of System.Windows.Forms.TreeNode)

        Dim result As New List(Of System.Windows.Forms.TreeNode)
        Dim nodeStack As New Stack(Of System.Windows.Forms.TreeNode)
        Dim i As Integer = 0
        While i < treeView.Nodes.Count
            nodeStack.Push(treeView.Nodes(i))
            i = i + 1
        End While

        While nodeStack.Count <> 0
            Dim currentNode As System.Windows.Forms.TreeNode = nodeStack.Pop

            If matchWholeWord Then
                If currentNode.Text = nodeText Then
                    result.Add(currentNode)
                End If
            Else

                If currentNode.Text.Contains(nodeText) Then
                    result.Add(currentNode)
                End If

            End If
            Dim j As Integer = 0
            While j <= currentNode.Nodes.Count - 1
                nodeStack.Push(currentNode.Nodes(j))
                j = j + 1
            End While
        End While

        Return result
    End Function

    ''' <summary>
    ''' Joins the four segments with dashes, left-padding each with zeros to its configured width.
    ''' With class, subclass and account widths 2, 2 and 4, inputs 1, 1, 3 and 25 give 1-01-03-0025,
    ''' and an empty account gives 1-01-03-0000. Values longer than their width are kept whole.
    ''' </summary>
    Private Function arma_codigo(ByVal nat As String, ByVal clase As String, ByVal subclase As String, Optional ByVal cuenta As String = "") As String

        nat = nat.PadLeft(lnatu, "0")
        clase = clase.PadLeft(lclas, "0")
        subclase = subclase.PadLeft(lsub, "0")

        Return nat & "-" & clase & "-" & subclase & "-" & cuenta.PadLeft(lcue, "0")

    End Function

    Private Sub TextBox1_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Enter runs the search and is marked handled so the key is not passed on; Escape closes
        ' the form without setting a result.
        If e.KeyChar = Chr(Keys.Enter) Then
            e.Handled = True
            Button1.PerformClick()
            Exit Sub
        End If
        If e.KeyChar = Chr(Keys.Escape) Then
            Me.Close()
        End If

    End Sub

    Private Sub AdvTree1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles AdvTree1.KeyDown
        ' Each Space press moves one step through the queue of matches. When the queue is empty it
        ' is refilled from the full list, and the walk restarts at the first match, which is then
        ' removed again.
        If e.KeyCode = Keys.Space Then

            If resultados.Count > 0 Then
                Dim str As String
                str = resultados(0)
                resultados.RemoveAt(0)
                AdvTree1.SelectedNode = AdvTree1.FindNodeByText(str)
                e.Handled = True
            Else
                If resultadosori.Count > 0 Then
                    resultados = resultadosori.ToList
                    Dim str As String
                    str = resultados(0)
                    resultados.RemoveAt(0)
                    AdvTree1.SelectedNode = AdvTree1.FindNodeByText(str)
                    e.Handled = True
                End If
            End If

        End If


        ' Escape returns to the search box with its text selected for a new query.
        If e.KeyCode = Keys.Escape Then
            TextBox1.Focus()
            TextBox1.SelectAll()
        End If

        If e.KeyCode = Keys.Enter Then
            ' Enter returns the selected node only when it is an account, the same rule as
            ' double-click.
            If Not IsNothing(AdvTree1.SelectedNode) AndAlso AdvTree1.SelectedNode.Level = 4 Then
                If Not IsNothing(AdvTree1.SelectedNode) Then
                    retornoString = AdvTree1.SelectedNode.Text.Replace("-", "")
                    Me.Close()
                Else
                    Exit Sub
                End If
            End If

        End If

    End Sub

    Private Sub AdvTree1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles AdvTree1.KeyPress

    End Sub

End Class
