''' <summary>
''' Globos de Mensaje_Balloom: título msjballoon1, texto msjballoon2 y el icono de su tipo. El tamaño se fija al
''' crearlos porque Mensaje_Balloom los ubica según Width y Height.
''' </summary>
Public MustInherit Class BalloonMensaje
    Inherits DevComponents.DotNetBar.Balloon

    Protected Sub New(ByVal icono As Icon)
        Me.Size = New Size(300, 110)
        Me.CaptionText = msjballoon1
        Me.Text = msjballoon2
        Me.CaptionIcon = icono.ToBitmap
    End Sub
End Class

Public Class BalloonInfo
    Inherits BalloonMensaje
    Public Sub New()
        MyBase.New(SystemIcons.Information)
    End Sub
End Class

Public Class BalloonAlert
    Inherits BalloonMensaje
    Public Sub New()
        MyBase.New(SystemIcons.Warning)
    End Sub
End Class

Public Class BalloonError
    Inherits BalloonMensaje
    Public Sub New()
        MyBase.New(SystemIcons.Error)
    End Sub
End Class

Public Class BalloonCierre
    Inherits BalloonMensaje
    Public Sub New()
        MyBase.New(SystemIcons.Application)
    End Sub
End Class
