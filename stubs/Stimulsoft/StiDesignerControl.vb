' Stand-in for Stimulsoft Reports: the designer control (toolbar, data list, template editor).
Namespace Stimulsoft.Report.Design

    Public Class StiDesignerControl
        Inherits UserControl
        Public Property ShowToolbarDockStyle As Boolean
        Public Property ShowToolbarTools As Boolean
        Private _report As StiReport
        Private ReadOnly bar As New ToolStrip With {.Dock = DockStyle.Top}
        Private WithEvents tree As New TreeView With {.Dock = DockStyle.Left, .Width = 220}
        Private WithEvents editor As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .AcceptsReturn = True, .AcceptsTab = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 10)}
        Private WithEvents frm As Form
        Private showing As Boolean

        Public Sub New()
            ' Processed in the event arguments is never read here. When no handler loads or saves
            ' anything, no file dialog follows, unlike the Stimulsoft designer, which opens one.
            bar.Items.Add("Open", Nothing, Sub()
                                               StiOptions.Engine.GlobalEvents.OnLoading(Me, New StiLoadingObjectEventArgs)
                                               Report = _report
                                           End Sub)
            bar.Items.Add("Save", Nothing, Sub() StiOptions.Engine.GlobalEvents.OnSaving(Me, New StiSavingObjectEventArgs))
            Controls.AddRange({editor, tree, bar})
            Report = Nothing
        End Sub

        Public Property Report As StiReport
            Get
                Return _report
            End Get
            Set(value As StiReport)
                _report = value
                showing = True
                editor.Text = If(value Is Nothing, "", value.Template)
                showing = False
                editor.Enabled = value IsNot Nothing
                tree.Nodes.Clear()
                If value Is Nothing OrElse value.Data Is Nothing Then Return
                For Each t As DataTable In value.Data.Tables
                    Dim n = tree.Nodes.Add(t.TableName)
                    For Each c As DataColumn In t.Columns
                        n.Nodes.Add(c.ColumnName).Tag = "{" & t.TableName & "." & c.ColumnName & "}"
                    Next
                Next
                tree.ExpandAll()
            End Set
        End Property

        Private Sub editor_TextChanged(sender As Object, e As EventArgs) Handles editor.TextChanged
            If Not showing AndAlso _report IsNot Nothing Then _report.Template = editor.Text
        End Sub

        Private Sub tree_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tree.NodeMouseDoubleClick
            If e.Node.Tag IsNot Nothing AndAlso editor.Enabled Then editor.SelectedText = e.Node.Tag
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            frm = ParentForm
        End Sub

        Private Sub frm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles frm.FormClosing
            Dim c As New CancelEventArgs(e.Cancel)
            StiOptions.Engine.GlobalEvents.OnClosing(Me, c)
            e.Cancel = c.Cancel
        End Sub
    End Class

End Namespace
