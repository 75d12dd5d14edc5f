''' <summary>
''' Builds a connection string for the chosen database and stores it in StrCon.
''' </summary>
Public Class ClsConexion
    Public SQL_SERVIDOR As String

    Public Sub BDD_(ByVal BDD As String)
        ' Server and credentials come from mi_Servidor, usuario and pass; Connect Timeout is 100
        ' seconds.
        StrCon = "Data Source=" & mi_Servidor & ";Initial Catalog=" & BDD & ";Persist Security Info=False;User ID=" + usuario & ";Password=" & pass & ";Connect Timeout=100"
    End Sub
End Class
