' Stand-in for Stimulsoft Reports: the report, its global designer events and their arguments.
Namespace Stimulsoft.Report

    Public Enum StiPreviewMode
        Standard
        StandardAndDotMatrix
    End Enum

    ' The definition is plain XML: <StiReport><ReportName/><Template/></StiReport>.
    Public Class StiReport
        Public Property ReportName As String = ""
        Public Property PreviewMode As StiPreviewMode
        Public ReadOnly Property ReportChanged As Date = Date.Now
        Friend Data As DataSet
        Private _template As String = ""

        Friend Property Template As String
            Get
                Return _template
            End Get
            Set(value As String)
                If value <> _template Then _template = value : Touch()
            End Set
        End Property

        Private Sub Touch()
            Dim n = Date.Now
            _ReportChanged = If(n > _ReportChanged, n, _ReportChanged.AddTicks(1))
        End Sub

        ''' <summary>
        ''' A later call replaces the earlier data set here, whereas Stimulsoft keeps each
        ''' registered source in the report dictionary.
        ''' </summary>
        Public Sub RegData(dataSet As DataSet)
            Data = dataSet
        End Sub

        ''' <summary>
        ''' Only the name and template are written, as a small XML document, whereas Stimulsoft
        ''' saves the whole report definition.
        ''' </summary>
        Public Sub Save(stream As Stream)
            Using w = XmlWriter.Create(stream, New XmlWriterSettings With {.NewLineHandling = NewLineHandling.Entitize})
                Call New XElement("StiReport", New XElement("ReportName", ReportName), New XElement("Template", _template)).Save(w)
            End Using
        End Sub

        Public Sub Save(file As String)
            Using s = IO.File.Create(file)
                Save(s)
            End Using
        End Sub

        Public Sub Load(stream As Stream)
            Dim x = XElement.Load(stream, LoadOptions.PreserveWhitespace)
            Dim n = x.Element("ReportName"), t = x.Element("Template")
            If x.Name <> "StiReport" OrElse n Is Nothing OrElse t Is Nothing Then Throw New FormatException("Not a report definition.")
            ReportName = n.Value
            _template = t.Value
            Touch()
        End Sub

        Public Sub Load(bytes As Byte())
            Load(New MemoryStream(bytes))
        End Sub
    End Class

    Public NotInheritable Class StiOptions
        Public NotInheritable Class Engine
            Public NotInheritable Class GlobalEvents
                Public Shared Event SavingReportInDesigner(sender As Object, e As Design.StiSavingObjectEventArgs)
                Public Shared Event LoadingReportInDesigner(sender As Object, e As Design.StiLoadingObjectEventArgs)
                Public Shared Event ClosingDesigner(sender As Object, e As CancelEventArgs)

                Friend Shared Sub OnSaving(sender As Object, e As Design.StiSavingObjectEventArgs)
                    RaiseEvent SavingReportInDesigner(sender, e)
                End Sub
                Friend Shared Sub OnLoading(sender As Object, e As Design.StiLoadingObjectEventArgs)
                    RaiseEvent LoadingReportInDesigner(sender, e)
                End Sub
                Friend Shared Sub OnClosing(sender As Object, e As CancelEventArgs)
                    RaiseEvent ClosingDesigner(sender, e)
                End Sub
            End Class
        End Class
    End Class

End Namespace

Namespace Stimulsoft.Report.Design

    Public Class StiSavingObjectEventArgs
        Inherits EventArgs
        Public Property Processed As Boolean
    End Class

    Public Class StiLoadingObjectEventArgs
        Inherits EventArgs
        Public Property Processed As Boolean
    End Class

End Namespace
