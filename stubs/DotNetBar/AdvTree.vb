' Stand-in for DevComponents AdvTree: a tree control handing on to a WinForms TreeView.
Namespace DevComponents.AdvTree

    Public Class AdvTree
        Inherits Control
        Implements ISupportInitialize

        Private WithEvents tv As New InnerTree(Me)
        Public ReadOnly Property Nodes As NodeCollection
        ''' <summary>
        ''' Of all the style objects, only a node's own Style is used, for its text colour and font.
        ''' Styles, NodeStyle, BackgroundStyle and NodesConnector change nothing on screen here.
        ''' </summary>
        Public ReadOnly Property Styles As New List(Of DotNetBar.ElementStyle)
        Public ReadOnly Property BackgroundStyle As New DotNetBar.ElementStyle
        Public Property NodeStyle As DotNetBar.ElementStyle
        Public Property NodesConnector As NodeConnector
        ''' <summary>
        ''' These settings are only stored. Unlike DotNetBar's AdvTree, this stub never shows
        ''' columns or grid lines, edits cells, reorders columns, drags nodes or selects more than
        ''' one node.
        ''' </summary>
        Public Property ColumnsVisible As Boolean
        Public Property GridColumnLines As Boolean
        Public Property PathSeparator As String
        Public Property LicenseKey As String
        Public Property CellEdit As Boolean
        Public Property AllowUserToReorderColumns As Boolean
        Public Property MultiNodeDragDropAllowed As Boolean
        Public Property DragDropEnabled As Boolean
        Public Property MultiSelect As Boolean
        Public Event NodeDoubleClick(sender As Object, e As TreeNodeMouseEventArgs)

        Public Sub New()
            tv.Dock = DockStyle.Fill
            tv.HideSelection = False
            tv.DrawMode = TreeViewDrawMode.OwnerDrawText
            tv.ImageList = New ImageList With {.ImageSize = New Size(16, 16)}
            Controls.Add(tv)
            Nodes = New NodeCollection(tv.Nodes, Nothing)
        End Sub

        Public Property SelectedNode As Node
            Get
                Return tv.SelectedNode?.Tag
            End Get
            Set(value As Node)
                tv.SelectedNode = value?.TN
                value?.TN.EnsureVisible()
            End Set
        End Property

        Public Function FindNodeByText(text As String) As Node
            Return Find(Nodes, text)
        End Function

        Private Function Find(list As NodeCollection, text As String) As Node
            For Each n In list
                If n.Text = text Then Return n
                Dim c = Find(n.Nodes, text)
                If c IsNot Nothing Then Return c
            Next
            Return Nothing
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            tv.BeginUpdate()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            tv.EndUpdate()
        End Sub

        Friend Sub RaiseKeyDown(e As KeyEventArgs)
            OnKeyDown(e)
        End Sub

        Friend Sub RaiseKeyPress(e As KeyPressEventArgs)
            OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            tv.Focus()
        End Sub

        Protected Overrides Sub OnBackColorChanged(e As EventArgs)
            MyBase.OnBackColorChanged(e)
            tv.BackColor = BackColor
        End Sub

        Private Sub tv_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tv.NodeMouseDoubleClick
            RaiseEvent NodeDoubleClick(Me, New TreeNodeMouseEventArgs(e.Node.Tag))
        End Sub

        ' Image left of the label, then the cells' texts (TreeNode.Text) in the node's style.
        Private Sub tv_DrawNode(sender As Object, e As DrawTreeNodeEventArgs) Handles tv.DrawNode
            Dim n As Node = e.Node.Tag, r = e.Bounds, g = e.Graphics
            If n.Image IsNot Nothing Then g.DrawImage(n.Image, r.X - 19, r.Y + (r.Height - 16) \ 2, 16, 16)
            Dim color = If(n.Style Is Nothing OrElse n.Style.TextColor.IsEmpty, ForeColor, n.Style.TextColor)
            If (e.State And TreeNodeStates.Selected) <> 0 Then
                g.FillRectangle(If(tv.Focused, SystemBrushes.Highlight, SystemBrushes.Control), r)
                If tv.Focused Then color = SystemColors.HighlightText
            End If
            TextRenderer.DrawText(g, e.Node.Text, If(e.Node.NodeFont, Font), r, color,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
        End Sub

        Private Class InnerTree
            Inherits TreeView
            Private ReadOnly owner As AdvTree

            Public Sub New(owner As AdvTree)
                Me.owner = owner
            End Sub

            Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
                owner.RaiseKeyDown(e)
                If Not e.Handled Then MyBase.OnKeyDown(e)
            End Sub

            Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
                owner.RaiseKeyPress(e)
                If Not e.Handled Then MyBase.OnKeyPress(e)
            End Sub
        End Class
    End Class

    Public Class Node
        Friend ReadOnly TN As New TreeNode
        Friend par As Node
        Private img As Image
        Private st As DotNetBar.ElementStyle
        Public ReadOnly Property Nodes As NodeCollection
        Public ReadOnly Property Cells As CellCollection
        Public Property Name As String
        Public Property Tag As Object

        Public Sub New()
            TN.Tag = Me
            Nodes = New NodeCollection(TN.Nodes, Me)
            Cells = New CellCollection(Me)
            Cells.Add(New Cell(""))
        End Sub

        Public Property Text As String
            Get
                Return Cells(0).Text
            End Get
            Set(value As String)
                Cells(0).Text = value
            End Set
        End Property

        Public Property Image As Image
            Get
                Return img
            End Get
            Set(value As Image)
                img = value
                TN.TreeView?.Invalidate()
            End Set
        End Property

        Public Property Style As DotNetBar.ElementStyle
            Get
                Return st
            End Get
            Set(value As DotNetBar.ElementStyle)
                st = value
                TN.NodeFont = value?.Font
                TN.TreeView?.Invalidate()
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return TN.IsExpanded
            End Get
            Set(value As Boolean)
                If value Then TN.Expand() Else TN.Collapse()
            End Set
        End Property

        Public ReadOnly Property Parent As Node
            Get
                Return par
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return If(par Is Nothing, 0, par.Level + 1)
            End Get
        End Property

        Public Sub Expand()
            TN.Expand()
        End Sub

        Public Sub CollapseAll()
            TN.Collapse(False)
        End Sub

        ''' <summary>
        ''' All cell texts are joined with three spaces into one TreeNode label. Extra cells
        ''' therefore appear as plain text after the first, instead of in separate columns as in
        ''' DotNetBar's AdvTree.
        ''' </summary>
        Friend Sub CellsChanged()
            TN.Text = String.Join("   ", Cells.Select(Function(c) c.Text))
        End Sub
    End Class

    Public Class NodeCollection
        Inherits Collection(Of Node)
        Private ReadOnly target As TreeNodeCollection
        Private ReadOnly owner As Node

        Friend Sub New(target As TreeNodeCollection, owner As Node)
            Me.target = target
            Me.owner = owner
        End Sub

        Public Sub AddRange(nodes As Node())
            For Each n In nodes
                Add(n)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Node)
            MyBase.InsertItem(index, item)
            item.par = owner
            target.Insert(index, item.TN)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).par = Nothing
            target.RemoveAt(index)
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each n In Me
                n.par = Nothing
            Next
            target.Clear()
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class Cell
        Friend Owner As Node
        Private txt As String

        Public Sub New(text As String)
            txt = text
        End Sub

        Public Property Text As String
            Get
                Return txt
            End Get
            Set(value As String)
                txt = value
                Owner?.CellsChanged()
            End Set
        End Property
    End Class

    Public Class CellCollection
        Inherits Collection(Of Cell)
        Private ReadOnly owner As Node

        Friend Sub New(owner As Node)
            Me.owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Cell)
            MyBase.InsertItem(index, item)
            item.Owner = owner
            owner.CellsChanged()
        End Sub
    End Class

    Public Class NodeConnector
        Public Property LineColor As Color
    End Class

    Public Class TreeNodeMouseEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As Node

        Public Sub New(node As Node)
            Me.Node = node
        End Sub
    End Class

End Namespace
