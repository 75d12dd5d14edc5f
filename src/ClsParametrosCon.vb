' Keeps one row of accounting parameters from conParametros and the twelve month flags of one year
' from ConPeriodos in private fields, exposed through plain properties and moved to and from the
' database through the _bd object built in New. Leer copies the first conParametros row into the
' fields and records whether a row existed. Grabar then writes every field back, as an UPDATE when
' a row existed and as an INSERT when it did not. Leer_Periodo and Grabar_Periodo follow the same
' read-then-save pattern for the year held in agno, with a separate flag. Callers should therefore
' call Leer, or set agno and call Leer_Periodo, before the matching save; otherwise the save
' inserts a new row.
Imports LannoRia
Imports System.Data.Sql
Imports System.Data.SqlClient
Public Class ClsParametrosCon
    Dim _largo_Nat As Integer
    ''' <summary>
    ''' The integer fields, these lengths and the IFRS set below plus foliacion, periodo, mes and
    ''' fechaFija, are written by Grabar as bare numbers through CStr, so they never pass through
    ''' the quote doubling that every String field gets.
    ''' </summary>
    Dim _largo_Cla As Integer
    Dim _largo_Sub As Integer
    Dim _largo_Cta As Integer
    Dim _largo_Nat_IFRS As Integer
    Dim _largo_Cla_IFRS As Integer
    Dim _largo_Sub_IFRS As Integer
    Dim _largo_Cta_IFRS As Integer

    Dim _foliacion As Integer
    Dim _fechaFija As Integer
    Dim _periodo As Integer
    Dim _mes As Integer
    ''' <summary>
    ''' Kept as text rather than Date. Leer stores the column value converted to String, the Fecha
    ''' property converts with CDate and CStr, and Grabar sends the text inside quotes.
    ''' </summary>
    Dim _fecha As String
    Dim _version As String
    ''' <summary>
    ''' These eight compra fields and the eight venta fields below map one-to-one onto same-named
    ''' conParametros columns. Leer loads them and Grabar saves them as quoted text after TextoSQL,
    ''' in the same position in the UPDATE and the INSERT.
    ''' </summary>
    Dim _afedefcompra As String
    Dim _exedefcompra As String
    Dim _ivadefcompra As String
    Dim _adidefcompra As String
    Dim _espdefcompra As String
    Dim _retdefcompra As String
    Dim _recdefcompra As String
    Dim _totDefcompra As String

    Dim _afedefventa As String
    Dim _exedefventa As String
    Dim _ivadefventa As String
    Dim _adidefventa As String
    Dim _espdefventa As String
    Dim _retdefventa As String
    Dim _recdefventa As String
    Dim _totDefventa As String

    'honorarios
    Dim _honctabruto As String
    Dim _honctaretencion As String
    Dim _honctaliquido As String

    Dim _cyvconiva As String 'Cuadratura y verificacion forzada (0,1)
    Dim _ctacentralizacion As String
    ''' <summary>
    ''' The twelve month flags describe the single ConPeriodos row for the year in _agno.
    ''' Leer_Periodo fills them from columns mes01 to mes12, and Grabar_Periodo writes them back as
    ''' 1 or 0.
    ''' </summary>
    Dim _mes01 As Boolean
    Dim _mes02 As Boolean
    Dim _mes03 As Boolean
    Dim _mes04 As Boolean
    Dim _mes05 As Boolean
    Dim _mes06 As Boolean
    Dim _mes07 As Boolean
    Dim _mes08 As Boolean
    Dim _mes09 As Boolean
    Dim _mes10 As Boolean
    Dim _mes11 As Boolean
    Dim _mes12 As Boolean
    ''' <summary>
    ''' Used as text both as the filter in Leer_Periodo and the UPDATE of Grabar_Periodo and as the
    ''' año value of a new row, so the same string must be used for reading and saving one year.
    ''' </summary>
    Dim _agno As String
    Dim _cred_proporcional As String
    ''' <summary>
    ''' Created once in New and shared by every read and save in the class; all queries here go
    ''' through it.
    ''' </summary>
    Dim _bd As BD
    ''' <summary>
    ''' True once Leer found a conParametros row or Grabar succeeded, and decides whether Grabar
    ''' builds an UPDATE or an INSERT. It starts False, so a Grabar without an earlier successful
    ''' Leer inserts.
    ''' </summary>
    Dim _isondatabase As Boolean
    ''' <summary>
    ''' Plays the same role for ConPeriodos. Leer_Periodo and a successful Grabar_Periodo set it,
    ''' and it picks UPDATE or INSERT for the year in _agno independently of _isondatabase.
    ''' </summary>
    Dim _periodoondatabase As Boolean

    Friend directorio3 As String
    'Nuevo campo para ver la casilla de verificacion de arrastre sin derecho a crédito
    Dim _sinderechocreditocheck As String

    '1.0.4
    Dim _cyvCentporDocumento As String

    ''' <summary>
    ''' Only the _bd object is created here. Every other field keeps its default of 0, False or
    ''' Nothing until Leer, Leer_Periodo or a setter assigns it.
    ''' </summary>
    Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    ''' <summary>
    ''' The properties from here to ctacentralizacion only wrap their fields. A value set through
    ''' them reaches the database only when Grabar runs, and a later Leer replaces it with the
    ''' stored value where that column is not NULL.
    ''' </summary>
    Public Overridable Property Largo_cla() As Integer
        Get
            Return Me._largo_Cla
        End Get
        Set(ByVal Value As Integer)
            Me._largo_Cla = Value
        End Set
    End Property
    Public Overridable Property Largo_sub() As Integer
        Get
            Return Me._largo_Sub
        End Get
        Set(ByVal Value As Integer)
            Me._largo_Sub = Value
        End Set
    End Property
    Public Overridable Property Largo_cta() As Integer
        Get
            Return Me._largo_Cta
        End Get
        Set(ByVal Value As Integer)
            Me._largo_Cta = Value
        End Set
    End Property

    Public Overridable Property Largo_cla_IFRS() As Integer
        Get
            Return Me._largo_Cla_IFRS
        End Get
        Set(ByVal Value As Integer)
            Me._largo_Cla_IFRS = Value
        End Set
    End Property
    Public Overridable Property Largo_sub_IFRS() As Integer
        Get
            Return Me._largo_Sub_IFRS
        End Get
        Set(ByVal Value As Integer)
            Me._largo_Sub_IFRS = Value
        End Set
    End Property
    Public Overridable Property Largo_cta_IFRS() As Integer
        Get
            Return Me._largo_Cta_IFRS
        End Get
        Set(ByVal Value As Integer)
            Me._largo_Cta_IFRS = Value
        End Set
    End Property

    Public Overridable Property Foliacion() As Integer
        Get
            Return Me._foliacion
        End Get
        Set(ByVal Value As Integer)
            Me._foliacion = Value
        End Set
    End Property
    Public Overridable Property Version() As String
        Get
            Return Me._version
        End Get
        Set(ByVal Value As String)
            Me._version = Value
        End Set
    End Property
    Public Overridable Property Periodo() As Integer
        Get
            Return Me._periodo
        End Get
        Set(ByVal Value As Integer)
            Me._periodo = Value
        End Set
    End Property
    Public Overridable Property Mes() As Integer
        Get
            Return Me._mes
        End Get
        Set(ByVal Value As Integer)
            Me._mes = Value
        End Set
    End Property
    Public Overridable Property FechaFija() As Integer
        Get
            Return Me._fechaFija
        End Get
        Set(ByVal Value As Integer)
            Me._fechaFija = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter converts with CStr and the getter with CDate, both using the current culture. A
    ''' date set and read back on the same machine round-trips, and the text Grabar later saves is
    ''' in that culture's date format.
    ''' </summary>
    Public Overridable Property Fecha() As Date
        Get
            Return CDate(Me._fecha)
        End Get
        Set(ByVal Value As Date)
            Me._fecha = CStr(Value)
        End Set
    End Property
    Public Overridable Property Afedefcompra() As String
        Get
            Return Me._afedefcompra
        End Get
        Set(ByVal Value As String)
            Me._afedefcompra = Value
        End Set
    End Property
    Public Overridable Property Exedefcompra() As String
        Get
            Return Me._exedefcompra
        End Get
        Set(ByVal Value As String)
            Me._exedefcompra = Value
        End Set
    End Property
    Public Overridable Property Ivadefcompra() As String
        Get
            Return Me._ivadefcompra
        End Get
        Set(ByVal Value As String)
            Me._ivadefcompra = Value
        End Set
    End Property
    Public Overridable Property Adidefcompra() As String
        Get
            Return Me._adidefcompra
        End Get
        Set(ByVal Value As String)
            Me._adidefcompra = Value
        End Set
    End Property
    Public Overridable Property Espdefcompra() As String
        Get
            Return Me._espdefcompra
        End Get
        Set(ByVal Value As String)
            Me._espdefcompra = Value
        End Set
    End Property
    Public Overridable Property Retdefcompra() As String
        Get
            Return Me._retdefcompra
        End Get
        Set(ByVal Value As String)
            Me._retdefcompra = Value
        End Set
    End Property
    Public Overridable Property Recdefcompra() As String
        Get
            Return Me._recdefcompra
        End Get
        Set(ByVal Value As String)
            Me._recdefcompra = Value
        End Set
    End Property
    Public Overridable Property TotDefcompra() As String
        Get
            Return Me._totDefcompra
        End Get
        Set(ByVal Value As String)
            Me._totDefcompra = Value
        End Set
    End Property
    Public Overridable Property Afedefventa() As String
        Get
            Return Me._afedefventa
        End Get
        Set(ByVal Value As String)
            Me._afedefventa = Value
        End Set
    End Property
    Public Overridable Property Exedefventa() As String
        Get
            Return Me._exedefventa
        End Get
        Set(ByVal Value As String)
            Me._exedefventa = Value
        End Set
    End Property

    Public Overridable Property Ivadefventa() As String
        Get
            Return Me._ivadefventa
        End Get
        Set(ByVal Value As String)
            Me._ivadefventa = Value
        End Set
    End Property
    Public Overridable Property Adidefventa() As String
        Get
            Return Me._adidefventa
        End Get
        Set(ByVal Value As String)
            Me._adidefventa = Value
        End Set
    End Property
    Public Overridable Property Espdefventa() As String
        Get
            Return Me._espdefventa
        End Get
        Set(ByVal Value As String)
            Me._espdefventa = Value
        End Set
    End Property
    Public Overridable Property Retdefventa() As String
        Get
            Return Me._retdefventa
        End Get
        Set(ByVal Value As String)
            Me._retdefventa = Value
        End Set
    End Property
    Public Overridable Property Recdefventa() As String
        Get
            Return Me._recdefventa
        End Get
        Set(ByVal Value As String)
            Me._recdefventa = Value
        End Set
    End Property
    Public Overridable Property TotDefventa() As String
        Get
            Return Me._totDefventa
        End Get
        Set(ByVal Value As String)
            Me._totDefventa = Value
        End Set
    End Property
    Public Overridable Property cyvconiva() As String
        Get
            Return Me._cyvconiva
        End Get
        Set(ByVal Value As String)
            Me._cyvconiva = Value
        End Set
    End Property
    Public Overridable Property ctacentralizacion() As String
        Get
            Return Me._ctacentralizacion
        End Get
        Set(ByVal Value As String)
            Me._ctacentralizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Leer_Periodo or Grabar_Periodo, since both use it as the year key for
    ''' ConPeriodos; changing it between the two moves the save to a different year.
    ''' </summary>
    Property agno() As String
        Get
            Return _agno
        End Get
        Set(ByVal Value As String)
            _agno = Value
        End Set
    End Property
    Property mes01() As Boolean
        Get
            Return _mes01
        End Get
        Set(ByVal Value As Boolean)
            _mes01 = Value
        End Set
    End Property

    Property mes02() As Boolean
        Get
            Return _mes02
        End Get
        Set(ByVal Value As Boolean)
            _mes02 = Value
        End Set
    End Property

    Property mes03() As Boolean
        Get
            Return _mes03
        End Get
        Set(ByVal Value As Boolean)
            _mes03 = Value
        End Set
    End Property

    Property mes04() As Boolean
        Get
            Return _mes04
        End Get
        Set(ByVal Value As Boolean)
            _mes04 = Value
        End Set
    End Property

    Property mes05() As Boolean
        Get
            Return _mes05
        End Get
        Set(ByVal Value As Boolean)
            _mes05 = Value
        End Set
    End Property

    Property mes06() As Boolean
        Get
            Return _mes06
        End Get
        Set(ByVal Value As Boolean)
            _mes06 = Value
        End Set
    End Property

    Property mes07() As Boolean
        Get
            Return _mes07
        End Get
        Set(ByVal Value As Boolean)
            _mes07 = Value
        End Set
    End Property

    Property mes08() As Boolean
        Get
            Return _mes08
        End Get
        Set(ByVal Value As Boolean)
            _mes08 = Value
        End Set
    End Property

    Property mes09() As Boolean
        Get
            Return _mes09
        End Get
        Set(ByVal Value As Boolean)
            _mes09 = Value
        End Set
    End Property
    Property mes10() As Boolean
        Get
            Return _mes10
        End Get
        Set(ByVal Value As Boolean)
            _mes10 = Value
        End Set
    End Property

    Property mes11() As Boolean
        Get
            Return _mes11
        End Get
        Set(ByVal Value As Boolean)
            _mes11 = Value
        End Set
    End Property

    Property mes12() As Boolean
        Get
            Return _mes12
        End Get
        Set(ByVal Value As Boolean)
            _mes12 = Value
        End Set
    End Property

    Property cred_proporcional() As String
        Get
            Return _cred_proporcional
        End Get
        Set(ByVal Value As String)
            _cred_proporcional = Value
        End Set
    End Property

    Property sinderechocreditocheck() As String
        Get
            Return _sinderechocreditocheck
        End Get
        Set(ByVal value As String)
            _sinderechocreditocheck = value
        End Set
    End Property

    Property cyvCentporDocumento() As String
        Get
            Return _cyvCentporDocumento
        End Get
        Set(ByVal value As String)
            _cyvCentporDocumento = value
        End Set
    End Property

    '-----------honorarios
    Property honctabruto() As String
        Get
            Return _honctabruto
        End Get
        Set(ByVal Value As String)
            _honctabruto = Value
        End Set
    End Property

    Property honctaretencion() As String
        Get
            Return _honctaretencion
        End Get
        Set(ByVal Value As String)
            _honctaretencion = Value
        End Set
    End Property

    Property honctaliquido() As String
        Get
            Return _honctaliquido
        End Get
        Set(ByVal Value As String)
            _honctaliquido = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs a SELECT over all conParametros columns and, if the reader holds a row, copies the
    ''' first row into the fields; any further rows are ignored. Returns True only when a row was
    ''' read. That row also sets _isondatabase, so a following Grabar updates instead of inserting.
    ''' </summary>
    Function Leer() As Boolean
        Dim ret As Boolean = False
        Dim dr As SqlDataReader
        Dim strSQL As String
        Dim bCampo As Boolean
        ' Reset before the query so that a call that finds no row leaves Grabar on the INSERT
        ' path, even if an earlier Leer had found one.
        _isondatabase = False
        strSQL = " SELECT * FROM conParametros "
        dr = _bd.obtenerDatos(strSQL)
        ' When obtenerDatos gives back Nothing, nothing is read or closed and the method returns
        ' False with the flag still False.
        If Not IsNothing(dr) Then
            If dr.Read Then
                ' Each column is copied only when it is not NULL. A NULL column leaves the field
                ' with whatever it already held (its default, a setter's value or an earlier
                ' Leer's value) instead of clearing it. Every assignment relies on implicit
                ' conversion from the column value to the field's type.
                bCampo = Not IsDBNull(dr("largo_Cla"))
                If bCampo Then Me._largo_Cla = dr("largo_Cla")
                bCampo = Not IsDBNull(dr("largo_Sub"))
                If bCampo Then Me._largo_Sub = dr("largo_Sub")
                bCampo = Not IsDBNull(dr("largo_Cta"))
                If bCampo Then Me._largo_Cta = dr("largo_Cta")

                bCampo = Not IsDBNull(dr("largo_Cla_IFRS"))
                If bCampo Then Me._largo_Cla_IFRS = dr("largo_Cla_IFRS")
                bCampo = Not IsDBNull(dr("largo_Sub_IFRS"))
                If bCampo Then Me._largo_Sub_IFRS = dr("largo_Sub_IFRS")
                bCampo = Not IsDBNull(dr("largo_Cta_IFRS"))
                If bCampo Then Me._largo_Cta_IFRS = dr("largo_Cta_IFRS")

                bCampo = Not IsDBNull(dr("foliacion"))
                If bCampo Then Me._foliacion = dr("foliacion")
                bCampo = Not IsDBNull(dr("fecha"))
                ' The column value becomes text here. The Fecha getter parses it back with CDate,
                ' and Grabar resends this same text when Fecha was not set in between.
                If bCampo Then Me._fecha = dr("fecha")
                bCampo = Not IsDBNull(dr("fechaFija"))
                If bCampo Then Me._fechaFija = dr("fechaFija")
                bCampo = Not IsDBNull(dr("periodo"))
                If bCampo Then Me._periodo = dr("periodo")
                bCampo = Not IsDBNull(dr("mes"))
                If bCampo Then Me._mes = dr("mes")
                bCampo = Not IsDBNull(dr("version"))
                If bCampo Then Me._version = dr("version")
                bCampo = Not IsDBNull(dr("Afedefcompra"))
                If bCampo Then Me._afedefcompra = dr("Afedefcompra")
                bCampo = Not IsDBNull(dr("exedefcompra"))
                If bCampo Then Me._exedefcompra = dr("exedefcompra")
                bCampo = Not IsDBNull(dr("ivadefcompra"))
                If bCampo Then Me._ivadefcompra = dr("ivadefcompra")
                bCampo = Not IsDBNull(dr("adidefcompra"))
                If bCampo Then Me._adidefcompra = dr("adidefcompra")
                bCampo = Not IsDBNull(dr("espdefcompra"))
                If bCampo Then Me._espdefcompra = dr("espdefcompra")
                bCampo = Not IsDBNull(dr("retdefcompra"))
                If bCampo Then Me._retdefcompra = dr("retdefcompra")
                bCampo = Not IsDBNull(dr("recdefcompra"))
                If bCampo Then Me._recdefcompra = dr("recdefcompra")
                bCampo = Not IsDBNull(dr("totdefcompra"))
                If bCampo Then Me._totDefcompra = dr("totdefcompra")
                bCampo = Not IsDBNull(dr("Afedefventa"))
                If bCampo Then Me._afedefventa = dr("Afedefventa")
                bCampo = Not IsDBNull(dr("exedefventa"))
                If bCampo Then Me._exedefventa = dr("exedefventa")
                bCampo = Not IsDBNull(dr("ivadefventa"))
                If bCampo Then Me._ivadefventa = dr("ivadefventa")
                bCampo = Not IsDBNull(dr("adidefventa"))
                If bCampo Then Me._adidefventa = dr("adidefventa")
                bCampo = Not IsDBNull(dr("espdefventa"))
                If bCampo Then Me._espdefventa = dr("espdefventa")
                bCampo = Not IsDBNull(dr("retdefventa"))
                If bCampo Then Me._retdefventa = dr("retdefventa")
                bCampo = Not IsDBNull(dr("recdefventa"))
                If bCampo Then Me._recdefventa = dr("recdefventa")
                bCampo = Not IsDBNull(dr("totdefventa"))
                If bCampo Then Me._totDefventa = dr("totdefventa")
                bCampo = Not IsDBNull(dr("cyvconiva"))
                If bCampo Then Me._cyvconiva = dr("cyvconiva")
                bCampo = Not IsDBNull(dr("ctacentralizacion"))
                If bCampo Then Me._ctacentralizacion = dr("ctacentralizacion")

                bCampo = Not IsDBNull(dr("cred_proporcional"))
                If bCampo Then Me._cred_proporcional = dr("cred_proporcional")

                bCampo = Not IsDBNull(dr("sinderechocreditocheck"))
                If bCampo Then Me._sinderechocreditocheck = dr("sinderechocreditocheck")

                'version 1.0.4
                bCampo = Not IsDBNull(dr("cyvCentporDocumento"))
                If bCampo Then Me._cyvCentporDocumento = dr("cyvCentporDocumento")

                'honorarios
                bCampo = Not IsDBNull(dr("honctabruto"))
                If bCampo Then Me._honctabruto = dr("honctabruto")

                bCampo = Not IsDBNull(dr("honctaretencion"))
                If bCampo Then Me._honctaretencion = dr("honctaretencion")

                bCampo = Not IsDBNull(dr("honctaliquido"))
                If bCampo Then Me._honctaliquido = dr("honctaliquido")

                ' Reached only after every column was copied, so an exception while copying leaves
                ' the method before the flag is set and leaves it False from the reset above.
                ret = True
                _isondatabase = True
            End If
            ' The reader is closed before CerrarBD is called, both when a row was copied and when
            ' the table was empty.
            dr.Close()
            _bd.CerrarBD()
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Returns the database server's current date with no time part. If the query yields no row, or
    ''' any exception occurs, the local machine's date is returned instead, so callers always get a
    ''' date but cannot tell which source it came from.
    ''' </summary>
    Function Fecha_Server() As Date
        Dim strSQL As String
        Dim dr As SqlDataReader
        Dim dServ As Date
        Try
            ' Style 105 formats the server date as dd-mm-yyyy text with no time part, parsed in
            ' that exact order whatever the client's culture.
            strSQL = "SELECT     CONVERT(varchar, GETDATE(), 105) AS fecha_servidor"
            dr = _bd.obtenerDatos(strSQL)
            If dr.Read() Then
                ' The pattern "dd-MM-yyyy" matches the day-month-year text with hyphens that the
                ' query produces. Capital MM is month here, whereas lowercase mm would be read as
                ' minutes.
                dServ = Date.ParseExact(CStr(dr("fecha_servidor")), "dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture)
            Else
                dServ = Now.Date ' momentaneo
            End If
            dr.Close()
            _bd.CerrarBD()
        Catch ex As Exception
            ' In the catch path dr can still be Nothing, when obtenerDatos threw or returned
            ' Nothing, so it is closed only when present. CerrarBD runs in either case.
            If dr IsNot Nothing Then dr.Close()
            _bd.CerrarBD()
            dServ = Now.Date ' momentaneo
        End Try
        Return dServ
    End Function
    Function Existen_Cuentas() As Boolean
        Return False
    End Function
    Function Existen_Cuentas_IFRS() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal. For example a'b
    ''' becomes a''b, which the server stores as a'b. Grabar applies it to every String field, and
    ''' the period methods apply it to _agno and login_id.
    ''' </summary>
    Private Function TextoSQL(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

    ''' <summary>
    ''' Builds a single SQL statement carrying every parameter field and runs it through
    ''' _bd.EjecutarSQL, returning that call's Boolean result. Integers go in unquoted and strings
    ''' go in quoted after TextoSQL, in the same field order in both branches.
    ''' </summary>
    Function Grabar() As Boolean
        Dim sSQL As String = ""
        Dim bGrabar As Boolean

        ' Leer sets this flag from conParametros; the period methods keep their own flag for
        ' ConPeriodos.
        If _isondatabase Then
            ' The UPDATE has no WHERE clause, so it writes the same values into every row of
            ' conParametros, which fits Leer reading only the first row.
            sSQL += "   Update conParametros "
            sSQL += "   SET largo_cla = " & CStr(_largo_Cla)
            sSQL += "   ,largo_sub =  " & CStr(_largo_Sub)
            sSQL += "   ,largo_cta =  " & CStr(_largo_Cta)
            sSQL += "   ,largo_cla_IFRS =  " & CStr(_largo_Cla_IFRS)
            sSQL += "   ,largo_sub_IFRS =  " & CStr(_largo_Sub_IFRS)
            sSQL += "   ,largo_cta_IFRS =  " & CStr(_largo_Cta_IFRS)
            sSQL += "   ,foliacion =  " & CStr(_foliacion)
            sSQL += "   ,periodo =  " & CStr(_periodo)
            sSQL += "   ,mes =  " & CStr(_mes)
            sSQL += "   ,fechaFija =  " & CStr(_fechaFija)
            ' fecha is sent as quoted text in whatever form _fecha holds, the culture format from
            ' the Fecha setter or the text Leer read, and the server converts it to the column's
            ' type.
            sSQL += "   ,fecha = '" & TextoSQL(_fecha) & "'"
            sSQL += "   ,Afedefcompra = '" & TextoSQL(_afedefcompra) & "'"
            sSQL += "   ,exedefcompra = '" & TextoSQL(_exedefcompra) & "'"
            sSQL += "   ,ivadefcompra = '" & TextoSQL(_ivadefcompra) & "'"
            sSQL += "   ,adidefcompra = '" & TextoSQL(_adidefcompra) & "'"
            sSQL += "   ,espdefcompra = '" & TextoSQL(_espdefcompra) & "'"
            sSQL += "   ,retdefcompra = '" & TextoSQL(_retdefcompra) & "'"
            sSQL += "   ,recdefcompra = '" & TextoSQL(_recdefcompra) & "'"
            sSQL += "   ,totdefcompra = '" & TextoSQL(_totDefcompra) & "'"
            sSQL += "   ,Afedefventa = '" & TextoSQL(_afedefventa) & "'"
            sSQL += "   ,exedefventa = '" & TextoSQL(_exedefventa) & "'"
            sSQL += "   ,ivadefventa = '" & TextoSQL(_ivadefventa) & "'"
            sSQL += "   ,adidefventa = '" & TextoSQL(_adidefventa) & "'"
            sSQL += "   ,espdefventa = '" & TextoSQL(_espdefventa) & "'"
            sSQL += "   ,retdefventa = '" & TextoSQL(_retdefventa) & "'"
            sSQL += "   ,recdefventa = '" & TextoSQL(_recdefventa) & "'"
            sSQL += "   ,totdefventa = '" & TextoSQL(_totDefventa) & "'"
            sSQL += "   ,cyvconiva = '" & TextoSQL(_cyvconiva) & "'"
            sSQL += "   ,ctacentralizacion = '" & TextoSQL(_ctacentralizacion) & "'"
            sSQL += "   ,cred_proporcional = '" & TextoSQL(_cred_proporcional) & "'"
            sSQL += "   ,sinderechocreditocheck = '" & TextoSQL(_sinderechocreditocheck) & "'"
            sSQL += "   ,cyvCentporDocumento = '" & TextoSQL(_cyvCentporDocumento) & "'"

            'honorarios
            sSQL += "   ,honctabruto = '" & TextoSQL(_honctabruto) & "'"
            sSQL += "   ,honctaretencion = '" & TextoSQL(_honctaretencion) & "'"
            sSQL += "   ,honctaliquido = '" & TextoSQL(_honctaliquido) & "'"
        Else

            ' The INSERT stores the same fields as the UPDATE. A later Grabar runs as an UPDATE
            ' because a successful insert sets the flag.
            sSQL += "   INSERT INTO conParametros"
            ' The column list and the VALUES list below must stay in the same order and count, 35
            ' entries each. Adding a field means adding it at the same position in both lists and
            ' as a new SET entry in the UPDATE branch.
            sSQL += "  (largo_cla"
            sSQL += "   ,largo_sub"
            sSQL += "   ,largo_cta"
            sSQL += " , largo_cla_IFRS"
            sSQL += "   ,largo_sub_IFRS"
            sSQL += "   ,largo_cta_IFRS"
            sSQL += "   ,foliacion"
            sSQL += "   ,periodo"
            sSQL += "   ,mes"
            sSQL += "   ,fechaFija"
            sSQL += "   ,fecha"
            sSQL += "   ,Afedefcompra, exedefcompra, ivadefcompra, adidefcompra, espdefcompra, retdefcompra, recdefcompra, totdefcompra"
            sSQL += "   ,Afedefventa, exedefventa, ivadefventa, adidefventa, espdefventa, retdefventa, recdefventa, totdefventa"
            sSQL += "   ,cyvconiva, ctacentralizacion, cred_proporcional, sinderechocreditocheck, cyvCentporDocumento"
            sSQL += "   ,honctabruto, honctaretencion, honctaliquido)"
            sSQL += "     VALUES("

            ' The first value has no leading comma and every later value starts with one,
            ' mirroring the column list above.
            sSQL += "          " & CStr(_largo_Cla)
            sSQL += "         ," & CStr(_largo_Sub)
            sSQL += "         ," & CStr(_largo_Cta)
            sSQL += "         ," & CStr(_largo_Cla_IFRS)
            sSQL += "         ," & CStr(_largo_Sub_IFRS)
            sSQL += "         ," & CStr(_largo_Cta_IFRS)
            sSQL += "         ," & CStr(_foliacion)
            sSQL += "         ," & CStr(_periodo)
            sSQL += "         ," & CStr(_mes)
            sSQL += "         ," & CStr(_fechaFija)
            sSQL += "         ,'" & TextoSQL(_fecha) & "'"
            sSQL += "         ,'" & TextoSQL(_afedefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_exedefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_ivadefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_adidefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_espdefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_retdefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_recdefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_totDefcompra) & "'"
            sSQL += "         ,'" & TextoSQL(_afedefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_exedefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_ivadefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_adidefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_espdefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_retdefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_recdefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_totDefventa) & "'"
            sSQL += "         ,'" & TextoSQL(_cyvconiva) & "'"
            sSQL += "         ,'" & TextoSQL(_ctacentralizacion) & "'"
            sSQL += "         ,'" & TextoSQL(_cred_proporcional) & "'"
            sSQL += "         ,'" & TextoSQL(_sinderechocreditocheck) & "'"
            sSQL += "         ,'" & TextoSQL(_cyvCentporDocumento) & "'"
            sSQL += "         ,'" & TextoSQL(_honctabruto) & "'"
            sSQL += "         ,'" & TextoSQL(_honctaretencion) & "'"
            sSQL += "         ,'" & TextoSQL(_honctaliquido) & "'"
            sSQL += "         )"

        End If
        bGrabar = _bd.EjecutarSQL(sSQL, False, True)
        ' A failed statement leaves the flag as it was, so a failed UPDATE is retried as an UPDATE.
        If bGrabar Then _isondatabase = True
        Return bGrabar
    End Function
    ''' <summary>
    ''' Reads the ConPeriodos row whose año matches _agno and loads its twelve month columns into
    ''' the flags, returning True when that row exists. If more than one row matches, only the first
    ''' is used.
    ''' </summary>
    Function Leer_Periodo() As Boolean
        Dim strSQL As String
        Dim dr As SqlClient.SqlDataReader
        Dim bCampo As Boolean
        Dim bRet As Boolean
        ' The year is compared as a quoted text literal, so _agno must hold exactly the text
        ' stored in año for the row to be found.
        strSQL = " SELECT * FROM ConPeriodos WHERE año = '" & TextoSQL(_agno) & "'"
        dr = _bd.obtenerDatos(strSQL)
        ' When the year has no row, the twelve month flags are cleared and the flag goes False. A
        ' following Grabar_Periodo then inserts this year.
        If dr.Read Then
            ' As in Leer, a NULL month column keeps the flag's current value rather than setting
            ' it False. Each non-NULL value goes through CBool, so a stored 1 gives True and 0
            ' gives False.
            bCampo = Not IsDBNull(dr("mes01"))
            If bCampo Then _mes01 = CBool(dr("mes01"))
            bCampo = Not IsDBNull(dr("mes02"))
            If bCampo Then _mes02 = CBool(dr("mes02"))
            bCampo = Not IsDBNull(dr("mes03"))
            If bCampo Then _mes03 = CBool(dr("mes03"))
            bCampo = Not IsDBNull(dr("mes04"))
            If bCampo Then _mes04 = CBool(dr("mes04"))
            bCampo = Not IsDBNull(dr("mes05"))
            If bCampo Then _mes05 = CBool(dr("mes05"))
            bCampo = Not IsDBNull(dr("mes06"))
            If bCampo Then _mes06 = CBool(dr("mes06"))
            bCampo = Not IsDBNull(dr("mes07"))
            If bCampo Then _mes07 = CBool(dr("mes07"))
            bCampo = Not IsDBNull(dr("mes08"))
            If bCampo Then _mes08 = CBool(dr("mes08"))
            bCampo = Not IsDBNull(dr("mes09"))
            If bCampo Then _mes09 = CBool(dr("mes09"))
            bCampo = Not IsDBNull(dr("mes10"))
            If bCampo Then _mes10 = CBool(dr("mes10"))
            bCampo = Not IsDBNull(dr("mes11"))
            If bCampo Then _mes11 = CBool(dr("mes11"))
            bCampo = Not IsDBNull(dr("mes12"))
            If bCampo Then _mes12 = CBool(dr("mes12"))

            ' Marks the year as stored so that Grabar_Periodo updates this row instead of
            ' inserting a second one for the same año.
            _periodoondatabase = True
            bRet = True
        Else
            _mes01 = False : _mes02 = False : _mes03 = False : _mes04 = False : _mes05 = False : _mes06 = False
            _mes07 = False : _mes08 = False : _mes09 = False : _mes10 = False : _mes11 = False : _mes12 = False
            _periodoondatabase = False
            bRet = False
        End If
        ' The reader is closed on both paths before the result is returned.
        dr.Close()
        Return bRet
    End Function
    ''' <summary>
    ''' Writes the twelve flags for _agno as 1 or 0, along with login_id and today's date as audit
    ''' values. It builds an UPDATE when Leer_Periodo found the year or an earlier save succeeded,
    ''' and an INSERT otherwise. Returns False without touching the flag when EjecutarSQL reports
    ''' failure.
    ''' </summary>
    Function Grabar_Periodo() As Boolean

        Dim sSQL As String

        If _periodoondatabase Then
            sSQL = " UPDATE ConPeriodos "
            ' IIf turns each flag into the literal 1 or 0. A year where only the first month is
            ' set produces mes01 = 1 and 0 for the other eleven columns.
            sSQL += " SET    mes01 = " & IIf(_mes01 = True, "1", "0")
            sSQL += ",          mes02 = " & IIf(_mes02 = True, "1", "0")
            sSQL += ",          mes03 = " & IIf(_mes03 = True, "1", "0")
            sSQL += ",          mes04 = " & IIf(_mes04 = True, "1", "0")
            sSQL += ",          mes05 = " & IIf(_mes05 = True, "1", "0")
            sSQL += ",          mes06 = " & IIf(_mes06 = True, "1", "0")
            sSQL += ",          mes07 = " & IIf(_mes07 = True, "1", "0")
            sSQL += ",          mes08 = " & IIf(_mes08 = True, "1", "0")
            sSQL += ",          mes09 = " & IIf(_mes09 = True, "1", "0")
            sSQL += ",          mes10 = " & IIf(_mes10 = True, "1", "0")
            sSQL += ",          mes11 = " & IIf(_mes11 = True, "1", "0")
            sSQL += ",          mes12 = " & IIf(_mes12 = True, "1", "0")
            ' Only the modification columns change on update; loging and fecing keep the values
            ' from when the row was inserted.
            sSQL += ",          logmod = '" & TextoSQL(login_id) & "'"
            ' Today's date written with ToShortDateString, so the text follows the client's
            ' current culture, carries no time, and is converted by the server on storage.
            sSQL += ",          fecmod = '" & Now.ToShortDateString() & "'"
            ' Limits the update to rows whose año equals _agno, compared as text the same way
            ' Leer_Periodo looks the year up.
            sSQL += " WHERE año = '" & TextoSQL(_agno) & "'"
        Else
            sSQL = " INSERT INTO ConPeriodos ( "

            ' Seventeen columns are listed: año, the twelve months and four audit columns, and the
            ' VALUES list below supplies seventeen entries in the same order.
            sSQL += "        año "
            sSQL += "       ,mes01 "
            sSQL += "       ,mes02 "
            sSQL += "       ,mes03 "
            sSQL += "       ,mes04 "
            sSQL += "       ,mes05 "
            sSQL += "       ,mes06 "
            sSQL += "       ,mes07 "
            sSQL += "       ,mes08 "
            sSQL += "       ,mes09 "
            sSQL += "       ,mes10 "
            sSQL += "       ,mes11 "
            sSQL += "       ,mes12 "
            ' On insert, loging and fecing receive the same login_id and date as logmod and
            ' fecmod, so a new row starts with its creator recorded as its last modifier.
            sSQL += ",          loging "
            sSQL += ",          fecing "
            sSQL += ",          logmod "
            sSQL += ",          fecmod "
            sSQL += ")"
            sSQL += " VALUES ( "
            ' The year goes first and quoted, matching año at the head of the column list, and the
            ' months follow as bare 1 or 0 digits.
            sSQL += "          '" & TextoSQL(_agno) & "'"
            sSQL += "         ," & IIf(_mes01 = True, "1", "0")
            sSQL += "         ," & IIf(_mes02 = True, "1", "0")
            sSQL += "         ," & IIf(_mes03 = True, "1", "0")
            sSQL += "         ," & IIf(_mes04 = True, "1", "0")
            sSQL += "         ," & IIf(_mes05 = True, "1", "0")
            sSQL += "         ," & IIf(_mes06 = True, "1", "0")
            sSQL += "         ," & IIf(_mes07 = True, "1", "0")
            sSQL += "         ," & IIf(_mes08 = True, "1", "0")
            sSQL += "         ," & IIf(_mes09 = True, "1", "0")
            sSQL += "         ," & IIf(_mes10 = True, "1", "0")
            sSQL += "         ," & IIf(_mes11 = True, "1", "0")
            sSQL += "         ," & IIf(_mes12 = True, "1", "0")

            sSQL += ",          '" & TextoSQL(login_id) & "'"
            sSQL += ",          '" & Now.ToShortDateString() & "'"
            sSQL += ",          '" & TextoSQL(login_id) & "'"
            sSQL += ",          '" & Now.ToShortDateString() & "'"
            sSQL += " )"
        End If
        ' A failed statement returns False and leaves the flag as it was. After a save, the next
        ' call for this year builds an UPDATE.
        If Not _bd.EjecutarSQL(sSQL, False, True) Then Return False
        _periodoondatabase = True
        Return True
    End Function
End Class
