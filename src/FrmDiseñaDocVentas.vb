' Hosts a Stimulsoft report designer for a quality-certificate template stored as bytes in SQL
' Server. On load the form reads document settings, fetches the template by name from VenFormatos
' (or by id from priformatos in addon mode), binds it to a dataset built by the header class and
' gives it to the designer. The designer's global events are redirected: open loads an .mrt file
' from disk, save writes the serialized report back to the database, and close compares
' ReportChanged against the value recorded at load or save. iddiseño ties the fetch and every
' later save to one row.
Imports Stimulsoft.Report.Design
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Components
Imports System.Data

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System
Imports System.ComponentModel
Imports system.IO

Public Class FrmDiseñaDocVentas


    Dim preguntar As Boolean = False
    ''' <summary>
    ''' ReportChanged value captured after the last load or successful save; the close handler
    ''' treats any difference as unsaved edits.
    ''' </summary>
    Dim fecha_cambio As System.DateTime
    Dim nombrearchivo As String
    Dim nombrearchivodef As String
    Dim coddoc As Integer

    Dim unencabezado As ClsEncabezado
    Dim reportname As String
    Dim codsii As String
    ''' <summary>
    ''' Row id of the stored template. In addon mode the caller must set it before Load, because the
    ''' fetch looks the row up by this id.
    ''' </summary>
    Public iddiseño As Long = 0
    ''' <summary>
    ''' Switches storage to priformatos, looked up by id, instead of VenFormatos, looked up by name.
    ''' </summary>
    Public addon As Boolean = False
    ''' <summary>
    ''' Passed as the second argument to Ds_Plantilla when the preview data is built.
    ''' </summary>
    Public correlativo = 0
    Dim documentos As ClsMDocumentos

    Dim estado As Integer = 0
    ''' <summary>
    ''' Set when the fetch hits a SqlException, so cargar_reporte closes the form instead of
    ''' offering a blank template.
    ''' </summary>
    Dim cerrar As Boolean = False


    Public Sub New()
        InitializeComponent()
        ' These are process-wide Stimulsoft events, so the handlers react to any designer's open,
        ' save and close, not only designerControl1. They are removed when the form is disposed.
        AddHandler Stimulsoft.Report.StiOptions.Engine.GlobalEvents.SavingReportInDesigner, AddressOf GlobalEvents_SavingReportInDesigner

        AddHandler Stimulsoft.Report.StiOptions.Engine.GlobalEvents.LoadingReportInDesigner, AddressOf GlobalEvents_LoadingReportInDesigner
        AddHandler Stimulsoft.Report.StiOptions.Engine.GlobalEvents.ClosingDesigner, AddressOf GlobalEvents_ClosingReportInDesigner

        unencabezado = New ClsEncabezado(StrCon)

    End Sub

    Private Sub FrmDiseñaDocVentas_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        RemoveHandler Stimulsoft.Report.StiOptions.Engine.GlobalEvents.SavingReportInDesigner, AddressOf GlobalEvents_SavingReportInDesigner
        RemoveHandler Stimulsoft.Report.StiOptions.Engine.GlobalEvents.LoadingReportInDesigner, AddressOf GlobalEvents_LoadingReportInDesigner
        RemoveHandler Stimulsoft.Report.StiOptions.Engine.GlobalEvents.ClosingDesigner, AddressOf GlobalEvents_ClosingReportInDesigner
    End Sub

    Private Sub FrmDiseñaDocVentas_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ' The caller's Tag feeds both the integer code and the SII code.
        coddoc = Me.Tag
        codsii = Me.Tag
        documentos = New ClsMDocumentos(StrCon)
        Me.nombrearchivo = ""
        documentos.CodSII = codsii
        ' Outside addon mode the template is inserted and fetched under this fixed name.
        Me.nombrearchivo = "CERTIFICADO DE CALIDAD"
        ' cargar_reporte later copies coddoc, Grupo and CodSII from documentos into the header, so
        ' these calls must run before it.
        unencabezado.PrimerDoc()
        documentos.BuscaCodSII()
        documentos.Grupo = 10 '(cotizaciones)
        documentos.Leer()
        Me.cargar_reporte()
        Me.Text = "DISEÑADOR FORMATO "
    End Sub


    Private Sub GlobalEvents_LoadingReportInDesigner(sender As Object, e As Stimulsoft.Report.Design.StiLoadingObjectEventArgs)

        ' Marks the event handled so the designer skips its own open logic and the file chosen
        ' here is loaded instead.
        e.Processed = True
        Dim file As Stream = Nothing


        Dim selfile As New OpenFileDialog()

        selfile.InitialDirectory = "c:\"

        selfile.Filter = "txt files (*.mrt)|*.mrt"
        selfile.FilterIndex = 1
        selfile.RestoreDirectory = True


        If selfile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                file = selfile.OpenFile()

                If file IsNot Nothing Then
                    designerControl1.Report.Load(file)
                End If

            Catch ex As Exception
                MessageBox.Show("Cannot read file from disk. Original error: " & ex.Message)
            Finally
                ' The stream is closed whether or not Load succeeded.
                If file IsNot Nothing Then
                    file.Close()
                End If
            End Try
        End If

    End Sub


    Private Sub GlobalEvents_SavingReportInDesigner(sender As Object, e As Stimulsoft.Report.Design.StiSavingObjectEventArgs)
        ' With no report the event stays unprocessed and nothing is written to the database.
        If designerControl1.Report Is Nothing Then
            Exit Sub
        End If
        e.Processed = True
        Guardar_reporte()
    End Sub


    ''' <summary>
    ''' Returns True unless an exception is caught. The close handler uses the result to decide
    ''' whether the designer may close.
    ''' </summary>
    Private Function Guardar_reporte() As Boolean  'Guarda el reporte en el Servidor

        Dim MyConnection As New System.Data.SqlClient.SqlConnection(StrCon)
        Try
            Dim mystream As System.IO.MemoryStream
            Guardar_reporte = True
            mystream = New MemoryStream
            ' The report is serialized to memory, and the bytes go into the archivo column.
            designerControl1.Report.Save(mystream)


            Dim myByte As Byte() = mystream.ToArray

            Dim Sql As String = ""

            ' An id of 0 means no row exists yet. The insert's new id is stored here so later
            ' saves update that same row. Outside addon mode the template lives in VenFormatos under
            ' nombrearchivo, where Obtener_Reporte looks for it.
            If iddiseño = 0 Then

                Sql += "      INSERT INTO " & IIf(addon, "priformatos", "VenFormatos") & " (tipo,nombre_archivo,archivo)"
                Sql += "      VALUES('CAL'," & IIf(addon, "'CERTIFICADO CALIDAD'", "@nombre_archivo") & ", @FileData)"
                ' Select @@Identity returns the new row id through ExecuteScalar.
                Sql += "  Select @@Identity"

                Dim cmd = New SqlCommand(Sql, MyConnection)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@id", iddiseño))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@FileData", myByte))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@nombre_archivo", Me.nombrearchivo))
                MyConnection.Open()
                iddiseño = cmd.ExecuteScalar()

            Else

                Sql += "     UPDATE " & IIf(addon, "priformatos ", "VenFormatos ")
                Sql += "     SET archivo = @FileData"
                Sql += "     WHERE id=@id"

                Dim cmd = New SqlCommand(Sql, MyConnection)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@id", iddiseño))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@FileData", myByte))

                MyConnection.Open()
                cmd.ExecuteNonQuery()
            End If
            MyConnection.Close()

            ' Records the saved state so closing right after this save asks nothing.
            fecha_cambio = designerControl1.Report.ReportChanged

        Catch ex As Exception
            MyConnection.Close()
            Guardar_reporte = False
            MessageBox.Show(ex.ToString)

        End Try

    End Function

    Private Sub designerControl1_Load(sender As System.Object, e As System.EventArgs) Handles designerControl1.Load

    End Sub


    ''' <summary>
    ''' When no template exists and the user accepts, a blank report is saved where Obtener_Reporte
    ''' looks for it, and the recursive call fetches it back and binds the data.
    ''' </summary>
    Sub cargar_reporte()
        Dim report As Stimulsoft.Report.StiReport = Obtener_Reporte()
        ' Checked first so a SQL error closes the form without the blank-template prompt.
        If cerrar Then
            Me.Close()
        ElseIf IsNothing(report) Then
            Dim myrta As Integer
            myrta = PreguntaSimple_Msgbox("Archivo No Existe ¿Desea Crear Uno en Blanco?", "Confirmación")
            If myrta = MsgBoxResult.Yes Then
                report = New Stimulsoft.Report.StiReport
                designerControl1.Report = report
                Guardar_reporte()
                Me.cargar_reporte()

            Else
                Me.Close()
            End If

        ElseIf IsNothing(report) = False Then
            report.PreviewMode = Stimulsoft.Report.StiPreviewMode.StandardAndDotMatrix
            Dim dataSet As DataSet

            unencabezado.coddoc = documentos.coddoc
            unencabezado.numinv = 0
            unencabezado.grudoc = documentos.Grupo
            unencabezado.codsii = documentos.CodSII
            ' The dataset is registered with the report so its fields are available in the
            ' designer.
            dataSet = unencabezado.Ds_Plantilla(1, correlativo)
            report.RegData(dataSet)

            designerControl1.Report = report

            ' Baseline for the close handler. Any edit after this point changes ReportChanged and
            ' triggers the save prompt.
            fecha_cambio = report.ReportChanged
            report.ReportName = Me.reportname

        End If
    End Sub


    ''' <summary>
    ''' Returns Nothing on any failure. For example, a name with no row gives an empty table,
    ''' Rows(0) throws, the general handler returns Nothing, and cargar_reporte offers a blank
    ''' template.
    ''' </summary>
    Private Function Obtener_Reporte() As Stimulsoft.Report.StiReport
        Dim reportaux As New Stimulsoft.Report.StiReport
        Try
            Dim MyConnection As System.Data.SqlClient.SqlConnection
            Dim MyDataAdapter As System.Data.SqlClient.SqlDataAdapter
            Dim MyDataSet As System.Data.DataSet
            Dim myByte() As Byte
            Dim sql As String

            MyConnection = New System.Data.SqlClient.SqlConnection(StrCon)
            If addon = True Then
                sql = "Select nombre_archivo,archivo FROM PriFormatos WHERE id=@id"
            Else
                sql = "Select id,nombre_archivo,archivo FROM VenFormatos WHERE nombre_archivo=@nombre_archivo"
            End If
            MyDataAdapter = New System.Data.SqlClient.SqlDataAdapter(sql, MyConnection)

            MyDataSet = New System.Data.DataSet

            ' Fill the dataset.
            If addon = True Then
                MyDataAdapter.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@id", iddiseño))
            Else
                MyDataAdapter.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@nombre_archivo", Me.nombrearchivo))
            End If

            MyDataAdapter.Fill(MyDataSet, "Archivo")

            ' Only the first row is used if several rows match.
            myByte = MyDataSet.Tables(0).Rows(0)("archivo")
            reportaux.Load(myByte)
            ' The row found by name is the one later saves update.
            If addon = False Then iddiseño = MyDataSet.Tables(0).Rows(0)("id")

            Return reportaux

        Catch exc As SqlException
            ' A failed query is not a missing template: it is reported and the designer closes.
            Error_Msgbox(exc.Message)
            cerrar = True
            Return Nothing
        Catch exc As Exception

            Return Nothing


        End Try

    End Function


    ''' <summary>
    ''' Leaving e.Cancel false lets the designer close. Setting it true keeps the designer open.
    ''' </summary>
    Private Sub GlobalEvents_ClosingReportInDesigner(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If designerControl1.Report Is Nothing Then
            Exit Sub
        End If
        Dim myrta As Integer
        ' Equal timestamps mean nothing changed since the last load or save, so the designer
        ' closes without a prompt.
        If fecha_cambio = designerControl1.Report.ReportChanged Then
            e.Cancel = False
        Else
            myrta = Pregunta_Msgbox("¿Desea Guardar los Cambios?", "Confirmación")


            Select Case myrta

                Case MsgBoxResult.Yes
                    If Guardar_reporte() = True Then
                        e.Cancel = False
                    Else
                        e.Cancel = True
                    End If

                Case MsgBoxResult.No
                    ' Discards the edits by dropping the report. Cancel stays false, so the
                    ' designer closes.
                    designerControl1.Report = Nothing
                    Exit Select

                Case MsgBoxResult.Cancel
                    ' Cancel aborts the close and keeps the current edits in the designer.
                    e.Cancel = True
                    Exit Select

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Writes the current report to a chosen file path. An empty FileName, as after cancelling the
    ''' dialog, skips the save.
    ''' </summary>
    Private Sub ButtonItem16_Click(sender As System.Object, e As System.EventArgs)
        Dim mysave As New SaveFileDialog()

        mysave.ShowDialog()
        If mysave.FileName <> "" Then
            designerControl1.Report.Save(mysave.FileName)
        End If

    End Sub

End Class
