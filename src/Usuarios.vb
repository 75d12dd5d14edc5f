Imports System.Data.SqlClient

''' <summary>
''' Usuario del sistema: nivel y perfil de ventas de PELDAREX.dbo.Usuarios.
''' </summary>
Public Class Usuarios
    Private _strCon As String
    Private _login As String
    Private _nivel As Integer
    Private _perfil As Integer

    Sub New(ByVal strCon As String)
        _strCon = strCon
    End Sub

    Public Property login() As String
        Get
            Return _login
        End Get
        Set(ByVal Value As String)
            _login = Value
        End Set
    End Property

    Public ReadOnly Property nivel() As Integer
        Get
            Return _nivel
        End Get
    End Property

    Public ReadOnly Property perfil() As Integer
        Get
            Return _perfil
        End Get
    End Property

    ''' <summary>
    ''' Lee el nivel y el perfil de ventas del login. Sin fila quedan en 0.
    ''' </summary>
    Function Leer_Nivel() As Boolean
        ' These are reset first so that a missing row or a failure never leaves the values of an
        ' earlier login.
        _nivel = 0
        _perfil = 0
        Try
            Using con As New SqlConnection(_strCon)
                Dim cmd As New SqlCommand("SELECT nivel, perfilVen FROM PELDAREX.dbo.Usuarios WHERE login = @login", con)
                ' A null login is sent as an empty string, because SqlClient sends no value for a
                ' parameter holding Nothing and the query would fail.
                cmd.Parameters.AddWithValue("@login", If(_login, ""))
                con.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read Then
                    ' A NULL column leaves its value at 0.
                    If Not IsDBNull(dr("nivel")) Then _nivel = dr("nivel")
                    If Not IsDBNull(dr("perfilVen")) Then _perfil = dr("perfilVen")
                    ' This returns while the Using block is open, so the connection is still
                    ' closed on the way out.
                    Return True
                End If
            End Using
        Catch ex As Exception
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), "Usuarios.Leer_Nivel", False, MessageBoxIcon.Error, "Usuarios", True)
        End Try
        ' False means either no matching row or a logged error, and callers cannot tell the two
        ' apart.
        Return False
    End Function
End Class
