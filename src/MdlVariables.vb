' Shared module state and helpers: public fields hold values that other code sets and reads, such
' as connection settings, the current user and company, and temporary values. Log is the entry
' point for file logging. It hands off to ErrorLog, which appends to one file per day and writes a
' block of machine details only when that day's file is first created. ConexionOK tests the server
' with short timeouts, and validar_coneccion adds a visible warning on top of it. Insertar_Log
' records this process in a database table, and the remaining helpers show message boxes, Event
' Log entries or corner balloon alerts.
Imports CifraSol
Imports DevComponents.DotNetBar
Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports System.Net.Mail

Module MdlVariables

    Public abrirdoc As Boolean = False
    Public folio As String = ""


    'VARIABLES COMPARTIDAS

    Public version_Sistema As String = ""
    'variables temp
    Public numerodoc As String
    Public numerodoc2 As String
    Public codigocte As String
    Public codigobus As String
    Public codigosuc As String
    Public codigodoc As String
    Public codigopag As String
    Public grupodoc As String
    Public login_id As String
    ''' <summary>
    ''' Both paths sit next to the running executable; dirdellog is the folder that trace,
    ''' ConexionOK and validar_coneccion pass to Log.
    ''' </summary>
    Public dirini As String = My.Application.Info.DirectoryPath & "\config.ini"
    Public dirdellog As String = My.Application.Info.DirectoryPath & "\Log"
    ''' <summary>
    ''' Connection string used by Insertar_Log; it must be set before that call, and ConexionOK does
    ''' not use it.
    ''' </summary>
    Public StrCon As String
    Public FechaServidor As Date
    Public server_version As String = ""

    ''' <summary>
    ''' mi_Servidor, usuario and pass build ConexionOK's connection string, and mi_Servidor also
    ''' appears in the daily log header.
    ''' </summary>
    Public mi_Servidor As String
    Public usuario As String
    Public pass As String
    Public puerto As String
    ''' <summary>
    ''' The log header reports this as active only when it is exactly "1".
    ''' </summary>
    Public carga_inicial As String
    Public uni_export As String
    Public uni_import As String
    ''' <summary>
    ''' Although an Integer, it is compared with "1" in the log header, which VB converts for the
    ''' comparison.
    ''' </summary>
    Public carga_sensor As Integer
    Public time_sensor As Integer
    Public show_tray As Integer

    Public mensajes_exp() As String
    ''' <summary>
    ''' sErrorTime and sLogFormat are overwritten on every ErrorLog call; sLogFormat is the
    ''' timestamp prefix of each entry.
    ''' </summary>
    Public sErrorTime As String
    Public sLogFormat As String
    ''' <summary>
    ''' Holds the path of the last file ErrorLog wrote successfully.
    ''' </summary>
    Public logfile As String
    Public number_ex As Integer

    ''' <summary>
    ''' Replaced by each Mensaje_Balloom call, so it refers only to the most recent balloon.
    ''' </summary>
    Dim m_AlertOnLoad As DevComponents.DotNetBar.Balloon
    ''' <summary>
    ''' Filled with bold-wrapped text by Mensaje_Balloom just before it creates the balloon.
    ''' </summary>
    Public msjballoon1 As String
    Public msjballoon2 As String


    ''' <summary>
    ''' Together with Log's info_error argument, decides whether Log pumps pending UI messages.
    ''' </summary>
    Public informar_errores As Boolean = True
    Public msg_error_bd As Boolean = True
    Public saltarstock As Integer = 0
    Public mensaje_ex As String = ""
    Dim count_errores As Integer




    'configuraciones generales
    Public log_activo As Boolean = True
    Public edicion_rapida As Boolean = False



    Public DicDatos As New Dictionary(Of String, String)

    Public txtdircte_G As String = ""
    Public txtfoncte_G As String = ""
    Public txtfaxcte_G As String = ""
    Public txtCiudad_G As String = ""
    Public txtrutCliente_G As String = ""
    Public cmbregcte_G As Integer = 0
    Public cmbciucte_G As Integer = 0
    Public cmbcomcte_G As Integer = 0


    'IMPRESORAS
    Public default_printer As String
    Public imp_doc_elec As String
    Public imp_bol_elec As String

    'SERVIDOR
    Public hosts As Integer
    Public cont_consultas As Integer

    'VARIABLES PARA EL USO DE SP
    Public retornoInteger As Long
    Public mensaje_exeption As String
    Public modoexit As String

    Public empresa_id As String
    Public bdempresa As String
    Public rutempresa As String


    'variables sistema prixus
    Public ruta_addon1 As String
    Public ruta_addon2 As String
    Public ruta_addon3 As String
    Public ruta_addon4 As String
    Public ruta_addon5 As String
    Public desc_addon1 As String
    Public desc_addon2 As String
    Public desc_addon3 As String
    Public desc_addon4 As String
    Public desc_addon5 As String


    'Activar nuevo Registro
    Public nuevo_registro As Boolean = False
    Public nuevo_registro_ok As Boolean
    Public abrir_comprobante As Boolean = False
    Public passencryp As String

    ' BANDERA PARA SABER SI TERMINO CARGA INICIAL
    Public terminarapp As Boolean = False
    Public tablatemp As String
    Public retornoString As String

    'Variable para el proxy
    Public proxy As Boolean = False
    Public myProxy As WebProxy

    Public Tipo_Analisis As Integer

    'Para saber si esta cerrado o el ticket de restaurant
    Public Miproceso As Process

    Public FechaTicketDiario As Date
    Public imp_ticket_Inicial As Integer
    Public Control_Stock_Real As Integer
    Public mi_Lista As Integer
    Public mi_Local As Integer
    Public mi_Bodega1 As Integer
    Public maxdes As Integer

    'Variable para guardar mensaje de error en caso de perdida de conecxion con el sensor sql
    Public mensaje_error As String


    ''' <summary>
    ''' grava datos en logs prixus
    ''' </summary>
    ''' <param name="sPathName">ruta directorio</param>
    ''' <param name="sMsg">mensaje</param>
    ''' <param name="sMsg2">mensaje 2</param>
    ''' <remarks></remarks>
    Public Sub Log(ByVal sPathName As String, ByVal sMsg As String, Optional ByVal sMsg2 As String = Nothing, Optional ByVal MostrarMsgBox As Boolean = False, Optional ByVal TipoDeMsgBox As Windows.Forms.MessageBoxIcon = Windows.Forms.MessageBoxIcon.Asterisk, Optional ByVal titulo As String = "Cuadro de Mensaje", Optional ByVal info_error As Boolean = True)

        ' Writes the entry before any message box appears, so the file holds it while the modal
        ' box is still open.
        ErrorLog(sPathName, sMsg, sMsg2)

        ' Only sMsg is shown to the user; sMsg2 goes to the file alone.
        If MostrarMsgBox Then
            MessageBoxEx.Show(sMsg, titulo, MessageBoxButtons.OK, TipoDeMsgBox)
        End If
        ' DoEvents processes pending window messages so the UI can repaint after the write or the
        ' box.
        If informar_errores And info_error Then
            Application.DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Formats total physical memory with a unit picked by decimal thresholds but divided by powers
    ''' of 1024. For example, 8589934592 bytes passes 1000000000, divides by 1024 three times to 8
    ''' and yields "8.00 GB". Convert.ToInt32 rounds to a whole number before formatting, so 1500000
    ''' bytes becomes 1.43 and then "1 MB".
    ''' </summary>
    Public Function GetMemoriaRam() As String
        Dim memoriaRam As String = My.Computer.Info.TotalPhysicalMemory
        Dim mem As Decimal = CDec(memoriaRam)

        If mem >= 0 AndAlso mem <= CDec(999.999) Then
            memoriaRam = Format(Convert.ToInt32(CDec(memoriaRam)), "###,###,###,###,##0 bytes")
        ElseIf mem >= 1000 AndAlso mem <= CDec(999999.999) Then
            memoriaRam = Format(Convert.ToInt32(CDec(memoriaRam) / CDec(1024)), "###,###,###,##0 KB")
        ElseIf mem >= 1000000 AndAlso mem <= CDec(999999999.999) Then
            memoriaRam = Format(Convert.ToInt32(CDec(memoriaRam) / CDec(1024) / CDec(1024)), "###,###,##0 MB")
        ElseIf mem >= 1000000000 Then
            memoriaRam = Format(Convert.ToInt32(CDec(memoriaRam) / CDec(1024) / CDec(1024) / CDec(1024)), "#,###.00 GB")
        End If
        Return memoriaRam

    End Function

    ''' <summary>
    ''' Crea los logs 
    ''' </summary>
    ''' <param name="sPathName">ruta log</param>
    ''' <param name="sErrMsg1">mensaje principal</param>
    ''' <param name="sErrMsg2">mensaje opcional</param>
    ''' <remarks></remarks>
    Public Sub ErrorLog(ByVal sPathName As String, ByVal sErrMsg1 As String, Optional ByVal sErrMsg2 As String = Nothing)
        Try

            ' Creates the folder on first use, including any missing parent folders.
            If Not (Directory.Exists(sPathName)) Then
                Directory.CreateDirectory(sPathName)
            End If

            sErrorTime = Date.Now.ToShortDateString().Replace("/", "")
            sLogFormat = Date.Now.ToShortDateString().Replace("-", "/") & " " & Date.Now.ToLongTimeString() & " ==> "
            ' The name comes from the short date with "/" replaced by "-", so all writes on the
            ' same day go to one file, and the exact name follows the machine's date format.
            Dim sLogName As String = "Lannevex_Log_" + Date.Now.ToShortDateString().Replace("/", "-") + ".log"

            Dim NLogfile As String = System.IO.Path.Combine(sPathName, sLogName)

            If Not (System.IO.File.Exists(NLogfile)) Then
                ' Only the first write of a day creates the file, so only that entry gets this
                ' header of system details, after any sErrMsg2 the caller passed in.
                sErrMsg2 = sErrMsg2 & vbCrLf & _
                                    "                        SISTEMA: " + Application.ProductName + " Version: " + Application.ProductVersion


                sErrMsg2 = sErrMsg2 & vbCrLf & _
                           "                        SERVIDOR :" + mi_Servidor

                ' IntPtr.Size reports the bitness of this process, not of the operating system.
                sErrMsg2 += vbCrLf & _
                                   "                        SISTEMA OPERATIVO:" + My.Computer.Info.OSFullName & IIf(IntPtr.Size = 8, " 64 Bits", " 32 Bits")


                sErrMsg2 = sErrMsg2 & vbCrLf & _
                                  "                        RAM: " + GetMemoriaRam()
                sErrMsg2 = sErrMsg2 & vbCrLf & _
                                  "                        PC Name: " + My.Computer.Name
                sErrMsg2 = sErrMsg2 & vbCrLf & _
                            "                        USUARIO WINDOWS: " + My.User.Name
                sErrMsg2 = sErrMsg2 & vbCrLf & _
                                  "                        FRAMEWORK VERSION: " + System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion


                sErrMsg2 = sErrMsg2 & vbCrLf & _
                                  "                        DIRECTORIO INSTALACIÓN: " + My.Application.Info.DirectoryPath

                sErrMsg2 += vbCrLf & _
                                "                        CARGA INICIAL: " & IIf(carga_inicial = "1", "Activada", "Desactivada")

                sErrMsg2 += vbCrLf & _
                                     "                        SENSOR BD : " & IIf(carga_sensor = "1", "Activado", "Desactivado")

            End If


            ' Opens in append mode and creates the file if it does not exist.
            Dim w As StreamWriter = New StreamWriter(NLogfile, True)
            w.WriteLine(sLogFormat & sErrMsg1)
            ' In VB a string compared with Nothing treats Nothing as empty, so both null and ""
            ' skip the second line; on the first write of the day the header keeps it non-empty.
            If sErrMsg2 <> Nothing Then
                w.WriteLine("                        " & sErrMsg2)
            End If

            w.Flush()
            w.Close()
            w.Dispose()

            logfile = NLogfile

        Catch ex As Exception
            ' Any failure, such as a bad path or denied access, is swallowed; the only trace left
            ' is log_activo set to False.
            log_activo = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes a warning-level entry combining estado and the given line number to the log folder,
    ''' never showing a message box.
    ''' </summary>
    Public Sub trace(ByVal linea As Integer, ByVal estado As String, Optional ByVal adicional As String = "")
        Log(dirdellog, String.Format("TRACE – ‘{0}’", estado + "En linea :" & linea), adicional, False, MessageBoxIcon.Warning, "cell enter", True)
    End Sub

    Public Sub notificacion(ByVal titulo As String, ByVal mensaje As String, ByVal control_ As Control)

    End Sub

    ''' <summary>
    ''' With inicio True, it always inserts a row and selects the new identity. Otherwise it inserts
    ''' only if no row already matches all five values. Each row is identified by company, a fixed
    ''' system name, host name, process id and login.
    ''' </summary>
    Public Function Insertar_Log(ByVal inicio As Boolean)
        ' Any failure, including an unset StrCon, is caught and dropped, so the caller gets no
        ' sign of it.
        Try

            Dim miproceso_insert As Process = Process.GetCurrentProcess()
            Dim sSql As String = ""
            If inicio Then
                sSql = "INSERT INTO [PRIXUS].[dbo].[Log] "
                sSql += "(empresa,sistema,hostname,hostprocess, login_id) "
                sSql += "VALUES "
                sSql += "(@empresa,@sistema,@hostname, @hostprocess, @login_id) "
                sSql += "SELECT @@Identity"
            Else

                ' The existence check and the insert run as one batch in a single round trip.
                sSql = " IF NOT EXISTS (SELECT TOP(1)id_log FROM [PRIXUS].[dbo].[Log]"
                sSql += " WHERE empresa=@empresa AND sistema=@sistema AND hostname=@hostname"
                sSql += " AND hostprocess=@hostprocess AND login_id = @login_id)"
                sSql += " BEGIN INSERT INTO [PRIXUS].[dbo].[Log] "
                sSql += " (empresa,sistema,hostname,hostprocess, login_id) VALUES (@empresa,@sistema,@hostname, @hostprocess, @login_id)"
                sSql += " END"

            End If


            Dim myhostname As String = Dns.GetHostName()
            Using con As New SqlConnection(StrCon)
                Dim cmd As New SqlCommand(sSql, con)
                cmd.Parameters.AddWithValue("@empresa", rutempresa)
                cmd.Parameters.AddWithValue("@sistema", "Contabilidad")
                cmd.Parameters.AddWithValue("@hostname", myhostname)
                cmd.Parameters.AddWithValue("@hostprocess", miproceso_insert.Id)
                cmd.Parameters.AddWithValue("@login_id", MdlVariables.login_id)

                con.Open()
                ' ExecuteScalar's result, the identity in the first case, is discarded.
                cmd.ExecuteScalar()
            End Using
        Catch ex As Exception


        End Try


    End Function

    ''' <summary>
    ''' Returns True only when the connection to the Master catalog opens within 5 seconds and the
    ''' probe query runs within 3. Any exception is logged, stored in mensaje_error, and makes it
    ''' return False.
    ''' </summary>
    Public Function ConexionOK() As Boolean
        Dim sSql As String
        Dim DBConn As SqlConnection

        ' Built fresh from mi_Servidor, usuario and pass on every call, so changes to those fields
        ' take effect on the next check.
        Dim comexis As String = "Data Source=" + mi_Servidor + ";Initial Catalog=Master;" & _
                         "Persist Security Info=True;User ID=" + usuario + ";Password=" + pass + ";Connect Timeout=5"
        DBConn = New SqlConnection(comexis)

        Try
            DBConn.Open()

            ' The query result is not used; the check passes as long as it runs without throwing.
            sSql = "SELECT 1 FROM sysfiles"
            Dim ocmd As New SqlClient.SqlCommand(sSql, DBConn)
            ocmd.CommandTimeout = 3

            If ocmd.ExecuteNonQuery > 0 Then

            End If

            DBConn.Close()
            DBConn.Dispose()

            Return True

        Catch ex As Exception
            Log(dirdellog, String.Format("Perdida de Conexión Sensor BD – ‘{0}’", ex.Message), ex.Message, False, MessageBoxIcon.Asterisk, "Cuadro de Mensaje", True)

            ' Keeps the last failure text for other code to read after a False result.
            mensaje_error = ex.Message
            DBConn.Dispose()
            Return False
        End Try

    End Function

    Public Sub Error_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Error")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Sub Alerta_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Alerta")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Public Sub Info_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Información")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Returns the DialogResult as an Integer (Yes 6, No 7, Cancel 2), with Cancel as the default
    ''' button, so pressing Enter cancels.
    ''' </summary>
    Public Function Pregunta_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Confirmación") As Integer
        Return MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3)

    End Function

    ''' <summary>
    ''' Returns Yes 6 or No 7 as an Integer, with No as the default button.
    ''' </summary>
    Public Function PreguntaSimple_Msgbox(Optional ByVal mensaje As String = " ¿ Está Seguro ? ", Optional ByVal titulo As String = "Confirmación") As Integer
        Return MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)

    End Function


    ''' <summary>
    ''' Writes one entry to the Windows Event Log and returns False on any failure, including errors
    ''' while checking or registering the source.
    ''' </summary>
    Public Function WriteToEventLog(ByVal entry As String,
                                    Optional ByVal appName As String = "Alremex Company",
                                    Optional ByVal eventType As EventLogEntryType = EventLogEntryType.Error,
                                    Optional ByVal logName As String = "Prixus Ventas") As Boolean
        Dim objEventLog As New EventLog()

        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(appName) Then

                ' Registering a source ties appName to logName; if appName is already registered,
                ' its existing log is used and logName is ignored.
                EventLog.CreateEventSource(appName,
                                              logName)
            End If

            objEventLog.Source = appName

            'WriteEntry is overloaded; this is one
            'of 10 ways to call it
            objEventLog.WriteEntry(entry, eventType)
        Catch Ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Uses only the text before the first comma, which must parse as an IP address; a host name
    ''' makes IPAddress.Parse throw, and this function does not catch that.
    ''' </summary>
    Private Function Ping(ByVal direccion As String) As Boolean

        Dim direccion_ip() As String = direccion.Split(",")
        direccion = direccion_ip(0)
        Dim objetoPing As New System.Net.NetworkInformation.Ping
        Dim objetoRespuesta As System.Net.NetworkInformation.PingReply
        Dim objDireccionCorrecta As System.Net.IPAddress

        objDireccionCorrecta = Net.IPAddress.Parse(direccion)
        objetoRespuesta = objetoPing.Send(objDireccionCorrecta)

        If objetoRespuesta.Status = System.Net.NetworkInformation.IPStatus.Success Then

            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Because ConexionOK already logs its own exception, a failed check writes two entries: the
    ''' detailed one and this one. This second entry also shows a warning box with mensaje and
    ''' mensaje2.
    ''' </summary>
    Public Function validar_coneccion(Optional ByVal mensaje As String = "", Optional ByVal mensaje2 As String = "") As Boolean
        Try

            If ConexionOK() Then
                Return True
            Else
                Log(dirdellog, String.Format("ERROR – ‘{0}’", "Sin Conexión " + mensaje), mensaje2, True, MessageBoxIcon.Warning, "Error al Conectar", True)
                Return False
            End If


        Catch ex As Exception

            ' Reached only if ConexionOK itself throws outside its own handler, and it reports the
            ' same warning as the False branch.
            Log(dirdellog, String.Format("ERROR – ‘{0}’", "Sin Conexión " + mensaje), mensaje2, True, MessageBoxIcon.Warning, "Error al Conectar", True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Shows a DotNetBar balloon in the bottom-right corner of the screen that holds obj. tipo
    ''' picks the balloon class from 1 to 4, and any other value shows nothing. The four branches
    ''' differ only in the class they create, and exceptions are swallowed.
    ''' </summary>
    Public Sub Mensaje_Balloom(ByVal obj As Object, ByVal mensaje1 As String, ByVal mensaje2 As String, ByVal tiempo As Integer, Optional ByVal tipo As Integer = 1)
        Try
            Select Case tipo
                Case 1
                    msjballoon1 = "<b>" & mensaje1 & "</b>"
                    msjballoon2 = "<b>" & mensaje2 & "</b>"

                    m_AlertOnLoad = New BalloonInfo()
                    Dim workingArea As Rectangle = Screen.GetWorkingArea(obj)
                    ' The position is computed from the new balloon's own size, so it sits flush
                    ' with the working area's right and bottom edges, above the taskbar.
                    m_AlertOnLoad.Location = New Point(workingArea.Right - m_AlertOnLoad.Width, workingArea.Bottom - m_AlertOnLoad.Height)
                    m_AlertOnLoad.AutoClose = True
                    m_AlertOnLoad.AutoCloseTimeOut = tiempo
                    m_AlertOnLoad.AlertAnimation = DevComponents.DotNetBar.eAlertAnimation.BottomToTop
                    m_AlertOnLoad.AlertAnimationDuration = 300
                    m_AlertOnLoad.Show(False)
                Case 2
                    msjballoon1 = "<b>" & mensaje1 & "</b>"
                    msjballoon2 = "<b>" & mensaje2 & "</b>"

                    m_AlertOnLoad = New BalloonAlert()
                    Dim workingArea As Rectangle = Screen.GetWorkingArea(obj)
                    m_AlertOnLoad.Location = New Point(workingArea.Right - m_AlertOnLoad.Width, workingArea.Bottom - m_AlertOnLoad.Height)
                    m_AlertOnLoad.AutoClose = True
                    m_AlertOnLoad.AutoCloseTimeOut = tiempo
                    m_AlertOnLoad.AlertAnimation = DevComponents.DotNetBar.eAlertAnimation.BottomToTop
                    m_AlertOnLoad.AlertAnimationDuration = 300
                    m_AlertOnLoad.Show(False)

                Case 3
                    msjballoon1 = "<b>" & mensaje1 & "</b>"
                    msjballoon2 = "<b>" & mensaje2 & "</b>"
                    m_AlertOnLoad = New BalloonError()
                    Dim workingArea As Rectangle = Screen.GetWorkingArea(obj)
                    m_AlertOnLoad.Location = New Point(workingArea.Right - m_AlertOnLoad.Width, workingArea.Bottom - m_AlertOnLoad.Height)
                    m_AlertOnLoad.AutoClose = True
                    m_AlertOnLoad.AutoCloseTimeOut = tiempo
                    m_AlertOnLoad.AlertAnimation = DevComponents.DotNetBar.eAlertAnimation.BottomToTop
                    m_AlertOnLoad.AlertAnimationDuration = 300
                    m_AlertOnLoad.Show(False)

                Case 4
                    msjballoon1 = "<b>" & mensaje1 & "</b>"
                    msjballoon2 = "<b>" & mensaje2 & "</b>"
                    m_AlertOnLoad = New BalloonCierre()
                    Dim workingArea As Rectangle = Screen.GetWorkingArea(obj)
                    m_AlertOnLoad.Location = New Point(workingArea.Right - m_AlertOnLoad.Width, workingArea.Bottom - m_AlertOnLoad.Height)
                    m_AlertOnLoad.AutoClose = True
                    m_AlertOnLoad.AutoCloseTimeOut = tiempo
                    m_AlertOnLoad.AlertAnimation = DevComponents.DotNetBar.eAlertAnimation.BottomToTop
                    m_AlertOnLoad.AlertAnimationDuration = 300
                    m_AlertOnLoad.Show(False)

            End Select
        Catch ex As Exception

        End Try
    End Sub


End Module
