' Stand-in for DevExpress reporting, printing and rich-text types: a report keeps its layout, parameters and data
' source, but there is no report engine, so nothing is rendered, printed or exported; not DevExpress code.
Imports System.IO
Imports System.Xml
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters

Namespace DevExpress.XtraReports.Parameters
    Public Class Parameter
        Public Property Name As String
        Public Property Value As Object
        Public Property Visible As Boolean = True
    End Class
End Namespace

Namespace DevExpress.XtraReports.UI
    Public Class XtraReport
        Private disposicion As Byte()
        Public ReadOnly Property Parameters As New List(Of Parameter)
        Public ReadOnly Property PrintingSystem As New PrintingSystemBase
        Public Property DataSource As Object
        Public Property RequestParameters As Boolean = True

        ''' <summary>
        ''' loadState is ignored in this stub, while DevExpress uses it to choose whether the saved
        ''' report state is restored as well.
        ''' </summary>
        Public Shared Function FromStream(stream As Stream, loadState As Boolean) As XtraReport
            Dim r As New XtraReport
            r.LoadLayout(stream)
            Return r
        End Function

        ' Reads the stream from its current position. An XML layout gives its parameters:
        ' the elements with a Name attribute inside a "Parameters" element.
        Public Sub LoadLayout(stream As Stream)
            Using m As New MemoryStream
                stream.CopyTo(m)
                disposicion = m.ToArray
            End Using
            Parameters.Clear()
            Try
                Dim x = XDocument.Load(New MemoryStream(disposicion))
                For Each e In x.Descendants.Where(Function(n) n.Name.LocalName = "Parameters").Elements
                    ' Only each parameter's name is kept, while DevExpress also restores its type,
                    ' value and other settings.
                    If e.Attribute("Name") IsNot Nothing Then Parameters.Add(New Parameter With {.Name = e.Attribute("Name").Value})
                Next
            Catch ex As XmlException
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, which builds the report's pages.
        ''' </summary>
        Public Sub CreateDocument(buildPagesInBackground As Boolean)
        End Sub

        Public Sub ExportToPdf(path As String)
            Throw SinMotor()
        End Sub

        Public Sub Print()
            Throw SinMotor()
        End Sub

        Public Sub PrintDialog()
            Throw SinMotor()
        End Sub

        Private Shared Function SinMotor() As Exception
            Return New NotSupportedException("No hay motor de informes: el informe no se puede imprimir ni exportar.")
        End Function
    End Class
End Namespace

Namespace DevExpress.XtraReports.UserDesigner
    Public Class XRDesignMdiController
    End Class
End Namespace

Namespace DevExpress.XtraPrinting
    Public Class PrintDocumentEventArgs
        Inherits EventArgs
        Public Sub New(printDocument As System.Drawing.Printing.PrintDocument)
            Me.PrintDocument = printDocument
        End Sub
        Public ReadOnly Property PrintDocument As System.Drawing.Printing.PrintDocument
    End Class

    ' Nothing is printed, so StartPrint is never raised.
    Public Class PrintingSystemBase
        Public Event StartPrint(sender As Object, e As PrintDocumentEventArgs)
    End Class
End Namespace

Namespace DevExpress.Xpf.Printing
    Public Class XtraReportPreviewModel
        Public Sub New(report As DevExpress.XtraReports.UI.XtraReport)
            Me.Report = report
        End Sub
        Public ReadOnly Property Report As DevExpress.XtraReports.UI.XtraReport
        Public Property IsParametersPanelVisible As Boolean
        Public Property AutoShowParametersPanel As Boolean
    End Class
End Namespace

Namespace DevExpress.XtraRichEdit
    Public Enum DocumentFormat
        OpenXml
        OpenDocument
    End Enum
End Namespace

Namespace DevExpress.XtraEditors.DXErrorProvider
    Public Enum ErrorType
        Critical
    End Enum
End Namespace
