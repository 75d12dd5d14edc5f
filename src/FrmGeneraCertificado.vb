Imports System.Data.SqlClient

Public Class FrmGeneraCertificado
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Último correlativo de addCalidadEnc; 0 cuando no hay certificados.
    ''' </summary>
    Public Shared Function UltimoCorrelativo() As Long
        Using con As New SqlConnection(StrCon)
            Dim cmd As New SqlCommand("SELECT MAX(correlativo) FROM addCalidadEnc", con)
            con.Open()
            Dim valor As Object = cmd.ExecuteScalar()
            ' MAX over an empty table still returns one row holding NULL, which becomes 0. Errors
            ' here are not caught and reach the caller.
            If IsDBNull(valor) Then Return 0
            Return valor
        End Using
    End Function
End Class
