Public Class ClsPlandeCuentas
    ''' <summary>
    ''' Database helper created once in the constructor. Every query and statement goes through it,
    ''' and the read methods call CerrarBD after closing their reader.
    ''' </summary>
    Dim _bd As BD
    ''' <summary>
    ''' Picks UPDATE or INSERT in Grabar and Grabar_IFRS. Leer, Leer_IFRS, Uso and Existen change
    ''' it, and both save methods read this one flag. So a Leer on conPlanCuentas followed by
    ''' Grabar_IFRS chooses its statement from the conPlanCuentas lookup. The flag starts False, so
    ''' an object that was never read inserts on its first save.
    ''' </summary>
    Dim _isondatabase As Boolean

    Private _periodo As Integer
    Private _cuenta As String
    Private _descripcion As String
    Private _marcaCtacte As Integer
    Private _marcaDocumento As Integer
    Private _marcaItem As Integer
    Private _marcaMoneda As Integer
    Private _marcaNegocio As Integer
    Private _marcaFlujo As Integer
    Private _tipoAnalisis As Integer
    Private _ifrs As String
    Private _clasForm1847 As String
    Private _codForm22 As String
    Private _naturaleza As Integer
    Private _clase As Integer
    Private _subclase As Integer
    Private _imputacion As Integer
    ''' <summary>
    ''' Leer never fills the four audit fields. They hold only what the caller sets, and of them
    ''' only Loging and Logmod reach the database.
    ''' </summary>
    Private _loging As String
    Private _fecing As Date
    Private _logmod As String
    Private _fecmod As Date


    ''' <summary>
    ''' Only builds the helper and loads no row. For an existing account, set Cuenta and Periodo and
    ''' call Leer before relying on the other properties.
    ''' </summary>
    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub
    Public Overridable Property Periodo() As Integer
        Get
            Return _periodo
        End Get
        Set(ByVal value As Integer)
            _periodo = value
        End Set
    End Property
    Public Overridable Property Cuenta() As String
        Get
            Return _cuenta
        End Get
        Set(ByVal value As String)
            _cuenta = value
        End Set
    End Property
    Public Overridable Property Descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    Public Overridable Property MarcaCtacte() As Integer
        Get
            Return _marcaCtacte
        End Get
        Set(ByVal value As Integer)
            _marcaCtacte = value
        End Set
    End Property
    Public Overridable Property MarcaDocumento() As Integer
        Get
            Return _marcaDocumento
        End Get
        Set(ByVal value As Integer)
            _marcaDocumento = value
        End Set
    End Property
    Public Overridable Property MarcaItem() As Integer
        Get
            Return _marcaItem
        End Get
        Set(ByVal value As Integer)
            _marcaItem = value
        End Set
    End Property
    Public Overridable Property MarcaMoneda() As Integer
        Get
            Return _marcaMoneda
        End Get
        Set(ByVal value As Integer)
            _marcaMoneda = value
        End Set
    End Property
    Public Overridable Property MarcaNegocio() As Integer
        Get
            Return _marcaNegocio
        End Get
        Set(ByVal value As Integer)
            _marcaNegocio = value
        End Set
    End Property
    Public Overridable Property marcaFlujo() As Integer
        Get
            Return _marcaFlujo
        End Get
        Set(ByVal value As Integer)
            _marcaFlujo = value
        End Set
    End Property
    Public Overridable Property TipoAnalisis() As Integer
        Get
            Return _tipoAnalisis
        End Get
        Set(ByVal value As Integer)
            _tipoAnalisis = value
        End Set
    End Property
    Public Overridable Property Ifrs() As String
        Get
            Return _ifrs
        End Get
        Set(ByVal value As String)
            _ifrs = value
        End Set
    End Property
    Public Overridable Property ClasForm1847() As String
        Get
            Return _clasForm1847
        End Get
        Set(ByVal value As String)
            _clasForm1847 = value
        End Set
    End Property
    Public Overridable Property CodForm22() As String
        Get
            Return _codForm22
        End Get
        Set(ByVal value As String)
            _codForm22 = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by a plain Integer, so the getter never returns Nothing. An unset value, or Nothing,
    ''' reads as 0.
    ''' </summary>
    Public Overridable Property Naturaleza() As Integer?
        Get
            Return _naturaleza
        End Get
        Set(ByVal value As Integer?)
            _naturaleza = If(value, 0)
        End Set
    End Property
    Public Overridable Property Clase() As Integer?
        Get
            Return _clase
        End Get
        Set(ByVal value As Integer?)
            _clase = If(value, 0)
        End Set
    End Property
    Public Overridable Property Subclase() As Integer?
        Get
            Return _subclase
        End Get
        Set(ByVal value As Integer?)
            _subclase = If(value, 0)
        End Set
    End Property
    Public Overridable Property Imputacion() As Integer?
        Get
            Return _imputacion
        End Get
        Set(ByVal value As Integer?)
            _imputacion = If(value, 0)
        End Set
    End Property
    Public Overridable Property Loging() As String
        Get
            Return _loging
        End Get
        Set(ByVal value As String)
            _loging = value
        End Set
    End Property
    Public Overridable Property Fecing() As Date
        Get
            Return _fecing
        End Get
        Set(ByVal value As Date)
            _fecing = value
        End Set
    End Property
    Public Overridable Property Logmod() As String
        Get
            Return _logmod
        End Get
        Set(ByVal value As String)
            _logmod = value
        End Set
    End Property
    Public Overridable Property Fecmod() As Date
        Get
            Return _fecmod
        End Get
        Set(ByVal value As Date)
            _fecmod = value
        End Set
    End Property
    ''' <summary>
    ''' Looks up the conPlanCuentas row keyed by Cuenta and Periodo, copies its non-NULL columns
    ''' into the fields, and records whether the row exists. Returns True when a row is found. Set
    ''' Cuenta and Periodo first, since they are the only inputs to the query.
    ''' </summary>
    Public Function Leer() As Boolean
        Dim _filas As Boolean
        Dim Sql As String
        Dim oDataReader As SqlClient.SqlDataReader

        Sql = " SELECT * FROM conPlanCuentas "
        ' SqlTexto doubles embedded quotes so the value stays inside the literal. With Cuenta
        ' "1101" and Periodo 7 the filter reads WHERE cuenta = '1101' AND periodo = 7.
        Sql += " WHERE cuenta  = '" & SqlTexto(_cuenta) & "'"
        Sql += " AND   periodo = " & _periodo.ToString

        oDataReader = _bd.obtenerDatos(Sql)

        ' Only the first row is read. Any further rows for the same key are ignored.
        If oDataReader.Read Then
            ' A NULL column leaves the field at its previous value rather than clearing it.
            If Not IsDBNull(oDataReader("descripcion")) Then
                _descripcion = oDataReader("descripcion")
            End If
            If Not IsDBNull(oDataReader("marcaCtacte")) Then
                ' The reader returns Object, and the assignment converts it to the Integer field
                ' implicitly, so a value that cannot convert throws here.
                _marcaCtacte = oDataReader("marcaCtacte")
            End If
            If Not IsDBNull(oDataReader("marcaDocumento")) Then
                _marcaDocumento = oDataReader("marcaDocumento")
            End If
            If Not IsDBNull(oDataReader("marcaItem")) Then
                _marcaItem = oDataReader("marcaItem")
            End If
            If Not IsDBNull(oDataReader("marcaMoneda")) Then
                _marcaMoneda = oDataReader("marcaMoneda")
            End If
            If Not IsDBNull(oDataReader("marcaNegocio")) Then
                _marcaNegocio = oDataReader("marcaNegocio")
            End If
            If Not IsDBNull(oDataReader("marcaFlujo")) Then
                _marcaFlujo = oDataReader("marcaFlujo")
            End If
            If Not IsDBNull(oDataReader("tipoAnalisis")) Then
                _tipoAnalisis = oDataReader("tipoAnalisis")
            End If
            If Not IsDBNull(oDataReader("Ifrs")) Then
                _ifrs = oDataReader("Ifrs")
            End If

            If Not IsDBNull(oDataReader("clasForm1847")) Then
                _clasForm1847 = oDataReader("clasForm1847")
            End If
            If Not IsDBNull(oDataReader("codForm22")) Then
                _codForm22 = oDataReader("codForm22")
            End If

            If Not IsDBNull(oDataReader("naturaleza")) Then
                _naturaleza = oDataReader("naturaleza")
            End If
            If Not IsDBNull(oDataReader("clase")) Then
                _clase = oDataReader("clase")
            End If

            If Not IsDBNull(oDataReader("subclase")) Then
                _subclase = oDataReader("subclase")
            End If

            If Not IsDBNull(oDataReader("imputacion")) Then
                _imputacion = oDataReader("imputacion")
            End If

            ' The return value and the save flag are set together, so a following Grabar issues an
            ' UPDATE for this key.
            _filas = True

            _isondatabase = True
        Else
            _isondatabase = False
            _filas = False
        End If

        ' The reader is closed before the helper is told to close the connection.
        oDataReader.Close()

        _bd.CerrarBD()

        Return _filas

    End Function
    ''' <summary>
    ''' Only checks whether conPlanIFRS has a row for Cuenta and Periodo. No column is copied, so
    ''' the properties keep whatever Leer or the caller put there. The result reaches Grabar_IFRS
    ''' through the shared flag.
    ''' </summary>
    Public Function Leer_IFRS() As Boolean
        Dim _filas As Boolean
        Dim Sql As String
        Dim oDataReader As SqlClient.SqlDataReader

        Sql = " SELECT * FROM conPlanIFRS WHERE "
        Sql += "     cuenta = '" & SqlTexto(_cuenta) & "'"
        Sql += " AND periodo = " & _periodo.ToString

        oDataReader = _bd.obtenerDatos(Sql)

        If oDataReader.Read Then

            _filas = True

            _isondatabase = True
        Else
            _isondatabase = False
            _filas = False
        End If

        oDataReader.Close()

        _bd.CerrarBD()

        Return _filas
    End Function
    ''' <summary>
    ''' Writes the fields to conPlanIFRS using the Grabar column list without marcaFlujo, which this
    ''' statement does not include. Returns False when EjecutarSQL reports failure.
    ''' </summary>
    Public Function Grabar_IFRS() As Boolean

        Dim Sql As String

        ' On UPDATE, logmod comes from the Logmod property, and loging and fecing are left
        ' untouched. On INSERT, the Loging and Logmod properties are used and both dates come from
        ' the server's getdate(). The Fecing and Fecmod properties are never sent.
        If _isondatabase Then
            ' Sql starts as Nothing, and VB string concatenation treats Nothing as empty, so the
            ' first fragment becomes the whole string.
            Sql += " UPDATE conPlanIFRS "
            ' periodo and cuenta are rewritten with the same values the WHERE clause matches, so
            ' the key never changes on this path. Moving an account to another code or period
            ' takes a delete and an insert.
            Sql += "   SET [periodo] = " & _periodo.ToString
            Sql += "  ,[cuenta] = '" & SqlTexto(_cuenta) & "'"
            Sql += "  ,[descripcion] ='" & SqlTexto(_descripcion) & "'"
            Sql += "  ,[marcaCtacte] = " & _marcaCtacte.ToString
            Sql += "  ,[marcaDocumento] = " & _marcaDocumento.ToString
            Sql += "  ,[marcaItem] = " & _marcaItem.ToString
            Sql += "  ,[marcaMoneda] =" & _marcaMoneda.ToString
            Sql += "  ,[marcaNegocio] = " & _marcaNegocio.ToString
            Sql += "  ,[tipoAnalisis] = " & _tipoAnalisis.ToString
            Sql += "  ,[Ifrs] = '" & SqlTexto(_ifrs) & "'"
            Sql += "  ,[ClasForm1847] = '" & SqlTexto(_clasForm1847) & "'"
            ' Reads through the CodForm22 property rather than the field, so an override of that
            ' getter changes what is stored.
            Sql += "  ,[CodForm22] = '" & SqlTexto(CodForm22) & "'"
            ' Naturaleza through Imputacion are stored as plain Integers, so an unset or Nothing
            ' value is written as 0.
            Sql += "  ,[Naturaleza] = " & _naturaleza
            Sql += "  ,[Clase] = " & _clase
            Sql += "  ,[Subclase] = " & _subclase
            Sql += "  ,[Imputacion] = " & _imputacion
            Sql += "  ,[logmod] = '" & SqlTexto(_logmod) & "'"
            Sql += "  ,[fecmod] =" & "getdate()"
            ' The filter uses the current key. If that key matches no row in the table, the UPDATE
            ' touches no row.
            Sql += "    WHERE cuenta = '" & SqlTexto(_cuenta) & "'"
            Sql += "    AND periodo= " & _periodo
        Else
            ' The value list must match this column list position by position. A new column has to
            ' be added at the same place in both lists.
            Sql += " INSERT INTO [conPlanIFRS]"
            Sql += " ([periodo]"
            Sql += " ,[cuenta]"
            Sql += " ,[descripcion]"
            Sql += " ,[marcaCtacte]"
            Sql += " ,[marcaDocumento]"
            Sql += " ,[marcaItem]"
            Sql += " ,[marcaMoneda]"
            Sql += " ,[marcaNegocio]"
            Sql += " ,[tipoAnalisis]"
            Sql += " ,[Ifrs]"
            Sql += " ,[ClasForm1847]"
            Sql += " ,[CodForm22]"
            Sql += " ,[Naturaleza]"
            Sql += " ,[Clase]"
            Sql += " ,[Subclase]"
            Sql += " ,[Imputacion]"
            Sql += " ,[loging]"
            Sql += " ,[fecing]"
            Sql += " ,[logmod]"
            Sql += " ,[fecmod])"
            Sql += " VALUES("
            Sql += _periodo.ToString
            Sql += ", '" & SqlTexto(_cuenta) & "'"
            Sql += ",'" & SqlTexto(_descripcion) & "'"
            Sql += " ," & _marcaCtacte.ToString
            Sql += " ," & _marcaDocumento.ToString
            Sql += " ," & _marcaItem.ToString
            Sql += " ," & _marcaMoneda.ToString
            Sql += " ," & _marcaNegocio.ToString
            Sql += " ," & _tipoAnalisis.ToString
            Sql += " ,'" & SqlTexto(_ifrs) & "'"
            Sql += " ,'" & SqlTexto(_clasForm1847) & "'"
            Sql += " ,'" & SqlTexto(_codForm22) & "'"
            Sql += " ," & _naturaleza.ToString
            Sql += " ," & _clase.ToString
            Sql += " ," & _subclase.ToString
            Sql += " ," & _imputacion.ToString
            Sql += " ,'" & SqlTexto(_loging) & "'"
            Sql += " ,getdate()"
            Sql += " ,'" & SqlTexto(_logmod) & "'"
            Sql += " ,getdate()"
            Sql += ")"
        End If

        ' A failed statement returns False and leaves the flag as it was.
        If Not _bd.EjecutarSQL(Sql, False, True) Then Return False

        ' After a save, the object counts as stored, so a second Grabar_IFRS call issues an
        ' UPDATE.
        _isondatabase = True

        Return True
    End Function
    ''' <summary>
    ''' Does what Grabar_IFRS does, against conPlanCuentas, and also sends marcaFlujo. Audit
    ''' handling is the same: UPDATE sends only logmod and the server time, and INSERT sends loging
    ''' and logmod with getdate() for both dates. Returns False when EjecutarSQL reports failure,
    ''' with the flag left unchanged.
    ''' </summary>
    Public Function Grabar() As Boolean

        Dim Sql As String

        If _isondatabase Then
            Sql += " UPDATE conPlanCuentas "
            Sql += "   SET [periodo] = " & _periodo.ToString
            Sql += "  ,[cuenta] = '" & SqlTexto(_cuenta) & "'"
            Sql += "  ,[descripcion] ='" & SqlTexto(_descripcion) & "'"
            Sql += "  ,[marcaCtacte] = " & _marcaCtacte.ToString
            Sql += "  ,[marcaDocumento] = " & _marcaDocumento.ToString
            Sql += "  ,[marcaItem] = " & _marcaItem.ToString
            Sql += "  ,[marcaMoneda] =" & _marcaMoneda.ToString
            Sql += "  ,[marcaNegocio] = " & _marcaNegocio.ToString
            Sql += "  ,[marcaFlujo] = " & _marcaFlujo.ToString
            Sql += "  ,[tipoAnalisis] = " & _tipoAnalisis.ToString
            Sql += "  ,[Ifrs] = '" & SqlTexto(_ifrs) & "'"
            Sql += "  ,[ClasForm1847] = '" & SqlTexto(_clasForm1847) & "'"
            Sql += "  ,[CodForm22] = '" & SqlTexto(CodForm22) & "'"
            Sql += "  ,[Naturaleza] = " & _naturaleza
            Sql += "  ,[Clase] = " & _clase
            Sql += "  ,[Subclase] = " & _subclase
            Sql += "  ,[Imputacion] = " & _imputacion
            Sql += "  ,[logmod] = '" & SqlTexto(_logmod) & "'"
            Sql += "  ,[fecmod] =" & "getdate()"
            Sql += "    WHERE cuenta = '" & SqlTexto(_cuenta) & "'"
            Sql += "    AND periodo= " & _periodo
        Else
            Sql += " INSERT INTO [conPlanCuentas]"
            Sql += " ([periodo]"
            Sql += " ,[cuenta]"
            Sql += " ,[descripcion]"
            Sql += " ,[marcaCtacte]"
            Sql += " ,[marcaDocumento]"
            Sql += " ,[marcaItem]"
            Sql += " ,[marcaMoneda]"
            Sql += " ,[marcaNegocio]"
            Sql += " ,[marcaFlujo]"
            Sql += " ,[tipoAnalisis]"
            Sql += " ,[Ifrs]"
            Sql += " ,[ClasForm1847]"
            Sql += " ,[CodForm22]"
            Sql += " ,[Naturaleza]"
            Sql += " ,[Clase]"
            Sql += " ,[Subclase]"
            Sql += " ,[Imputacion]"
            Sql += " ,[loging]"
            Sql += " ,[fecing]"
            Sql += " ,[logmod]"
            Sql += " ,[fecmod])"
            Sql += " VALUES("
            Sql += _periodo.ToString
            Sql += ", '" & SqlTexto(_cuenta) & "'"
            Sql += ",'" & SqlTexto(_descripcion) & "'"
            Sql += " ," & _marcaCtacte.ToString
            Sql += " ," & _marcaDocumento.ToString
            Sql += " ," & _marcaItem.ToString
            Sql += " ," & _marcaMoneda.ToString
            Sql += " ," & _marcaNegocio.ToString
            Sql += " ," & _marcaFlujo.ToString
            Sql += " ," & _tipoAnalisis.ToString
            Sql += " ,'" & SqlTexto(_ifrs) & "'"
            Sql += " ,'" & SqlTexto(_clasForm1847) & "'"
            Sql += " ,'" & SqlTexto(_codForm22) & "'"
            Sql += " ," & _naturaleza.ToString
            Sql += " ," & _clase.ToString
            Sql += " ," & _subclase.ToString
            Sql += " ," & _imputacion.ToString
            Sql += " ,'" & SqlTexto(_loging) & "'"
            Sql += " ,getdate()"
            Sql += " ,'" & SqlTexto(_logmod) & "'"
            Sql += " ,getdate()"
            Sql += ")"
        End If

        If Not _bd.EjecutarSQL(Sql, False, True) Then Return False

        ' Set only after success, so a retry after a failure repeats the same kind of statement.
        _isondatabase = True

        Return True

    End Function

    ''' <summary>
    ''' tipo 1 deletes the account's row for the current period from conPlanCuentas, and any other
    ''' value deletes it from conPlanIFRS. Returns EjecutarSQL's result. The save flag is not
    ''' changed here.
    ''' </summary>
    Public Function Borrar(ByVal tipo As Integer) As Boolean
        Dim Sql As String

        If tipo = 1 Then
            Sql = " DELETE conPlanCuentas "
            Sql += " WHERE  cuenta = '" & SqlTexto(_cuenta) & "'"
            Sql += " AND  periodo = " & _periodo.ToString
        Else
            Sql = " DELETE conPlanIFRS "
            Sql += " WHERE  cuenta = '" & SqlTexto(_cuenta) & "'"
            Sql += " AND  periodo = " & _periodo.ToString
        End If

        Return _bd.EjecutarSQL(Sql, False, True)
    End Function
    ''' <summary>
    ''' Removes the account from conPlanIFRS for every period, because there is no periodo filter.
    ''' Returns the result of EjecutarSQL.
    ''' </summary>
    Public Function Borrar_IFRS() As Boolean
        Dim Sql As String


        Sql = " DELETE conPlanIFRS "
        Sql += " WHERE  cuenta = '" & SqlTexto(_cuenta) & "'"

        Return _bd.EjecutarSQL(Sql, False, True)
    End Function

    ''' <summary>
    ''' Deletes every row, across all accounts and periods, whose Naturaleza equals the current
    ''' value. tipo 1 targets conPlanCuentas and any other value conPlanIFRS. With Naturaleza unset
    ''' the value is 0, so rows with Naturaleza 0 are deleted.
    ''' </summary>
    Public Function Eliminar_Naturaleza(ByVal tipo As Integer) As Boolean
        Dim Sql As String

        ' IIf returns Object, and the assignment converts it back to String. Both branches are
        ' evaluated, which does no harm here because they are literals.
        Sql = IIf(tipo = 1, " DELETE conPlanCuentas ", "DELETE conPlanIFRS ")
        Sql += " WHERE  Naturaleza = " & _naturaleza.ToString

        Return _bd.EjecutarSQL(Sql, False, True)
    End Function
    ''' <summary>
    ''' Narrows the Eliminar_Naturaleza delete to rows that also match Clase, still across every
    ''' account and period. Naturaleza must be set as well as Clase.
    ''' </summary>
    Public Function Eliminar_Clase(ByVal tipo As Integer) As Boolean
        Dim Sql As String

        Sql = IIf(tipo = 1, " DELETE conPlanCuentas ", "DELETE conPlanIFRS ")
        Sql += " WHERE Naturaleza = " & _naturaleza.ToString
        Sql += " AND Clase = " & _clase.ToString

        Return _bd.EjecutarSQL(Sql, False, True)
    End Function
    ''' <summary>
    ''' Narrowest of the three deletes: rows that match Naturaleza, Clase and Subclase together,
    ''' again with no account or period filter.
    ''' </summary>
    Public Function Eliminar_Subclase(ByVal tipo As Integer) As Boolean
        Dim Sql As String

        Sql = IIf(tipo = 1, " DELETE conPlanCuentas ", "DELETE conPlanIFRS ")
        Sql += " WHERE Naturaleza = " & _naturaleza.ToString
        Sql += " AND Clase = " & _clase.ToString
        Sql += " AND SubClase = " & _subclase.ToString

        Return _bd.EjecutarSQL(Sql, False, True)
    End Function


    ''' <summary>
    ''' Reports whether the account is referenced. tipo 1 counts conComprobantes entries for Cuenta
    ''' whose fecha falls in the year given by Periodo. Any other value counts conPlanCuentas rows
    ''' in that period whose Ifrs column equals Cuenta. Returns True when the count is positive.
    ''' </summary>
    Public Function Uso(ByVal tipo As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim oDataReader As SqlClient.SqlDataReader
        Dim Sql As String

        If tipo = 1 Then
            Sql = " SELECT COUNT(numero) as Total FROM conComprobantes WHERE cuenta = '" & SqlTexto(_cuenta) & "'"
            ' A literal 0 is placed in front of the period number, so Periodo 7 produces
            ' year(fecha) =07, which SQL Server reads as the number 7.
            Sql += " AND year(fecha) =0" & _periodo
        Else
            Sql = " SELECT COUNT(*) as Total FROM conPlanCuentas WHERE IFRS = '" & SqlTexto(_cuenta) & "'"
            Sql += " AND PERIODO =0" & _periodo
        End If
        oDataReader = _bd.obtenerDatos(Sql)

        ' COUNT returns one row even when nothing matches, so this test passes and a zero count
        ' leaves the result False.
        If oDataReader.HasRows Then
            oDataReader.Read()
            If oDataReader("Total") > 0 Then
                resultado = True
                ' A positive count also marks the object as stored, so the next Grabar or
                ' Grabar_IFRS issues an UPDATE. A zero count leaves the flag unchanged.
                _isondatabase = True
            End If
        Else
            _isondatabase = False
            resultado = False
        End If

        oDataReader.Close()
        _bd.CerrarBD()

        Return resultado

    End Function
    ''' <summary>
    ''' Returns True when the chosen table holds at least one account. The periodo argument only
    ''' decides whether to filter: 0 means any period, and any other value filters by the Periodo
    ''' property rather than the argument's own number. tipo 1 checks conPlanCuentas and any other
    ''' value conPlanIFRS.
    ''' </summary>
    Public Function Existen(ByVal periodo As Integer, ByVal tipo As Integer) As Boolean

        Dim resultado As Boolean = False
        Dim Sql As String
        Dim oDataReader As SqlClient.SqlDataReader

        If periodo = 0 Then
            Sql = " SELECT top 1 cuenta FROM conPlanCuentas"
        End If
        If tipo = 1 Then
            If periodo = 0 Then
                Sql = " SELECT top 1 cuenta FROM conPlanCuentas"
            Else
                ' top 1 limits the result to a single row, since only whether a row exists
                ' matters.
                Sql = " SELECT top 1 cuenta FROM conPlanCuentas WHERE periodo = " & _periodo
            End If
        Else
            If periodo = 0 Then
                Sql = " SELECT top 1 cuenta FROM conPlanifrs"
            Else
                Sql = " SELECT top 1 cuenta FROM conPlanifrs WHERE periodo = " & _periodo
            End If
        End If
        oDataReader = _bd.obtenerDatos(Sql)


        If oDataReader.HasRows Then
            resultado = True
        Else
            ' An empty result clears the save flag, so a later Grabar inserts. A match leaves the
            ' flag unchanged.
            _isondatabase = False
            resultado = False
        End If

        oDataReader.Close()
        _bd.CerrarBD()

        Return resultado

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a T-SQL string literal, turning a'b
    ''' into a''b. Every text value placed into a statement in this class passes through here.
    ''' </summary>
    Private Shared Function SqlTexto(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

End Class
