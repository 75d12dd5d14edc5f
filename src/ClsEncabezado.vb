Imports CifraSol.Util.UI
Imports DevComponents.DotNetBar
Public Class ClsEncabezado

    ''' <summary>
    ''' Concatenated without a leading 0 in most statements, so it must hold numeric text before any
    ''' read, write or delete. Together with the document code and _numinv it selects the row.
    ''' </summary>
    Private _grudoc As String
    ''' <summary>
    ''' Filled by Leer, Buscar_Boletas, Buscar_BoletaAFinal and PrimerDoc. GrabaURL, Borrar_Vale,
    ''' Ds_Plantilla and ActualizaReferencias read it, and so do the methods that use the coddoc
    ''' property. Most other methods use codigodoc instead.
    ''' </summary>
    Private _coddoc As String
    Private _codsii As String
    ''' <summary>
    ''' Leer, Existe, LeerTimeStamp and LeerSignature return False without querying when this is
    ''' empty. Buscar_Boletas and Buscar_BoletaAFinal can overwrite it with the first number of the
    ''' range they match.
    ''' </summary>
    Private _numinv As String
    Private _numleg As String
    ''' <summary>
    ''' This is the only header date held as a Date. Grabar writes it twice, once with an explicit
    ''' format and once with the default conversion, and every other date field travels as text.
    ''' </summary>
    Private _fecdoc As Date
    Private _rutcte As String
    Private _tipref1 As String
    Private _docref1 As String
    Private _tipref2 As String
    Private _docref2 As String
    Private _tipref3 As String
    Private _docref3 As String
    Private _tipref4 As String
    Private _docref4 As String
    Private _tipref5 As String
    Private _docref5 As String
    Private _codmon As String
    Private _monpar As String
    Private _codbod As String
    Private _boddes As String
    Private _glosa As String
    Private _fecven As String
    Private _codcen As String
    Private _flgimp As String
    ''' <summary>
    ''' Amounts are kept as text. They are filled by implicit conversion from database values and
    ''' written back after a "0" prefix, so an empty subtotal is sent as 0 and "1500" as 01500.
    ''' </summary>
    Private _subtotal As String
    Private _descuentos As String
    Private _recargos As String
    Private _neto As String
    Private _iva As String
    Private _total As String
    Private _subtotaladi As String
    Private _descuentosadi As String
    Private _recargosadi As String
    Private _netoadi As String
    Private _ivaadi As String
    Private _totaladi As String
    Private _codpag As String
    Private _plapag As String
    Private _codlis As String
    Private _codloc As String
    Private _tc As String
    Private _tipcom As String
    Private _numcom As String
    Private _feccom As String
    ''' <summary>
    ''' Starts as "" while most text fields start as Nothing. TextoSql maps Nothing to "" anyway,
    ''' but the Trim and Replace calls in Grabar would raise on a Nothing field.
    ''' </summary>
    Private _gloser As String = ""
    Private _coment As String
    Private _codsuc As String
    ''' <summary>
    ''' The Integer 0 converts to the text "0", so CInt(_codcon) in Grabar works on a fresh instance
    ''' that never loaded a row.
    ''' </summary>
    Private _codcon As String = 0
    Private _conpro As String
    Private _exento As String
    Private _codven As String
    Private _loging As String
    Private _fecing As String
    Private _logmod As String
    Private _fecmod As String
    ''' <summary>
    ''' Selects the stored procedure for Grabar and Borrar. "=" and "+" each have their own
    ''' procedure. Grabar sends any other value to the _R procedure, while Borrar sends only "-"
    ''' there and everything else to _T.
    ''' </summary>
    Private _Operatoria As String
    Private _estado As String
    Private _pattra As String
    Private _ruttra As String
    Private _digtra As String
    Private _dirdes As String
    Private _regdes As String
    Private _ciudes As String
    Private _comdes As String
    Private _motivo As String
    Private _codana As String
    ''' <summary>
    ''' fecref1 and fecref2 start as "" while fecref3 to fecref5 start as Nothing. TextoSql treats
    ''' both the same, so all five are written as '' until set.
    ''' </summary>
    Private _fecref1 As String = ""
    Private _fecref2 As String = ""
    Private _fecref3 As String
    Private _fecref4 As String
    Private _fecref5 As String
    Private _region As String
    Private _ciudad As String
    Private _comuna As String
    Private _digcte As String
    Private _nomcte As String
    Private _gircte As String
    Private _dirsuc As String
    Private _maniva As String
    ''' <summary>
    ''' Last number of a range on records where one row covers several numbers. Buscar_Boletas,
    ''' Buscar_BoletaAFinal, Grabar_Registro_Boletas and ActualizaCorrelativoFinal use it. Leer sets
    ''' it to "0" when the column is null.
    ''' </summary>
    Private _numinvfin As String
    Private _timestamp As String
    Private _url As String
    Private _totimpadi As String
    Private _tipret As String
    Private _ivaret As String
    Private _seguro As String
    Private _caja As String
    Private _cajero As String

    Private _pordescuento As String
    ''' <summary>
    ''' Created once per instance from the constructor's connection string. Every method except
    ''' Ds_Plantilla sends its SQL through this object.
    ''' </summary>
    Private _bd As BD
    ''' <summary>
    ''' A successful Leer, LeerSignature or Grabar sets it to True, and a Leer or LeerSignature that
    ''' finds no row sets it to False. Borrar, Borrar_Registro_Boletas, Borrar_Vale and
    ''' ActualizaReferencias only touch the database when it is True, and each leaves it True
    ''' afterwards whatever the outcome.
    ''' </summary>
    Private _isondatabase As Boolean
    ''' <summary>
    ''' Grabar resets it to False on entry. It is copied from _bd.pkregistro only when Grabar runs
    ''' with nuevo = True, so a save with nuevo = False leaves it False.
    ''' </summary>
    Private _pkregistro As Boolean
    ''' <summary>
    ''' Grabar sends it as a bare number with no leading 0. desde_guia sets it to 1 when linked rows
    ''' exist. desde_guia, Listado_reader, Leer_NP, EstadoKit and PrimerDoc reset it to 0, so any of
    ''' these called after desde_guia clears the flag before Grabar sees it.
    ''' </summary>
    Private _saltarstock As Integer
    Private _poriva As String
    ''' <summary>
    ''' Leer sets it to "" when the column is null, and Grabar sends it last after a "0" prefix.
    ''' </summary>
    Private _origen As String

    Private FechaSrv As String

    ''' <summary>
    ''' Besides creating the connection holder, this gives origen "" and saltarstock 0, which Grabar
    ''' then writes as 0 and 0 if nothing else sets them.
    ''' </summary>
    Sub New(ByVal strCon As String)

        _bd = New BD(strCon)
        origen = ""
        saltarstock = 0


    End Sub
    ''' <summary>
    ''' Grabar appends this after a leading 0, so "" is written as 0 and "3" as 03.
    ''' </summary>
    Public Property origen() As String
        Get
            Return _origen
        End Get
        Set(ByVal Value As String)
            _origen = Value
        End Set
    End Property
    ''' <summary>
    ''' Only meaningful right after Grabar(…, nuevo:=True). Any other Grabar call leaves it False.
    ''' </summary>
    Public Property pkregistro() As Boolean
        Get
            Return _pkregistro
        End Get
        Set(ByVal Value As Boolean)
            _pkregistro = Value
        End Set
    End Property
    ''' <summary>
    ''' Grabar trims this, so it must not be Nothing when saving. Leer_NP overwrites it with "0"
    ''' before querying.
    ''' </summary>
    Public Property tipref1() As String
        Get
            Return _tipref1
        End Get
        Set(ByVal Value As String)
            _tipref1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Set it before Grabar or Borrar. It is not loaded by Leer, so a document read from the
    ''' database keeps whatever value the caller gave.
    ''' </summary>
    Public Property Operatoria() As String
        Get
            Return _Operatoria
        End Get
        Set(ByVal Value As String)
            _Operatoria = Value
        End Set
    End Property
    ''' <summary>
    ''' Grabar writes the docref fields as quoted text after Trim and TextoSql.
    ''' Grabar_Registro_Boletas writes docref1 to docref3 as numbers after a "0" prefix instead.
    ''' </summary>
    Public Property docref1() As String
        Get
            Return _docref1
        End Get
        Set(ByVal Value As String)
            _docref1 = Value
        End Set
    End Property

    Public Property tipref2() As String
        Get
            Return _tipref2
        End Get
        Set(ByVal Value As String)
            _tipref2 = Value
        End Set
    End Property
    Public Property docref2() As String
        Get
            Return _docref2
        End Get
        Set(ByVal Value As String)
            _docref2 = Value
        End Set
    End Property

    Public Property tipref3() As String
        Get
            Return _tipref3
        End Get
        Set(ByVal Value As String)
            _tipref3 = Value
        End Set
    End Property
    Public Property docref3() As String
        Get
            Return _docref3
        End Get
        Set(ByVal Value As String)
            _docref3 = Value
        End Set
    End Property

    Public Property tipref4() As String
        Get
            Return _tipref4
        End Get
        Set(ByVal Value As String)
            _tipref4 = Value
        End Set
    End Property
    Public Property docref4() As String
        Get
            Return _docref4
        End Get
        Set(ByVal Value As String)
            _docref4 = Value
        End Set
    End Property

    Public Property tipref5() As String
        Get
            Return _tipref5
        End Get
        Set(ByVal Value As String)
            _tipref5 = Value
        End Set
    End Property
    Public Property docref5() As String
        Get
            Return _docref5
        End Get
        Set(ByVal Value As String)
            _docref5 = Value
        End Set
    End Property

    Public Property codcen() As String
        Get
            Return _codcen
        End Get
        Set(ByVal Value As String)
            _codcen = Value
        End Set
    End Property

    Public Property flgimp() As String
        Get
            Return _flgimp
        End Get
        Set(ByVal Value As String)
            _flgimp = Value
        End Set
    End Property

    Public Property tc() As String
        Get
            Return _tc
        End Get
        Set(ByVal Value As String)
            _tc = Value
        End Set
    End Property

    Public Property tipcom() As String
        Get
            Return _tipcom
        End Get
        Set(ByVal Value As String)
            _tipcom = Value
        End Set
    End Property

    Public Property numcom() As String
        Get
            Return _numcom
        End Get
        Set(ByVal Value As String)
            _numcom = Value
        End Set
    End Property

    Public Property feccom() As String
        Get
            Return _feccom
        End Get
        Set(ByVal Value As String)
            _feccom = Value
        End Set
    End Property

    Public Property gloser() As String
        Get
            Return _gloser
        End Get
        Set(ByVal Value As String)
            _gloser = Value
        End Set
    End Property

    Public Property loging() As String
        Get
            Return _loging
        End Get
        Set(ByVal Value As String)
            _loging = Value
        End Set
    End Property

    Public Property fecing() As String
        Get
            Return _fecing
        End Get
        Set(ByVal Value As String)
            _fecing = Value
        End Set
    End Property

    Public Property logmod() As String
        Get
            Return _logmod
        End Get
        Set(ByVal Value As String)
            _logmod = Value
        End Set
    End Property

    Public Property fecmod() As String
        Get
            Return _fecmod
        End Get
        Set(ByVal Value As String)
            _fecmod = Value
        End Set
    End Property
    Public Property fecven() As String
        Get
            Return _fecven
        End Get
        Set(ByVal Value As String)
            _fecven = Value
        End Set
    End Property
    Public Property numleg() As String
        Get
            Return _numleg
        End Get
        Set(ByVal Value As String)
            _numleg = Value
        End Set
    End Property
    Public Property grudoc() As String
        Get
            Return _grudoc
        End Get
        Set(ByVal Value As String)
            _grudoc = Value
        End Set
    End Property
    Public Property coddoc() As String
        Get
            Return _coddoc
        End Get
        Set(ByVal Value As String)
            _coddoc = Value
        End Set
    End Property
    Public Property codsii() As String
        Get
            Return _codsii
        End Get
        Set(ByVal Value As String)
            _codsii = Value
        End Set
    End Property

    Public Property codloc() As String
        Get
            Return _codloc
        End Get
        Set(ByVal Value As String)
            _codloc = Value
        End Set
    End Property
    Public Property numinv() As String
        Get
            Return _numinv
        End Get
        Set(ByVal Value As String)
            _numinv = Value
        End Set
    End Property

    Public Property numinvfin() As String
        Get
            Return _numinvfin
        End Get
        Set(ByVal Value As String)
            _numinvfin = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Date, unlike the text dates. Leer, FechaDocto, FechaNP, LeerSignature and both
    ''' boleta searches replace it only when their column is not null.
    ''' </summary>
    Public Property fecdoc() As Date
        Get
            Return _fecdoc
        End Get
        Set(ByVal Value As Date)
            _fecdoc = Value
        End Set
    End Property

    Public Property rutcte() As String
        Get
            Return _rutcte
        End Get
        Set(ByVal Value As String)
            _rutcte = Value
        End Set
    End Property

    Public Property codmon() As String
        Get
            Return _codmon
        End Get
        Set(ByVal Value As String)
            _codmon = Value
        End Set
    End Property
    ''' <summary>
    ''' Grabar and Grabar_Registro_Boletas replace commas with periods, so "1,25" is written as
    ''' 01.25.
    ''' </summary>
    Public Property monpar() As String
        Get
            Return _monpar
        End Get
        Set(ByVal Value As String)
            _monpar = Value
        End Set
    End Property
    ''' <summary>
    ''' Grabar trims this and writes it as a number after "0". Text that is not numeric breaks the
    ''' generated statement.
    ''' </summary>
    Public Property subtotal() As String
        Get
            Return _subtotal
        End Get
        Set(ByVal Value As String)
            _subtotal = Value
        End Set
    End Property

    Public Property descuentos() As String
        Get
            Return _descuentos
        End Get
        Set(ByVal Value As String)
            _descuentos = Value
        End Set
    End Property

    Public Property recargos() As String
        Get
            Return _recargos
        End Get
        Set(ByVal Value As String)
            _recargos = Value
        End Set
    End Property

    Public Property neto() As String
        Get
            Return _neto
        End Get
        Set(ByVal Value As String)
            _neto = Value
        End Set
    End Property


    Public Property iva() As String
        Get
            Return _iva
        End Get
        Set(ByVal Value As String)
            _iva = Value
        End Set
    End Property

    Public Property total() As String
        Get
            Return _total
        End Get
        Set(ByVal Value As String)
            _total = Value
        End Set
    End Property
    Public Property subtotaladi() As String
        Get
            Return _subtotaladi
        End Get
        Set(ByVal Value As String)
            _subtotaladi = Value
        End Set
    End Property

    Public Property descuentosadi() As String
        Get
            Return _descuentosadi
        End Get
        Set(ByVal Value As String)
            _descuentosadi = Value
        End Set
    End Property

    Public Property recargosadi() As String
        Get
            Return _recargosadi
        End Get
        Set(ByVal Value As String)
            _recargosadi = Value
        End Set
    End Property

    Public Property netoadi() As String
        Get
            Return _netoadi
        End Get
        Set(ByVal Value As String)
            _netoadi = Value
        End Set
    End Property


    Public Property ivaadi() As String
        Get
            Return _ivaadi
        End Get
        Set(ByVal Value As String)
            _ivaadi = Value
        End Set
    End Property

    Public Property totaladi() As String
        Get
            Return _totaladi
        End Get
        Set(ByVal Value As String)
            _totaladi = Value
        End Set
    End Property

    Public Property codpag() As String
        Get
            Return _codpag
        End Get
        Set(ByVal Value As String)
            _codpag = Value
        End Set
    End Property
    Public Property plapag() As String
        Get
            Return _plapag
        End Get
        Set(ByVal Value As String)
            _plapag = Value
        End Set
    End Property
    Public Property codlis() As String
        Get
            Return _codlis
        End Get
        Set(ByVal Value As String)
            _codlis = Value
        End Set
    End Property
    Public Property codbod() As String
        Get
            Return _codbod
        End Get
        Set(ByVal Value As String)
            _codbod = Value
        End Set
    End Property

    Public Property boddes() As String
        Get
            Return _boddes
        End Get
        Set(ByVal Value As String)
            _boddes = Value
        End Set
    End Property

    Public Property glosa() As String
        Get
            Return _glosa
        End Get
        Set(ByVal Value As String)
            _glosa = Value
        End Set
    End Property


    Public Property coment() As String
        Get
            Return _coment
        End Get
        Set(ByVal Value As String)
            _coment = Value
        End Set
    End Property

    Public Property codsuc() As String
        Get
            Return _codsuc
        End Get
        Set(ByVal Value As String)
            _codsuc = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds "0" until a load or the caller changes it. Grabar passes it through CInt, so it must
    ''' stay numeric.
    ''' </summary>
    Public Property codcon() As String
        Get
            Return _codcon
        End Get
        Set(ByVal Value As String)
            _codcon = Value
        End Set
    End Property

    Public Property conpro() As String
        Get
            Return _conpro
        End Get
        Set(ByVal Value As String)
            _conpro = Value
        End Set
    End Property

    Public Property exento() As String
        Get
            Return _exento
        End Get
        Set(ByVal Value As String)
            _exento = Value
        End Set
    End Property

    Public Property codven() As String
        Get
            Return _codven
        End Get
        Set(ByVal Value As String)
            _codven = Value
        End Set
    End Property

    Public Property pattra() As String
        Get
            Return _pattra
        End Get
        Set(ByVal Value As String)
            _pattra = Value
        End Set
    End Property
    Public Property ruttra() As String
        Get
            Return _ruttra
        End Get
        Set(ByVal Value As String)
            _ruttra = Value
        End Set
    End Property

    Public Property digtra() As String
        Get
            Return _digtra
        End Get
        Set(ByVal Value As String)
            _digtra = Value
        End Set
    End Property

    Public Property dirdes() As String
        Get
            Return _dirdes
        End Get
        Set(ByVal Value As String)
            _dirdes = Value
        End Set
    End Property

    Public Property regdes() As String
        Get
            Return _regdes
        End Get
        Set(ByVal Value As String)
            _regdes = Value
        End Set
    End Property

    Public Property ciudes() As String
        Get
            Return _ciudes
        End Get
        Set(ByVal Value As String)
            _ciudes = Value
        End Set
    End Property

    Public Property comdes() As String
        Get
            Return _comdes
        End Get
        Set(ByVal Value As String)
            _comdes = Value
        End Set
    End Property

    Public Property estado() As String
        Get
            Return _estado
        End Get
        Set(ByVal Value As String)
            _estado = Value
        End Set
    End Property

    Public Property motivo() As String
        Get
            Return _motivo
        End Get
        Set(ByVal Value As String)
            _motivo = Value
        End Set
    End Property

    Public Property codana() As String
        Get
            Return _codana
        End Get
        Set(ByVal Value As String)
            _codana = Value
        End Set
    End Property

    Public Property fecref1() As String
        Get
            Return _fecref1
        End Get
        Set(ByVal Value As String)
            _fecref1 = Value
        End Set
    End Property
    Public Property fecref2() As String
        Get
            Return _fecref2
        End Get
        Set(ByVal Value As String)
            _fecref2 = Value
        End Set
    End Property
    Public Property fecref3() As String
        Get
            Return _fecref3
        End Get
        Set(ByVal Value As String)
            _fecref3 = Value
        End Set
    End Property
    Public Property fecref4() As String
        Get
            Return _fecref4
        End Get
        Set(ByVal Value As String)
            _fecref4 = Value
        End Set
    End Property
    Public Property fecref5() As String
        Get
            Return _fecref5
        End Get
        Set(ByVal Value As String)
            _fecref5 = Value
        End Set
    End Property

    Public Property region() As String
        Get
            Return _region
        End Get
        Set(ByVal Value As String)
            _region = Value
        End Set
    End Property
    Public Property ciudad() As String
        Get
            Return _ciudad
        End Get
        Set(ByVal Value As String)
            _ciudad = Value
        End Set
    End Property
    Public Property comuna() As String
        Get
            Return _comuna
        End Get
        Set(ByVal Value As String)
            _comuna = Value
        End Set
    End Property

    Public Property digcte() As String
        Get
            Return _digcte
        End Get
        Set(ByVal Value As String)
            _digcte = Value
        End Set
    End Property

    Public Property nomcte() As String
        Get
            Return _nomcte
        End Get
        Set(ByVal Value As String)
            _nomcte = Value
        End Set
    End Property

    Public Property gircte() As String
        Get
            Return _gircte
        End Get
        Set(ByVal Value As String)
            _gircte = Value
        End Set
    End Property

    Public Property dirsuc() As String
        Get
            Return _dirsuc
        End Get
        Set(ByVal Value As String)
            _dirsuc = Value
        End Set
    End Property
    Public Property maniva() As String
        Get
            Return _maniva
        End Get
        Set(ByVal Value As String)
            _maniva = Value
        End Set
    End Property
    Public Property timestamp() As String
        Get
            Return _timestamp
        End Get
        Set(ByVal Value As String)
            _timestamp = Value
        End Set
    End Property
    Public Property url() As String
        Get
            Return _url
        End Get
        Set(ByVal Value As String)
            _url = Value
        End Set
    End Property

    ''' <summary>
    ''' Grabar replaces commas with periods before writing, so it must be non-Nothing text.
    ''' </summary>
    Public Property totimpadi() As String
        Get
            Return _totimpadi
        End Get
        Set(ByVal Value As String)
            _totimpadi = Value
        End Set
    End Property
    Public Property ivaret() As String
        Get
            Return _ivaret
        End Get
        Set(ByVal Value As String)
            _ivaret = Value
        End Set
    End Property

    Public Property tipret() As String
        Get
            Return _tipret
        End Get
        Set(ByVal Value As String)
            _tipret = Value
        End Set
    End Property

    Public Property seguro() As String
        Get
            Return _seguro
        End Get
        Set(ByVal Value As String)
            _seguro = Value
        End Set
    End Property

    Public Property caja() As String
        Get
            Return _caja
        End Get
        Set(ByVal Value As String)
            _caja = Value
        End Set
    End Property
    Public Property cajero() As String
        Get
            Return _cajero
        End Get
        Set(ByVal Value As String)
            _cajero = Value
        End Set
    End Property


    Public Property poriva() As String
        Get
            Return _poriva
        End Get
        Set(ByVal Value As String)
            _poriva = Value
        End Set
    End Property

    ''' <summary>
    ''' Grabar resets it to 0 when it is not numeric and replaces commas with periods, so "12,5" is
    ''' sent as 012.5.
    ''' </summary>
    Public Property pordescuento() As String
        Get
            Return _pordescuento
        End Get
        Set(ByVal Value As String)
            _pordescuento = Value
        End Set
    End Property


    ''' <summary>
    ''' See the field. Reading it after Grabar shows the value that was actually sent.
    ''' </summary>
    Public Property saltarstock() As Integer
        Get
            Return _saltarstock
        End Get
        Set(ByVal Value As Integer)
            _saltarstock = Value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the last document number for the codigodoc/grudoc pair at the current location and
    ''' cash register, and stores it in _numinv. It returns True when the procedure returns a row,
    ''' even if numinv in that row is null.
    ''' </summary>
    Function UltimoDocto() As Boolean


        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean = False

        Dim sql As String
        sql = "exec sp_VenUltimo_Docto "
        sql += codigodoc
        sql &= ", " & _grudoc
        ' The statement is built before the guard below, so these CInt conversions run even when
        ' no query follows. _codloc and _caja must therefore be numeric text or Nothing, which
        ' converts to 0.
        sql &= ", " & CInt(_codloc)
        sql &= ", " & CInt(_caja)
        ' Returns False without querying when either code is empty. And evaluates both sides here.
        If codigodoc <> "" And _grudoc <> "" Then


            reader = _bd.obtenerDatos(sql)
            ' Only the first row is read. When no row comes back, _numinv keeps its previous value
            ' and the result is False.
            If reader.Read Then

                If Not IsDBNull(reader("numinv")) Then
                    _numinv = reader("numinv")

                End If
                retorno = True
            Else
                retorno = False
            End If
            reader.Close()
        End If
        Return retorno
    End Function
    ''' <summary>
    ''' Same lookup as UltimoDocto, but keyed by codigosuc instead of location and cash register,
    ''' using the _Local procedure.
    ''' </summary>
    Function UltimoDocto_suc() As Boolean


        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean = False

        Dim sql As String
        sql = "exec sp_VenUltimo_Docto_Local "
        sql += codigodoc
        sql &= ", " & _grudoc
        sql &= ", " & codigosuc

        If codigodoc <> "" And _grudoc <> "" Then


            reader = _bd.obtenerDatos(sql)
            If reader.Read Then

                If Not IsDBNull(reader("numinv")) Then
                    _numinv = reader("numinv")

                End If
                retorno = True
            Else
                retorno = False
            End If
            reader.Close()
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' Sends 'S' for the current document and returns the result of EjecutarSQL. It returns False
    ''' without executing when codigodoc, _grudoc or _numinv is empty. CerrarBD runs on both paths.
    ''' </summary>
    Function MarcaImpreso() As Boolean
        Dim sql As String
        sql = "exec sp_VenMarca_Impreso "
        sql += codigodoc
        sql &= ", " & _grudoc
        sql &= ", " & _numinv
        sql += ", 'S'"
        If codigodoc <> "" And _grudoc <> "" And _numinv <> "" Then


            MarcaImpreso = _bd.EjecutarSQL(sql, False)

        Else
            MarcaImpreso = False
        End If
        _bd.CerrarBD()
    End Function


    ''' <summary>
    ''' Mirror of MarcaImpreso that sends 'N'. No CerrarBD call follows here, unlike MarcaImpreso.
    ''' </summary>
    Function DesMarcaImpreso() As Boolean
        Dim sql As String
        sql = "exec sp_VenMarca_Impreso "
        sql += codigodoc
        sql &= ", " & _grudoc
        sql &= ", " & _numinv
        sql += ", 'N'"
        If codigodoc <> "" And _grudoc <> "" And _numinv <> "" Then


            Return _bd.EjecutarSQL(sql, False)

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Refreshes only _fecdoc, keyed on grudoc, codsii and numinv. Each key gets a "0" prefix, so
    ''' an empty value becomes 0 and 45 becomes 045. Returns True when a row exists, even if its
    ''' fecdoc is null.
    ''' </summary>
    Function FechaDocto() As Boolean
        Dim sql As String
        sql = "exec sp_VenDocumento_SII "
        sql &= "0" & _grudoc
        sql &= ", 0" & _codsii
        sql &= ", 0" & _numinv
        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean


        reader = _bd.obtenerDatos(sql)
        If reader.Read Then

            If Not IsDBNull(reader("fecdoc")) Then
                _fecdoc = reader("fecdoc")
            End If
            retorno = True
        Else
            retorno = False
        End If
        reader.Close()
        Return retorno

    End Function

    ''' <summary>
    ''' Reads fecha_ingreso of the cotNotaPedido row with coddoc 2 and the given number into
    ''' _fecdoc. NP gets a "0" prefix, so "" searches for number 0.
    ''' </summary>
    Function FechaNP(ByVal NP As String) As Boolean
        Dim sql As String
        sql = "select fecha_ingreso from cotNotaPedido"
        sql &= " WHERE coddoc = 2"
        sql &= " AND numdoc = 0" & NP
        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean

        reader = _bd.obtenerDatos(sql)
        If reader.Read Then

            If Not IsDBNull(reader("fecha_ingreso")) Then
                _fecdoc = reader("fecha_ingreso")
            End If
            retorno = True
        Else
            retorno = False
        End If
        reader.Close()
        Return retorno

    End Function
    ''' <summary>
    ''' Loads the full header for codigodoc, _grudoc and _numinv from sp_VenEncabezado_Sel and sets
    ''' _isondatabase to match the outcome. With an empty _numinv it returns False without querying
    ''' and leaves _isondatabase unchanged.
    ''' </summary>
    Function Leer() As Boolean
        Dim retorno As Boolean = False
        Dim sql As String
        sql = "exec sp_VenEncabezado_Sel "
        sql += codigodoc
        sql &= ", " & _grudoc
        sql &= ", " & _numinv
        Dim reader As SqlClient.SqlDataReader
        If _numinv <> "" Then
            reader = _bd.obtenerDatos(sql)

            ' When obtenerDatos yields Nothing, this returns before CerrarBD, marking the document
            ' as not stored.
            If IsNothing(reader) Then
                _isondatabase = False
                Return False
            End If

            If reader.Read Then
                ' A few columns get defaults when null: numinvfin, codsii, seguro, caja, cajero,
                ' pordescuento and poriva become "0", and coddoc, loging and origen become "".
                If Not IsDBNull(reader("numinvfin")) Then
                    _numinvfin = reader("numinvfin")
                Else
                    _numinvfin = 0
                End If
                If Not IsDBNull(reader("coddoc")) Then
                    _coddoc = reader("coddoc")
                Else
                    _coddoc = ""
                End If
                If Not IsDBNull(reader("codsii")) Then
                    _codsii = reader("codsii")
                Else
                    _codsii = 0
                End If


                ' Most columns are only copied when not null. A null leaves the field as it was,
                ' so an instance reused for a second document can keep values from the first.
                If Not IsDBNull(reader("fecdoc")) Then
                    _fecdoc = reader("fecdoc")
                End If
                If Not IsDBNull(reader("rutcte")) Then
                    _rutcte = reader("rutcte")
                End If

                If Not IsDBNull(reader("tipref1")) Then
                    _tipref1 = reader("tipref1")
                End If
                If Not IsDBNull(reader("docref1")) Then
                    _docref1 = reader("docref1")
                End If

                If Not IsDBNull(reader("tipref2")) Then
                    _tipref2 = reader("tipref2")
                End If
                If Not IsDBNull(reader("docref2")) Then
                    _docref2 = reader("docref2")
                End If

                If Not IsDBNull(reader("tipref3")) Then
                    _tipref3 = reader("tipref3")
                End If
                If Not IsDBNull(reader("docref3")) Then
                    _docref3 = reader("docref3")
                End If

                If Not IsDBNull(reader("tipref4")) Then
                    _tipref4 = reader("tipref4")
                End If
                If Not IsDBNull(reader("docref4")) Then
                    _docref4 = reader("docref4")
                End If

                If Not IsDBNull(reader("tipref5")) Then
                    _tipref5 = reader("tipref5")
                End If
                If Not IsDBNull(reader("docref5")) Then
                    _docref5 = reader("docref5")
                End If

                If Not IsDBNull(reader("fecven")) Then
                    _fecven = reader("fecven")
                End If


                If Not IsDBNull(reader("codmon")) Then
                    _codmon = reader("codmon")
                End If
                If Not IsDBNull(reader("codcen")) Then
                    _codcen = reader("codcen")
                End If

                If Not IsDBNull(reader("boddes")) Then
                    _boddes = reader("boddes")
                End If
                If Not IsDBNull(reader("monpar")) Then
                    _monpar = reader("monpar")
                End If



                If Not IsDBNull(reader("codbod")) Then
                    _codbod = reader("codbod")
                End If


                If Not IsDBNull(reader("glosa")) Then
                    _glosa = reader("glosa")
                End If
                If Not IsDBNull(reader("gloser")) Then
                    _gloser = reader("gloser")
                End If
                If Not IsDBNull(reader("numleg")) Then
                    _numleg = reader("numleg")
                End If


                If Not IsDBNull(reader("subtotal")) Then
                    _subtotal = reader("subtotal")
                End If
                If Not IsDBNull(reader("descuentos")) Then
                    _descuentos = reader("descuentos")
                End If
                If Not IsDBNull(reader("recargos")) Then
                    _recargos = reader("recargos")
                End If
                If Not IsDBNull(reader("neto")) Then
                    _neto = reader("neto")
                End If
                If Not IsDBNull(reader("iva")) Then
                    _iva = reader("iva")
                End If

                If Not IsDBNull(reader("total")) Then
                    _total = reader("total")
                End If
                If Not IsDBNull(reader("subtotaladi")) Then
                    _subtotaladi = reader("subtotaladi")
                End If

                If Not IsDBNull(reader("descuentosadi")) Then
                    _descuentosadi = reader("descuentosadi")
                End If
                If Not IsDBNull(reader("recargosadi")) Then
                    _recargosadi = reader("recargosadi")
                End If
                If Not IsDBNull(reader("netoadi")) Then
                    _netoadi = reader("netoadi")
                End If

                If Not IsDBNull(reader("ivaadi")) Then
                    _ivaadi = reader("ivaadi")
                End If

                If Not IsDBNull(reader("totaladi")) Then
                    _totaladi = reader("totaladi")
                End If

                If Not IsDBNull(reader("codpag")) Then
                    _codpag = reader("codpag")
                End If
                If Not IsDBNull(reader("plapag")) Then
                    _plapag = reader("plapag")
                End If

                If Not IsDBNull(reader("coment")) Then
                    _coment = reader("coment")
                End If
                If Not IsDBNull(reader("codpag")) Then
                    _codpag = reader("codpag")
                End If

                If Not IsDBNull(reader("codlis")) Then
                    _codlis = reader("codlis")
                End If
                If Not IsDBNull(reader("codloc")) Then
                    _codloc = reader("codloc")
                End If
                If Not IsDBNull(reader("estado")) Then
                    _estado = reader("estado")
                End If

                If Not IsDBNull(reader("codcon")) Then
                    _codcon = reader("codcon")
                End If

                If Not IsDBNull(reader("codsuc")) Then
                    _codsuc = reader("codsuc")
                End If

                If Not IsDBNull(reader("exento")) Then
                    _exento = reader("exento")
                End If

                If Not IsDBNull(reader("codven")) Then
                    _codven = reader("codven")
                End If
                If Not IsDBNull(reader("monpar")) Then
                    _monpar = reader("monpar")
                End If

                If Not IsDBNull(reader("pattra")) Then
                    _pattra = reader("pattra")
                End If
                If Not IsDBNull(reader("ruttra")) Then
                    _ruttra = reader("ruttra")
                End If
                If Not IsDBNull(reader("digtra")) Then
                    _digtra = reader("digtra")
                End If

                If Not IsDBNull(reader("dirdes")) Then
                    _dirdes = reader("dirdes")
                End If
                If Not IsDBNull(reader("regdes")) Then
                    _regdes = reader("regdes")
                End If
                If Not IsDBNull(reader("ciudes")) Then
                    _ciudes = reader("ciudes")
                End If
                If Not IsDBNull(reader("comdes")) Then
                    _comdes = reader("comdes")
                End If
                If Not IsDBNull(reader("motivo")) Then
                    _motivo = reader("motivo")
                End If
                If Not IsDBNull(reader("codana")) Then
                    _codana = reader("codana")
                End If
                If Not IsDBNull(reader("flgimp")) Then
                    _flgimp = reader("flgimp")
                End If

                If Not IsDBNull(reader("fecref1")) Then
                    _fecref1 = reader("fecref1")
                End If
                If Not IsDBNull(reader("fecref2")) Then
                    _fecref2 = reader("fecref2")
                End If
                If Not IsDBNull(reader("fecref3")) Then
                    _fecref3 = reader("fecref3")
                End If
                If Not IsDBNull(reader("fecref4")) Then
                    _fecref4 = reader("fecref4")
                End If
                If Not IsDBNull(reader("fecref5")) Then
                    _fecref5 = reader("fecref5")
                End If

                If Not IsDBNull(reader("url")) Then
                    _url = reader("url")
                End If


                If Not IsDBNull(reader("totimpadi")) Then
                    _totimpadi = reader("totimpadi")
                End If

                If Not IsDBNull(reader("tipret")) Then
                    _tipret = reader("tipret")
                End If
                If Not IsDBNull(reader("ivaret")) Then
                    _ivaret = reader("ivaret")
                End If


                If Not IsDBNull(reader("seguro")) Then
                    _seguro = reader("seguro")
                Else
                    _seguro = 0
                End If

                If Not IsDBNull(reader("caja")) Then
                    _caja = reader("caja")
                Else
                    _caja = 0
                End If
                If Not IsDBNull(reader("cajero")) Then
                    _cajero = reader("cajero")
                Else
                    _cajero = 0
                End If
                If Not IsDBNull(reader("pordescuento")) Then
                    _pordescuento = reader("pordescuento")
                Else
                    _pordescuento = 0
                End If

                If Not IsDBNull(reader("poriva")) Then
                    _poriva = reader("poriva")
                Else
                    _poriva = 0
                End If


                If Not IsDBNull(reader("loging")) Then
                    _loging = reader("loging")
                Else
                    _loging = ""
                End If


                If Not IsDBNull(reader("origen")) Then
                    _origen = reader("origen")
                Else
                    _origen = ""
                End If
                ' Both the flag and the return value turn True only after all columns above were
                ' read. A missing column name raises from the reader before this point.
                _isondatabase = True
                retorno = True
            Else
                _isondatabase = False
                retorno = False
            End If
            ' The reader is closed before CerrarBD. Both calls run only on the path where a query
            ' was made.
            reader.Close()
            _bd.CerrarBD()
        End If
        Return retorno

    End Function


    ''' <summary>
    ''' Returns True only when a venEncabezado row matches _grudoc, codigodoc and _numinv. Otherwise
    ''' the function keeps its default False. A found row does not set _isondatabase; only a Nothing
    ''' reader clears it.
    ''' </summary>
    Function Existe() As Boolean
        Dim sql As String

        Dim reader As SqlClient.SqlDataReader
        If _numinv <> "" Then
            sql = "SELECT numinv FROM venEncabezado "
            sql &= " WHERE grudoc = " & _grudoc
            sql &= " AND coddoc=" & codigodoc
            sql &= " AND numinv=" & _numinv

            reader = _bd.obtenerDatos(sql)

            If IsNothing(reader) Then
                _isondatabase = False
                Return False
            End If

            ' No column is read; the existence of a first row is enough.
            If reader.Read Then

                Existe = True
            End If
            reader.Close()
        End If
        _bd.CerrarBD()
    End Function
    ''' <summary>
    ''' Runs the same procedure as Leer but copies only the timestamp column. It does not change
    ''' _isondatabase, and it returns False when _numinv is empty or no row comes back.
    ''' </summary>
    Function LeerTimeStamp() As Boolean
        Dim retorno As Boolean = False
        Dim sql As String
        sql = "exec sp_VenEncabezado_Sel "
        sql += codigodoc
        sql &= ", " & _grudoc
        sql &= ", " & _numinv

        Dim reader As SqlClient.SqlDataReader
        If _numinv <> "" Then
            reader = _bd.obtenerDatos(sql)
            If reader.Read Then

                If Not IsDBNull(reader("timestamp")) Then
                    _timestamp = reader("timestamp")
                End If
                retorno = True
            End If
            reader.Close()
        End If
        Return retorno
    End Function


    ''' <summary>
    ''' Saves the header through the procedure chosen by Operatoria, passing fields in a fixed order
    ''' that must match that procedure's parameter list. Adding or moving a line here shifts every
    ''' later argument. The result is stored in _isondatabase.
    ''' </summary>
    Function Grabar(Optional ByVal bodori As Integer = 0, Optional ByVal nuevo As Boolean = False, Optional ByVal mostrarmsg As Boolean = True) As Boolean
        pkregistro = False
        ' IsNumeric is False for Nothing and for "", so such values are replaced by "0" before
        ' being written as 00.
        If Not IsNumeric(_caja) Then
            _caja = 0
        End If

        If Not IsNumeric(_cajero) Then
            _cajero = 0
        End If

        If Not IsNumeric(_pordescuento) Then
            _pordescuento = 0
        End If
        Dim sql As String
        Select Case _Operatoria
            Case "="
                sql = "exec sp_VenGrabar_Encabezado_N "
            Case "+"
                sql = "exec sp_VenGrabar_Encabezado_A "
            Case Else
                sql = "exec sp_VenGrabar_Encabezado_R "
        End Select

        ' Positional arguments: _grudoc, the codigodoc value, _codsii and _numinv go in without a
        ' prefix, so all four must hold numeric text.
        sql &= _grudoc
        sql &= ", " & codigodoc

        sql &= ", " & _codsii
        sql &= ", " & _numinv
        sql &= ", 0" & _numleg
        ' The explicit day/month/year and millisecond format keeps this argument independent of
        ' the workstation culture, unlike the second _fecdoc argument near the end.
        sql &= ", '" & _fecdoc.ToString("dd/MM/yyyy HH:mm:ss.fff") & "'"
        sql &= ", '" & TextoSql(_fecven) & "'"
        sql &= ", " & _rutcte

        ' Trim and Replace run on _tipref1 to _tipref5, _docref1 to _docref5, _monpar, the
        ' amounts, _plapag, _exento, _ruttra and _totimpadi, so each must hold a string, even an
        ' empty one. A Nothing value raises NullReferenceException here.
        sql &= ", 0" & _tipref1.Trim

        sql &= ", '" & TextoSql(_docref1.Trim) & "'"

        sql &= ", 0" & _tipref2.Trim

        sql &= ", '" & TextoSql(_docref2.Trim) & "'"

        sql &= ", 0" & _tipref3.Trim
        sql &= ", '" & TextoSql(_docref3.Trim) & "'"

        sql &= ", 0" & _tipref4.Trim
        sql &= ", '" & TextoSql(_docref4.Trim) & "'"

        sql &= ", 0" & _tipref5.Trim
        sql &= ", '" & TextoSql(_docref5.Trim) & "'"

        ' CInt throws on text that is not numeric and turns Nothing into 0. The "0" prefix then
        ' gives, for example, 07 for a code of 7.
        sql &= ", 0" & CInt(_codmon).ToString.Trim
        ' Commas become periods for SQL decimal literals: "0,5" is sent as 00.5.
        sql &= ", 0" & _monpar.Replace(",", ".").Trim

        sql &= ", 0" & CInt(_codbod).ToString
        sql &= ", 0" & CInt(_boddes).ToString
        sql &= ", 0" & CInt(_codcen).ToString

        sql &= ", '" & TextoSql(_flgimp) & "'"


        sql &= ", '" & TextoSql(_glosa) & "'"
        sql &= ", '" & TextoSql(_gloser) & "'"
        sql &= ", 0" & _subtotal.Trim
        sql &= ", 0" & _descuentos.Trim
        sql &= ", 0" & _recargos.Trim
        sql &= ", 0" & _neto.Trim
        sql &= ", 0" & _iva.Trim
        sql &= ", 0" & _total.Trim

        sql &= ", 0" & CInt(_codpag).ToString
        sql &= ", 0" & _plapag.Trim
        sql &= ", 0" & CInt(_codlis).ToString
        sql &= ", 0" & CInt(_codloc).ToString
        sql &= ", 0" & CInt(_codcon).ToString
        sql &= ", 0" & CInt(_codsuc).ToString

        sql &= ", 0" & _exento.Trim
        sql &= ", 0" & CInt(_codven).ToString

        sql &= ", '" & TextoSql(_pattra) & "'"
        sql &= ", 0" & _ruttra.Trim
        sql &= ", '" & TextoSql(_digtra) & "'"

        sql &= ", '" & TextoSql(_dirdes) & "'"
        sql &= ", '" & TextoSql(_regdes) & "'"
        sql &= ", '" & TextoSql(_ciudes) & "'"
        sql &= ", '" & TextoSql(_comdes) & "'"

        sql &= ", '" & TextoSql(_coment) & "'"
        sql &= ", 0" & _motivo
        sql &= ", 0" & CInt(_codana).ToString
        ' login_id and FechaSrv are each sent twice, in two consecutive pairs of arguments.
        sql &= ", '" & login_id & "'"
        sql &= ", '" & FechaSrv & "'"
        sql &= ", '" & login_id & "'"
        sql &= ", '" & FechaSrv & "'"
        sql &= ", '" & TextoSql(_fecref1) & "'"
        sql &= ", '" & TextoSql(_fecref2) & "'"
        sql &= ", '" & TextoSql(_fecref3) & "'"
        sql &= ", '" & TextoSql(_fecref4) & "'"
        sql &= ", '" & TextoSql(_fecref5) & "'"
        ' bodori comes from the optional parameter, so the default 0 is sent as 00 and 3 as 03.
        sql &= ",0" & bodori.ToString
        sql &= ", 0" & _totimpadi.Replace(",", ".")
        ' The only numeric argument without a leading 0. An Integer field cannot be empty, so the
        ' statement stays well formed.
        sql &= ", " & _saltarstock
        sql &= ", 0" & _tipret
        sql &= ", 0" & _ivaret
        sql &= ", 0" & _seguro
        sql &= ", 0" & _caja
        sql &= ", 0" & _cajero
        sql &= ", 0" & _pordescuento.Replace(",", ".")
        ' A nuevo of True adds 01 and False adds 00.
        sql += ", 0" & IIf(nuevo = True, 1, 0)
        ' Here _fecdoc goes through the default Date-to-String conversion, so its text depends on
        ' the current culture, unlike the formatted value sent earlier.
        sql &= ",'" & _fecdoc & "'"
        sql &= ", 0" & _origen
        ' Only new records pass mostrarmsg through and read back pkregistro. Existing records use
        ' EjecutarSQL(sql, False, True) whatever mostrarmsg says.
        If nuevo Then
            Grabar = _bd.EjecutarSQL(sql, nuevo, mostrarmsg)
            pkregistro = _bd.pkregistro
        Else
            Grabar = _bd.EjecutarSQL(sql, False, True)
        End If

        ' A failed save clears the flag, so a following Borrar or ActualizaReferencias does not
        ' run until a load or save succeeds.
        _isondatabase = Grabar
        _bd.CerrarBD()
    End Function

    ''' <summary>
    ''' Deletes the document through the procedure chosen by Operatoria, including the source and
    ''' destination warehouse codes. Nothing is executed unless _isondatabase is True, and the
    ''' result stays False in that case.
    ''' </summary>
    Function Borrar() As Boolean
        Borrar = False
        If _isondatabase Then
            'Ver Operatoria para aplicar delete.
            Dim sql As String
            ' "-" is the only value sent to _R here. Grabar also sends other values to _R, so the
            ' same Operatoria can save and delete through different procedure suffixes.
            Select Case _Operatoria
                Case "="
                    sql = "exec sp_VenBorrar_Documento_N "
                Case "+"
                    sql = "exec sp_VenBorrar_Documento_A "
                Case "-"
                    sql = "exec sp_VenBorrar_Documento_R "
                Case Else
                    sql = "exec sp_VenBorrar_Documento_T "
            End Select
            sql &= _grudoc
            sql &= "," & codigodoc
            sql &= "," & _numinv
            ' The warehouse codes get a "0" prefix, so empty values are sent as 0. The key fields
            ' before them are added as they stand.
            sql &= ",0" & _codbod
            sql &= ",0" & _boddes
            Borrar = _bd.EjecutarSQL(sql, False)
        End If
        'Se marca para eliminar.
        _isondatabase = True
    End Function

    ''' <summary>
    ''' Loads the subset of header and customer columns that sp_Vendocumento_signature_enc returns,
    ''' including digcte, nomcte, gircte, dirsuc and maniva, which Leer does not fill. Only
    ''' references 1 to 3 are read. _isondatabase follows whether a row came back.
    ''' </summary>
    Function LeerSignature() As Boolean
        Dim retorno As Boolean = False
        Dim sql As String
        sql = "exec sp_Vendocumento_signature_enc "
        sql += codigodoc
        sql &= ", " & _grudoc
        sql &= ", " & _numinv

        Dim reader As SqlClient.SqlDataReader
        If _numinv <> "" Then
            reader = _bd.obtenerDatos(sql)

            If reader.Read Then


                If Not IsDBNull(reader("codsii")) Then
                    _codsii = reader("codsii")
                End If


                If Not IsDBNull(reader("fecdoc")) Then
                    _fecdoc = reader("fecdoc")
                End If
                If Not IsDBNull(reader("codpag")) Then
                    _codpag = reader("codpag")
                End If

                If Not IsDBNull(reader("fecven")) Then
                    _fecven = reader("fecven")
                End If

                If Not IsDBNull(reader("rutcte")) Then
                    _rutcte = reader("rutcte")
                End If
                If Not IsDBNull(reader("digcte")) Then
                    _digcte = reader("digcte")
                End If

                If Not IsDBNull(reader("nomcte")) Then
                    _nomcte = reader("nomcte")
                End If

                If Not IsDBNull(reader("gircte")) Then
                    _gircte = reader("gircte")
                End If

                If Not IsDBNull(reader("dirsuc")) Then
                    _dirsuc = reader("dirsuc")
                End If

                If Not IsDBNull(reader("subtotal")) Then
                    _subtotal = reader("subtotal")
                End If

                If Not IsDBNull(reader("exento")) Then
                    _exento = reader("exento")
                End If
                If Not IsDBNull(reader("descuentos")) Then
                    _descuentos = reader("descuentos")
                End If
                If Not IsDBNull(reader("total")) Then
                    _total = reader("total")
                End If


                If Not IsDBNull(reader("iva")) Then
                    _iva = reader("iva")
                End If
                If Not IsDBNull(reader("coment")) Then
                    _coment = reader("coment")
                End If

                If Not IsDBNull(reader("tipref1")) Then
                    _tipref1 = reader("tipref1")
                End If
                If Not IsDBNull(reader("docref1")) Then
                    _docref1 = reader("docref1")
                End If
                If Not IsDBNull(reader("fecref1")) Then
                    _fecref1 = reader("fecref1")
                End If


                If Not IsDBNull(reader("tipref2")) Then
                    _tipref2 = reader("tipref2")
                End If
                If Not IsDBNull(reader("docref2")) Then
                    _docref2 = reader("docref2")
                End If
                If Not IsDBNull(reader("fecref2")) Then
                    _fecref2 = reader("fecref2")
                End If


                If Not IsDBNull(reader("tipref3")) Then
                    _tipref3 = reader("tipref3")
                End If
                If Not IsDBNull(reader("docref3")) Then
                    _docref3 = reader("docref3")
                End If
                If Not IsDBNull(reader("fecref3")) Then
                    _fecref3 = reader("fecref3")
                End If

                If Not IsDBNull(reader("motivo")) Then
                    _motivo = reader("motivo")
                End If

                If Not IsDBNull(reader("maniva")) Then
                    _maniva = reader("maniva")
                End If

                If Not IsDBNull(reader("neto")) Then
                    _neto = reader("neto")
                End If


                _isondatabase = True
                retorno = True
            Else
                _isondatabase = False
                retorno = False
            End If
            reader.Close()
        End If
        Return retorno

    End Function


    'EXPORTACIÓN-IMPORTACIÓN
    Function Exportar_DocumentosD(ByVal hora As String, ByVal inicial As String, ByVal final As String, ByVal cual As String, Optional ByVal unidad_exportacion As String = "c") As Boolean
        ' Runs the D export procedure with all values as SqlParameter objects. It gathers the
        ' non-null "output" column of each row into the shared mensajes_exp array and returns True
        ' when at least one row was read.
        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean = False
        Dim mensajes As ArrayList
        Dim sql As String
        sql = "exec sp_VenExportacion_DoctosD "
        sql &= "@hora"


        sql &= ", @inicial"
        sql &= ", @final"
        sql &= ", @cual"
        sql &= ", @unidad"
        sql &= ", @servidor"
        ' mi_Servidor is added as the @servidor parameter, beside the caller's time, range,
        ' selector and unit.
        reader = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@hora", hora), New SqlClient.SqlParameter("@inicial", inicial), New SqlClient.SqlParameter("@final", final), New SqlClient.SqlParameter("@cual", cual), _
                                 New SqlClient.SqlParameter("@unidad", unidad_exportacion), New SqlClient.SqlParameter("@servidor", mi_Servidor))

        mensajes = New ArrayList


        ' With a Nothing reader the function returns False and leaves mensajes_exp as it was from
        ' the previous call.
        If IsNothing(reader) Then
            Return False
        End If
        ' A row whose output is null still makes the result True, but it adds no message.
        While reader.Read

            If Not IsDBNull(reader("output")) Then
                mensajes.Add(reader("output"))
            End If

            retorno = True
        End While

        'getmensajes de exploracion en array mensajes
        ReDim mensajes_exp(mensajes.Count - 1)
        ' After mensajes_exp is resized to the message count, it receives the messages. No
        ' messages gives ReDim with upper bound -1, which yields an empty array rather than an
        ' error.
        mensajes.CopyTo(mensajes_exp)

        reader.Close()
        Return retorno

    End Function


    ''' <summary>
    ''' Same flow as Exportar_DocumentosD, but it calls the E export procedure and writes its
    ''' messages into the same mensajes_exp array, replacing the D results.
    ''' </summary>
    Function Exportar_DocumentosE(ByVal hora As String, ByVal inicial As String, ByVal final As String, ByVal cual As String, Optional ByVal unidad_exportacion As String = "c") As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean = False
        Dim mensajes As ArrayList
        Dim sql As String
        sql = "exec sp_VenExportacion_DoctosE "
        sql &= "@hora"

        sql &= ", @inicial"
        sql &= ", @final"
        sql &= ", @cual"
        sql &= ", @unidad"
        sql &= ", @servidor"
        reader = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@hora", hora), New SqlClient.SqlParameter("@inicial", inicial), New SqlClient.SqlParameter("@final", final), New SqlClient.SqlParameter("@cual", cual), _
                                 New SqlClient.SqlParameter("@unidad", unidad_exportacion), New SqlClient.SqlParameter("@servidor", mi_Servidor))

        mensajes = New ArrayList
        If IsNothing(reader) Then
            Return False
        End If
        While reader.Read

            If Not IsDBNull(reader("output")) Then
                mensajes.Add(reader("output"))
            End If

            retorno = True
        End While

        'getmensajes de exploracion en array mensajes
        ReDim mensajes_exp(mensajes.Count - 1)
        mensajes.CopyTo(mensajes_exp)

        reader.Close()
        Return retorno

    End Function

    ''' <summary>
    ''' Runs the import procedure for one file and gathers its output messages into mensajes_exp,
    ''' just as the export functions do. True means at least one row came back.
    ''' </summary>
    Function Importar_Documentos(ByVal archivo As String, ByVal tipo As Integer, ByVal unidad_importacion As String) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim retorno As Boolean = False
        Dim mensajes As ArrayList
        Dim sql As String
        sql = "exec sp_VenImportacion_Doctos "
        sql &= "@archivo"
        ' tipo is an Integer, so it is concatenated directly. The file name and unit go in as
        ' parameters.
        sql &= ", " & tipo
        sql &= ", @unidad"
        sql &= ", @servidor"
        reader = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@archivo", archivo), New SqlClient.SqlParameter("@unidad", unidad_importacion), New SqlClient.SqlParameter("@servidor", mi_Servidor))
        mensajes = New ArrayList
        If IsNothing(reader) Then
            Return False
        End If
        While reader.Read

            If Not IsDBNull(reader("output")) Then
                mensajes.Add(reader("output"))
            End If
            retorno = True
        End While
        'getmensajes de exploracion en array mensajes
        ReDim mensajes_exp(mensajes.Count - 1)
        mensajes.CopyTo(mensajes_exp)

        reader.Close()
        Return retorno


    End Function

    ''' <summary>
    ''' Stores the given link and sets flgimp to 'S' in a single UPDATE. The url parameter shadows
    ''' the url property, so _url itself is not changed. The WHERE clause uses _coddoc and _codsii,
    ''' which are set by Leer or the caller rather than by codigodoc.
    ''' </summary>
    Function GrabaURL(ByVal url As String) As Boolean
        Dim retorno As Boolean
        Dim sql As String
        sql = "  UPDATE  venencabezado"
        sql &= " SET " & vbTab & "url" & vbTab & "= '" & TextoSql(url) & "'"
        sql &= " ," & vbTab & "flgimp= 'S'"

        ' All four key values are concatenated bare, so an empty one leaves the statement without
        ' a right-hand operand.
        sql &= " WHERE coddoc = " & _coddoc
        sql &= " AND  codsii = " & _codsii
        sql &= " AND   grudoc = " & _grudoc
        sql &= " AND   numinv = " & _numinv

        If _bd.EjecutarSQL(sql) Then
            retorno = True
        Else
            retorno = False
        End If
        _bd.CerrarBD()
        Return retorno

    End Function

    ''' <summary>
    ''' Finds the grudoc 10 row whose numinv..numinvfin range contains the current _numinv, and
    ''' copies its range, location, center, date and totals into this instance. For example, with a
    ''' stored row covering 100 to 150 and _numinv "120", the row matches and _numinv becomes 100
    ''' and _numinvfin 150.
    ''' </summary>
    Function Buscar_Boletas() As Boolean

        Dim sql As String
        ' The value sits on the left of BETWEEN, so the test is numinv <= value <= numinvfin on
        ' each stored row. Without ORDER BY, the server decides which of several overlapping rows
        ' is read first.
        sql = "select * from VenEncabezado where "
        sql &= _numinv
        sql &= " BETWEEN numinv and numinvfin "
        sql &= "and coddoc = "
        sql &= codigodoc
        sql &= " and grudoc= 10 "

        Dim reader As SqlClient.SqlDataReader
        reader = _bd.obtenerDatos(sql)
        ' A Nothing reader returns False before Close. When no row is found, the fields stay
        ' untouched and the result is False.
        If Not IsNothing(reader) Then
            If reader.Read Then
                If Not IsDBNull(reader("coddoc")) Then
                    _coddoc = reader("coddoc")
                End If
                If Not IsDBNull(reader("numinv")) Then
                    _numinv = reader("numinv")
                End If
                If Not IsDBNull(reader("numinvfin")) Then
                    _numinvfin = reader("numinvfin")
                End If
                If Not IsDBNull(reader("codloc")) Then
                    _codloc = reader("codloc")
                End If
                If Not IsDBNull(reader("codcen")) Then
                    _codcen = reader("codcen")
                End If
                If Not IsDBNull(reader("fecdoc")) Then
                    _fecdoc = reader("fecdoc")
                End If
                If Not IsDBNull(reader("exento")) Then
                    _exento = reader("exento")
                End If
                If Not IsDBNull(reader("neto")) Then
                    _neto = reader("neto")
                End If
                If Not IsDBNull(reader("iva")) Then
                    _iva = reader("iva")
                End If
                If Not IsDBNull(reader("total")) Then
                    _total = reader("total")
                End If

                Buscar_Boletas = True
            Else
                Buscar_Boletas = False
            End If
        Else
            Return False
        End If
        reader.Close()
    End Function

    ''' <summary>
    ''' Checks whether the current _numinvfin falls inside another grudoc 10 row's range. On a match
    ''' it loads that other row into this instance, replacing _numinv and the other copied fields.
    ''' </summary>
    Function Buscar_BoletaAFinal() As Boolean

        Dim sql As String
        sql = "select * from VenEncabezado where "
        sql &= _numinvfin
        sql &= " BETWEEN numinv and numinvfin "
        sql &= "and coddoc = "
        sql &= codigodoc
        sql &= " and grudoc= 10 "
        ' The row with the current numinv is excluded. With this range at 100 to 150 and another
        ' at 140 to 200, 150 lies in 140..200 and 140 is not 100, so True is returned and the
        ' instance now holds the 140 row.
        sql &= " and numinv <> " & numinv

        Dim reader As SqlClient.SqlDataReader
        reader = _bd.obtenerDatos(sql)
        If Not IsNothing(reader) Then
            If reader.Read Then
                If Not IsDBNull(reader("coddoc")) Then
                    _coddoc = reader("coddoc")
                End If
                If Not IsDBNull(reader("numinv")) Then
                    _numinv = reader("numinv")
                End If
                If Not IsDBNull(reader("numinvfin")) Then
                    _numinvfin = reader("numinvfin")
                End If
                If Not IsDBNull(reader("codloc")) Then
                    _codloc = reader("codloc")
                End If
                If Not IsDBNull(reader("fecdoc")) Then
                    _fecdoc = reader("fecdoc")
                End If
                If Not IsDBNull(reader("exento")) Then
                    _exento = reader("exento")
                End If
                If Not IsDBNull(reader("neto")) Then
                    _neto = reader("neto")
                End If
                If Not IsDBNull(reader("iva")) Then
                    _iva = reader("iva")
                End If
                If Not IsDBNull(reader("total")) Then
                    _total = reader("total")
                End If

                Buscar_BoletaAFinal = True
            Else
                Buscar_BoletaAFinal = False
            End If
        Else
            Return False
        End If
        reader.Close()
    End Function

    ''' <summary>
    ''' Writes a range record through sp_VenGrabar_Registro_Boletas, using the same argument order
    ''' as Grabar for its common part but without Trim, CInt or references 4 and 5. _numinvfin is
    ''' added at the end. Unlike Grabar, it does not change _isondatabase or call CerrarBD.
    ''' </summary>
    Function Grabar_Registro_Boletas() As Boolean
        Dim sql As String
        sql = "exec sp_VenGrabar_Registro_Boletas "
        sql &= _grudoc
        sql &= ", " & codigodoc
        sql &= ", " & _codsii
        sql &= ", " & _numinv
        sql &= ", 0" & _numleg

        ' _fecdoc goes through the default culture conversion here, not the explicit format Grabar
        ' uses first.
        sql &= ", '" & _fecdoc & "'"
        sql &= ", '" & TextoSql(_fecven) & "'"

        sql &= ", " & _rutcte
        ' References are sent as numbers here, so a docref with letters breaks this statement,
        ' although Grabar accepts it as quoted text.
        sql &= ", 0" & _tipref1
        sql &= ", 0" & _docref1
        sql &= ", 0" & _tipref2
        sql &= ", 0" & _docref2

        sql &= ", 0" & _tipref3

        sql &= ", 0" & _docref3

        sql &= ", 0" & _codmon
        sql &= ", 0" & _monpar.Replace(",", ".")

        sql &= ", 0" & _codbod
        sql &= ", 0" & _boddes
        sql &= ", 0" & _codcen
        sql &= ", '" & TextoSql(_flgimp) & "'"


        sql &= ", '" & TextoSql(_glosa) & "'"
        sql &= ", '" & TextoSql(_gloser) & "'"
        sql &= ", 0" & _subtotal
        sql &= ", 0" & _descuentos
        sql &= ", 0" & _recargos
        sql &= ", 0" & _neto
        sql &= ", 0" & _iva
        sql &= ", 0" & _total

        sql &= ", 0" & _codpag
        sql &= ", 0" & _plapag
        sql &= ", 0" & _codlis
        sql &= ", 0" & _codloc
        sql &= ", 0" & _codcon
        sql &= ", 0" & _codsuc

        sql &= ", 0" & _exento
        sql &= ", 0" & _codven

        sql &= ", '" & TextoSql(_pattra) & "'"
        sql &= ", 0" & _ruttra
        sql &= ", '" & TextoSql(_digtra) & "'"

        sql &= ", '" & TextoSql(_dirdes) & "'"
        sql &= ", '" & TextoSql(_regdes) & "'"
        sql &= ", '" & TextoSql(_ciudes) & "'"
        sql &= ", '" & TextoSql(_comdes) & "'"

        sql &= ", '" & TextoSql(_coment) & "'"
        sql &= ", 0" & _motivo
        sql &= ", 0" & _codana
        sql &= ", '" & login_id & "'"
        sql &= ", '" & FechaSrv & "'"
        sql &= ", '" & login_id & "'"
        sql &= ", '" & FechaSrv & "'"
        sql &= ", '" & TextoSql(_fecref1) & "'"
        sql &= ", '" & TextoSql(_fecref2) & "'"
        sql &= ", '" & TextoSql(_fecref3) & "'"

        ' Appends ",00", which is a fixed zero in the slot where Grabar sends the bodori value.
        sql &= ",0" & 0
        sql &= ",0" & _numinvfin

        If _bd.EjecutarSQL(sql, False) Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets numinvfin on the grudoc 10 row that starts at _numinv, for the _coddoc code. The new
    ''' value comes from the numinvfin property, concatenated without a prefix.
    ''' </summary>
    Function ActualizaCorrelativoFinal() As Boolean
        Dim sql As String
        sql = " UPDATE venencabezado "
        sql &= "SET numinvfin =  " & numinvfin
        sql &= " WHERE numinv = 0" & _numinv
        sql &= " AND coddoc = 0" & coddoc
        sql &= " AND grudoc = 10"
        Return _bd.EjecutarSQL(sql, False)
    End Function

    ''' <summary>
    ''' Deletes a range record through its own procedure when _isondatabase is True. Afterwards it
    ''' leaves the flag True, just as Borrar does.
    ''' </summary>
    Function Borrar_Registro_Boletas() As Boolean
        Borrar_Registro_Boletas = False
        If _isondatabase Then
            'Ver Operatoria para aplicar delete.

            Dim sql As String
            sql = "exec sp_VenBorrar_Registro_Boletas "
            sql &= _grudoc
            sql &= "," & codigodoc
            sql &= "," & _numinv
            Borrar_Registro_Boletas = _bd.EjecutarSQL(sql, False)
        End If
        'Se marca para eliminar.
        _isondatabase = True
    End Function

    ''' <summary>
    ''' Sets estado 5 on the grudoc 50 row for _numinv and _coddoc. Both keys get a "0" prefix, so
    ''' empty values target number 0.
    ''' </summary>
    Function MarcaCentralizacion_Guia() As Boolean
        Dim sql As String
        sql = "UPDATE venencabezado "
        sql &= "SET ESTADO = 5 "
        sql &= "WHERE numinv = 0" & _numinv
        sql &= " AND coddoc = 0" & coddoc
        sql &= " AND grudoc = 50"
        Return _bd.EjecutarSQL(sql, False)
    End Function

    ''' <summary>
    ''' Records the consolidating document on this grudoc 50 row: codfac goes into tip_con and
    ''' numfac into doc_con, each with a "0" prefix.
    ''' </summary>
    Function MarcaCentralizacion2_Guia(ByVal numfac As String, ByVal codfac As String) As Boolean
        Dim sql As String
        sql = "UPDATE venencabezado "
        sql &= "SET tip_con = 0" & codfac
        sql &= ",doc_con = 0" & numfac
        sql &= " WHERE numinv = 0" & _numinv
        sql &= " AND coddoc = 0" & coddoc
        sql &= " AND grudoc = 50"
        Return _bd.EjecutarSQL(sql, False)
    End Function

    ''' <summary>
    ''' Clears tip_con and doc_con on every header that points to the given document, not only on
    ''' this instance. numfac is added without a prefix, so it must be non-empty numeric text.
    ''' </summary>
    Function elimina_consolidaguias(ByVal numfac As String, ByVal codfac As String) As Boolean
        Dim sql As String
        sql = "UPDATE venEncabezado "
        sql &= " SET tip_con=0 ,doc_con=0 "
        sql &= " WHERE venEncabezado.doc_con = " & numfac
        sql &= " AND tip_con = 0" & codfac
        Return _bd.EjecutarSQL(sql, False)
    End Function

    'Rutina que devuelve los saldos a las guias que se consolidaron.
    Function devolver_saldos(ByVal numfac As String, ByVal codfac As String) As Boolean
        ' Runs the same UPDATE as elimina_consolidaguias, so either call removes the same links.
        Dim sql As String
        sql = "UPDATE venencabezado "
        sql &= " SET tip_con=0 ,doc_con=0 "
        sql &= " WHERE venEncabezado.doc_con = " & numfac
        sql &= " AND tip_con = 0" & codfac

        Return _bd.EjecutarSQL(sql, False)
    End Function

    ''' <summary>
    ''' Returns True and sets saltarstock to 1 when a codsii 50 or 52 header has tip_con equal to
    ''' codigodoc and doc_con equal to the current _numinv. Otherwise it leaves saltarstock at 0.
    ''' Grabar only sees the flag if no other resetting method runs in between.
    ''' </summary>
    Function desde_guia() As Boolean
        saltarstock = 0
        Dim sql As String

        sql = "  SELECT numinv"
        sql &= "  FROM venencabezado "
        ' Both codes are matched, and _numinv is trimmed and prefixed with 0 so that an empty
        ' number compares with 0.
        sql &= "  WHERE(codsii = 50 Or codsii = 52)"
        sql &= " AND tip_con = 0" & codigodoc
        sql &= "  AND doc_con = 0" & _numinv.Trim

        Dim reader As SqlClient.SqlDataReader
        reader = _bd.obtenerDatos(sql)

        If Not IsNothing(reader) Then
            ' Only the first row matters, and the reader is closed on this early-return path too.
            If reader.Read Then
                If Not IsDBNull(reader("numinv")) Then
                    saltarstock = 1
                    reader.Close()
                    Return True
                End If
            End If
            reader.Close()
        End If
        Return False
    End Function
    ''' <summary>
    ''' Builds the sp_venListadoDocumentos call from the filter dictionary and returns the DataSet
    ''' from _bd. Every other key read below must be present, or the Dictionary indexer raises
    ''' KeyNotFoundException.
    ''' </summary>
    Function Lista_DocumentoS(ByVal filtro As Dictionary(Of String, String)) As DataSet
        ' Adds "login" = "*" and "unineg" = "0" to the caller's dictionary when missing, so the
        ' caller sees these keys afterwards.
        If Not filtro.ContainsKey("login") Then
            filtro("login") = "*"
        End If
        If Not filtro.ContainsKey("unineg") Then
            filtro("unineg") = 0
        End If
        Dim sql As String

        ' Values are positional and quoted after TextoSql. login_id is inserted between
        ' puntoventa/codpag and the login filter without TextoSql.
        sql = "  sp_venListadoDocumentos "
        sql &= " '" & TextoSql(filtro("GruDoc")) & "'"
        sql &= ", '" & TextoSql(filtro("CodDoc")) & "'"
        sql &= ", '" & TextoSql(filtro("FecIni")) & "'"
        sql &= ", '" & TextoSql(filtro("FecFin")) & "'"
        sql &= ", '" & TextoSql(filtro("Rut")) & "'"
        sql &= ", '" & TextoSql(filtro("FlgImp")) & "'"

        sql &= ", '" & TextoSql(filtro("codloc")) & "'"
        sql &= ", '" & TextoSql(filtro("contab")) & "'"

        sql &= ", '" & TextoSql(filtro("puntoventa")) & "'"
        sql &= ", '" & TextoSql(filtro("codpag")) & "'"
        sql &= ", '" & login_id & "'"
        sql &= ", '" & TextoSql(filtro("login")) & "'"
        sql &= ", '" & TextoSql(filtro("vendedor")) & "'"
        sql &= ", '" & TextoSql(filtro("cajero")) & "'"
        sql &= ", '" & TextoSql(filtro("unineg")) & "'"


        ' The statement is stored first and then run by ObtenerDataset, so these two calls must
        ' stay in this order.
        _bd.SetSentencia(sql)
        Return _bd.ObtenerDataset

    End Function

    ''' <summary>
    ''' Same pattern for sp_venListadoGuias. Here no defaults are added, so all eight keys must be
    ''' in the dictionary.
    ''' </summary>
    Function Lista_Guias(ByVal filtro As Dictionary(Of String, String)) As DataSet
        Dim sql As String

        sql = "  sp_venListadoGuias "
        sql &= " '" & TextoSql(filtro("GruDoc")) & "'"
        sql &= ", '" & TextoSql(filtro("CodDoc")) & "'"
        sql &= ", '" & TextoSql(filtro("FecIni")) & "'"
        sql &= ", '" & TextoSql(filtro("FecFin")) & "'"
        sql &= ", '" & TextoSql(filtro("Rut")) & "'"
        sql &= ", '" & TextoSql(filtro("Filtro")) & "'"
        sql &= ", '" & TextoSql(filtro("codloc")) & "'"
        sql &= ", '" & TextoSql(filtro("solotraslado")) & "'"

        _bd.SetSentencia(sql)
        Return _bd.ObtenerDataset

    End Function


    ''' <summary>
    ''' Calls the same listing procedure as Lista_DocumentoS with only its first six filter values,
    ''' and copies the rows into a new DataTable. It also resets saltarstock to 0.
    ''' </summary>
    Function Listado_reader(ByVal filtro As Dictionary(Of String, String)) As DataTable
        Dim sql As String
        Dim reader As SqlClient.SqlDataReader
        Dim retorno As New DataTable
        saltarstock = 0
        sql = "  sp_venListadoDocumentos "
        sql &= " '" & TextoSql(filtro("GruDoc")) & "'"
        sql &= ", '" & TextoSql(filtro("CodDoc")) & "'"
        sql &= ", '" & TextoSql(filtro("FecIni")) & "'"
        sql &= ", '" & TextoSql(filtro("FecFin")) & "'"
        sql &= ", '" & TextoSql(filtro("Rut")) & "'"
        sql &= ", '" & TextoSql(filtro("FlgImp")) & "'"

        reader = _bd.obtenerDatos(sql)

        ' DataTable.Load consumes the reader. The explicit Close afterwards only releases it.
        retorno.Load(reader)
        reader.Close()

        Return retorno

    End Function


    ''' <summary>
    ''' Loads references 1 to 5 from the header with the given codsii and numinv, but only if one of
    ''' its tipref columns equals 802. The parameters shadow the properties of the same names, so
    ''' the instance's own numinv is not used or changed.
    ''' </summary>
    Function Leer_NP(ByVal codsii As String, ByVal numinv As String) As Boolean
        Dim sql As String
        Dim reader As SqlClient.SqlDataReader
        Dim valida As Boolean = False
        saltarstock = 0
        sql = " SELECT grudoc,coddoc,numinv"
        sql &= "   ,[tipref1]"
        sql &= " ,[docref1]"
        sql &= " ,[fecref1]"
        sql &= " ,[tipref2]"
        sql &= " ,[docref2]"
        sql &= " ,[fecref2]"
        sql &= " ,[tipref3]"
        sql &= " ,[docref3]"
        sql &= " ,[fecref3]"
        sql &= " ,[tipref4]"
        sql &= " ,[docref4]"
        sql &= " ,[fecref4]"
        sql &= " ,[tipref5]"
        sql &= " ,[docref5]"
        sql &= " ,[fecref5]"

        sql &= " FROM [venEncabezado]"

        ' IN checks the constant against the five columns, so a match in any one position
        ' qualifies the row.
        sql &= " WHERE 802 in (tipref1,tipref2,tipref3,tipref4,tipref5)"

        sql &= " AND numinv = " & numinv
        sql &= " AND codsii = " & codsii

        ' The references are cleared to "0" first, so a miss leaves zeros rather than the previous
        ' document's values. A null column in a matching row also stays "0".
        _tipref1 = 0
        _tipref2 = 0
        _tipref3 = 0
        _tipref4 = 0
        _tipref5 = 0

        _docref1 = 0
        _docref2 = 0
        _docref3 = 0
        _docref4 = 0
        _docref5 = 0

        reader = _bd.obtenerDatos(sql)
        If Not IsNothing(reader) Then
            If reader.Read Then
                If Not IsDBNull(reader("tipref1")) Then
                    _tipref1 = reader("tipref1")
                End If
                If Not IsDBNull(reader("docref1")) Then
                    _docref1 = reader("docref1")
                End If

                If Not IsDBNull(reader("tipref2")) Then
                    _tipref2 = reader("tipref2")
                End If
                If Not IsDBNull(reader("docref2")) Then
                    _docref2 = reader("docref2")
                End If

                If Not IsDBNull(reader("tipref3")) Then
                    _tipref3 = reader("tipref3")
                End If
                If Not IsDBNull(reader("docref3")) Then
                    _docref3 = reader("docref3")
                End If

                If Not IsDBNull(reader("tipref4")) Then
                    _tipref4 = reader("tipref4")
                End If
                If Not IsDBNull(reader("docref4")) Then
                    _docref4 = reader("docref4")
                End If

                If Not IsDBNull(reader("tipref5")) Then
                    _tipref5 = reader("tipref5")
                End If
                If Not IsDBNull(reader("docref5")) Then
                    _docref5 = reader("docref5")
                End If

                valida = True
            End If
        End If
        reader.Close()
        Return valida

    End Function
    ''' <summary>
    ''' Deletes through sp_venBorrarVale with the fixed last argument 1 when _isondatabase is True.
    ''' It uses _coddoc, _codloc and _codbod without prefixes, so these must hold numbers, and it
    ''' leaves the flag True afterwards.
    ''' </summary>
    Function Borrar_Vale() As Boolean
        Borrar_Vale = False
        If _isondatabase Then
            'Ver Operatoria para aplicar delete.
            Dim sql As String
            sql = "exec sp_venBorrarVale "
            sql &= _grudoc
            sql &= ", " & _coddoc
            sql &= ", " & _numinv
            sql &= ", " & _codloc
            sql &= ", " & _codbod
            sql &= ", " & 1
            Borrar_Vale = _bd.EjecutarSQL(sql, False)
        End If
        'Se marca para eliminar.
        _isondatabase = True
    End Function
    ''' <summary>
    ''' Returns the rows of sp_vendocumentos_usoREF for the given codsii and number as a DataTable,
    ''' then calls CerrarBD. Long arguments cannot be empty, so the statement is always complete.
    ''' </summary>
    Function ReferenciasDocumento(ByVal codsii As Long, ByVal numero As Long) As DataTable
        Dim sql As String
        Dim dt As New DataTable
        Dim reader As SqlClient.SqlDataReader

        sql = " exec [dbo].[sp_vendocumentos_usoREF] " & codsii
        sql = sql & ", " & numero

        reader = _bd.obtenerDatos(sql)
        dt.Load(reader)
        reader.Close()
        _bd.CerrarBD()
        Return dt
    End Function
    ''' <summary>
    ''' Returns one row per distinct fecing among pvtPagos rows with tipopago 2, holding the largest
    ''' glosa of that group. Rows come newest fecing first. The codsii and numero arguments do not
    ''' reach the query.
    ''' </summary>
    Function UltimaOperacion(ByVal codsii As Long, ByVal numero As Long) As DataTable
        Dim sql As String
        Dim dt As New DataTable
        Dim reader As SqlClient.SqlDataReader

        sql = "  SELECT max([glosa]) FROM [pvtPagos] where tipopago=2"
        sql = sql & " GROUP BY fecing"
        sql = sql & " ORDER BY fecing DESC"

        reader = _bd.obtenerDatos(sql)
        dt.Load(reader)
        reader.Close()
        _bd.CerrarBD()
        Return dt
    End Function

    ''' <summary>
    ''' True when InvReferenciasKit has a row with this tipodoc and numdoc. The consumo and entrada
    ''' values are not examined, and saltarstock is reset to 0 on every call.
    ''' </summary>
    Function EstadoKit(ByVal codsii As String, ByVal numinv As String) As Boolean
        Dim sql As String
        Dim reader As SqlClient.SqlDataReader
        Dim valida As Boolean = False
        saltarstock = 0
        sql = " SELECT consumo, entrada FROM InvReferenciasKit"
        sql &= " WHERE "
        sql &= "  tipodoc = " & codsii
        sql &= " AND numdoc = " & numinv


        reader = _bd.obtenerDatos(sql)
        If Not IsNothing(reader) Then
            If reader.Read Then
                valida = True
            End If
        End If
        reader.Close()
        Return valida

    End Function
    ''' <summary>
    ''' Builds the DataSet behind a printed document on a separate SqlConnection opened from StrCon.
    ''' Company data, the template procedure's result sets and the three quality tables are filled
    ''' into one DataSet, and then the first four tables are renamed by position.
    ''' </summary>
    Function Ds_Plantilla(ByVal diseño As Integer, ByVal correlativocalidad As Long) As DataSet
        'crea dataset

        Dim ds As New DataSet
        Dim sql As String = ""
        Dim adp As SqlClient.SqlDataAdapter
        ' A dedicated connection is used because the adapter fills the DataSet through repeated
        ' commands. The Finally block disposes it even when a fill raises, and the exception still
        ' reaches the caller.
        Dim Conexion As New SqlClient.SqlConnection(StrCon)

        Try
            Conexion.Open()
            'crea un adaptador 
            adp = New SqlClient.SqlDataAdapter(sql, Conexion)

            ds.DataSetName = "Datos"

            ' rutempresa gets a "0" prefix. This first Fill makes the company table index 0, which
            ' the renaming below relies on.
            adp.SelectCommand.CommandText = "sp_Registro_Sel 0" & rutempresa
            adp.Fill(ds, "empresa")
            ' A non-numeric codsii becomes "0" in the field itself, so the instance keeps 0 after
            ' this call.
            If Not IsNumeric(_codsii) Then
                _codsii = 0
            End If

            ' When the procedure returns several result sets, the adapter names them Datos, Datos1
            ' and so on. These then occupy indexes 1 onward.
            sql = "sp_VenPlantillaDocumentos " & diseño
            sql &= ", " & _grudoc
            sql &= ", " & _coddoc
            sql &= ", " & _codsii
            sql &= ", " & _numinv
            adp.SelectCommand.CommandText = sql
            adp.Fill(ds, "Datos")
            ' Any non-zero design ignores the correlativocalidad argument and takes the value from
            ' FrmGeneraCertificado.UltimoCorrelativo instead.
            If diseño <> 0 Then
                correlativocalidad = FrmGeneraCertificado.UltimoCorrelativo()
            End If
            ' The same correlativo selects the quality header, detail and protocol rows. These
            ' tables are appended after the template tables.
            sql = "select * from addCalidadEnc WHERE correlativo= " & correlativocalidad
            adp.SelectCommand.CommandText = sql
            adp.Fill(ds, "Encabezado Calidad")
            sql = "select * from addCalidadDetalle WHERE correlativo= " & correlativocalidad
            adp.SelectCommand.CommandText = sql
            adp.Fill(ds, "Detalle Calidad")
            sql = "select * from addCalidadProtocolo WHERE correlativo= " & correlativocalidad
            adp.SelectCommand.CommandText = sql
            adp.Fill(ds, "Protocolo")

            ' Renaming is positional. At least four tables must exist by now, or Tables(3) raises,
            ' and a template procedure that returns a different number of result sets shifts which
            ' table gets which name.
            ds.Tables(0).TableName = "Datos Empresa"
            ds.Tables(1).TableName = "Encabezado"
            ds.Tables(2).TableName = "Detalle"
            ds.Tables(3).TableName = "Datos Cliente"

            'cierra conexion
            Conexion.Close()
        Finally
            If Not Conexion Is Nothing Then
                Conexion.Dispose()
            End If
        End Try

        'retorna dataset
        Return ds

    End Function


    ''' <summary>
    ''' Sends only reference 1, with login_id, to sp_venActualiza_Referencias. It does nothing and
    ''' returns False unless _isondatabase is True, and it sets the flag to True in both cases.
    ''' </summary>
    Function ActualizaReferencias() As Boolean
        Dim retorno As Boolean = False
        If _isondatabase Then

            Dim sql As String
            sql = " sp_venActualiza_Referencias   "
            sql &= _grudoc
            sql &= ", " & _coddoc
            sql &= ", " & _codsii
            sql &= ", " & _numinv
            sql &= ", " & _docref1
            sql &= ", " & _tipref1
            sql &= ", '" & login_id & "'"

            retorno = _bd.EjecutarSQL(sql, False)

        End If
        _isondatabase = True
        Return retorno
    End Function

    ''' <summary>
    ''' Takes one arbitrary header row and copies its numinv, coddoc and codsii, using "0" for
    ''' nulls. It returns True when the table has at least one row.
    ''' </summary>
    Function PrimerDoc() As Boolean
        Dim sql As String
        Dim reader As SqlClient.SqlDataReader
        Dim valida As Boolean = False
        saltarstock = 0
        ' Without ORDER BY or WHERE, the server decides which row TOP(1) returns, so the result is
        ' not tied to any document key.
        sql = " SELECT top(1) *  FROM VENENCABEZADO "


        reader = _bd.obtenerDatos(sql)
        If Not IsNothing(reader) Then
            If reader.Read Then

                If Not IsDBNull(reader("numinv")) Then
                    _numinv = reader("numinv")
                Else
                    _numinv = 0
                End If
                If Not IsDBNull(reader("coddoc")) Then
                    _coddoc = reader("coddoc")
                Else
                    _coddoc = 0
                End If
                If Not IsDBNull(reader("codsii")) Then
                    _codsii = reader("codsii")
                Else
                    _codsii = 0
                End If

                valida = True
            End If
        End If
        reader.Close()
        Return valida

    End Function

    ''' <summary>
    ''' Prepares text for a quoted SQL literal by doubling each single quote, so it's becomes it''s.
    ''' Nothing becomes "", which is why fields still Nothing are written as ''.
    ''' </summary>
    Private Shared Function TextoSql(ByVal valor As String) As String
        If valor Is Nothing Then
            Return ""
        End If
        Return valor.Replace("'", "''")
    End Function

End Class
