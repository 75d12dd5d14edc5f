' Stand-in for DevComponents DotNetBar: forms, message box, balloon, label and style.
Namespace DevComponents.DotNetBar

    Public Class Office2007Form
        Inherits Form
        Public Property EnableGlass As Boolean
    End Class

    Public NotInheritable Class MessageBoxEx
        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            ' This uses the standard WinForms MessageBox, so the dialog looks like the system one,
            ' not DotNetBar's styled box.
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon, defaultButton)
        End Function
    End Class

    Public Enum eAlertAnimation
        BottomToTop
    End Enum

    Public Enum eCornerType
        Square
    End Enum

    Public Class ElementStyle
        Public Property [Class] As String
        Public Property CornerType As eCornerType
        Public Property Name As String
        Public Property TextColor As Color
        Public Property Font As Font
    End Class

    Public Class LabelX
        Inherits Label
        Public ReadOnly Property BackgroundStyle As New ElementStyle
    End Class

    ' A borderless topmost window painting CaptionIcon, CaptionText and Text; <b> markup is drawn bold.
    Public Class Balloon
        Inherits Form
        Private takeFocus As Boolean = True
        Private WithEvents closer As New Timer

        Public Property CaptionText As String = ""
        Public Property CaptionIcon As Image
        Public Property AutoClose As Boolean
        Public Property AutoCloseTimeOut As Integer
        ''' <summary>
        ''' Both animation settings are stored but never read, so the balloon appears at once,
        ''' without DotNetBar's animation.
        ''' </summary>
        Public Property AlertAnimation As eAlertAnimation
        Public Property AlertAnimationDuration As Integer

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            ShowInTaskbar = False
            TopMost = True
            BackColor = Color.LightYellow
            DoubleBuffered = True
            Size = New Size(300, 110)
        End Sub

        Public Overloads Sub Show(activate As Boolean)
            takeFocus = activate
            Enabled = activate ' Mono focuses a shown form that can take the focus
            Show()
            If AutoClose Then
                closer.Interval = Math.Max(1, AutoCloseTimeOut * 1000)
                closer.Start()
            End If
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return Not takeFocus
            End Get
        End Property

        Private Sub closer_Tick(sender As Object, e As EventArgs) Handles closer.Tick
            closer.Stop()
            Enabled = True ' Mono ignores Close on a disabled form
            Close()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics, x = 8
            g.DrawRectangle(SystemPens.ControlDark, 0, 0, Width - 1, Height - 1)
            If CaptionIcon IsNot Nothing Then
                g.DrawImage(CaptionIcon, 8, 8, 32, 32)
                x = 48
            End If
            DrawMarkup(g, CaptionText, New Rectangle(x, 8, Width - x - 8, 32), TextFormatFlags.VerticalCenter)
            DrawMarkup(g, Text, New Rectangle(x, 46, Width - x - 8, Height - 54), TextFormatFlags.Top)
        End Sub

        Private Sub DrawMarkup(g As Graphics, s As String, r As Rectangle, align As TextFormatFlags)
            s = If(s, "")
            ' One <b> anywhere makes the whole string bold, and any other tag stays in the text,
            ' whereas DotNetBar markup bolds only the tagged span.
            Dim f = If(s.Contains("<b>"), New Font(Font, FontStyle.Bold), Font)
            TextRenderer.DrawText(g, s.Replace("<b>", "").Replace("</b>", ""), f, r, ForeColor,
                                  align Or TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

End Namespace
