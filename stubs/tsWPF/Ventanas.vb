' Replacement of the maker's tsWPF library: splash screen, login dialog, generic window, document editor and the
' report designer and viewer (there is no report engine: layouts are imported and kept, reports are not drawn).
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.XtraReports.UI
Imports Microsoft.Win32

' Shows the text DXSplashScreen.SetState puts in its DataContext.
Public Class SplashScreenJalberen
    Inherits Window

    Public Sub New()
        WindowStyle = WindowStyle.None
        ResizeMode = ResizeMode.NoResize
        SizeToContent = SizeToContent.WidthAndHeight
        Topmost = True
        DataContext = "Cargando ..."
        Dim estado As New TextBlock With {.Margin = New Thickness(0, 10, 0, 0)}
        estado.SetBinding(TextBlock.TextProperty, New Binding)
        Content = Pila(New Thickness(30), New TextBlock With {.Text = "GestionVelsaNor", .FontSize = 18, .FontWeight = FontWeights.Bold}, estado)
    End Sub

    Friend Shared Function Pila(margen As Thickness, ParamArray hijos As UIElement()) As StackPanel
        Dim p As New StackPanel With {.Margin = margen}
        For Each h In hijos
            p.Children.Add(h)
        Next
        Return p
    End Function

    Friend Shared Function Boton(texto As String, accion As Action) As Button
        Dim b As New Button With {.Content = texto, .MinWidth = 80, .Margin = New Thickness(6, 0, 0, 0), .Padding = New Thickness(6, 2, 6, 2)}
        AddHandler b.Click, Sub()
                                Try
                                    accion()
                                Catch ex As Exception
                                    DXMessageBox.Show(ex.Message, "Error")
                                End Try
                            End Sub
        Return b
    End Function

    Friend Shared Function Fila(ParamArray botones As UIElement()) As StackPanel
        Dim p = Pila(New Thickness(0, 12, 0, 0), botones)
        p.Orientation = Orientation.Horizontal
        p.HorizontalAlignment = HorizontalAlignment.Right
        Return p
    End Function
End Class

' Login: Cancelar stays True unless the user accepts.
Public Class dxwIdentificacion
    Inherits DXWindow
    Public ReadOnly teUsuario As New TextEdit With {.Width = 220}
    Public ReadOnly pbeContrasenna As New PasswordBoxEdit With {.Width = 220}
    Private ReadOnly tbVersion As New TextBlock With {.Foreground = Brushes.Gray, .Margin = New Thickness(0, 10, 0, 0)}
    Public Property Cancelar As Boolean = True

    Public Sub New()
        Title = "Identificación"
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Dim aceptar = SplashScreenJalberen.Boton("Aceptar", Sub()
                                                               Cancelar = False
                                                               Close()
                                                           End Sub)
        aceptar.IsDefault = True
        Dim btCancelar = SplashScreenJalberen.Boton("Cancelar", AddressOf Close)
        btCancelar.IsCancel = True
        Content = SplashScreenJalberen.Pila(New Thickness(15), New TextBlock With {.Text = "Usuario"}, teUsuario, New TextBlock With {.Text = "Contraseña", .Margin = New Thickness(0, 8, 0, 0)},
                                           pbeContrasenna, SplashScreenJalberen.Fila(aceptar, btCancelar), tbVersion)
        AddHandler Loaded, Sub() teUsuario.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
    End Sub

    Public Property Version As String
        Get
            Return tbVersion.Text
        End Get
        Set(value As String)
            tbVersion.Text = value
        End Set
    End Property
End Class

' Window that hosts a screen outside a document tab.
Public Class dxwGenerica
    Inherits DXWindow
End Class

' Document editor: the document is edited, as a temporary file, in the program the system opens for its format;
' Guardar hands that file's bytes to the save routine. The document keeps its format (callers give the same twice).
' Opciones: the callers pass Nothing; not used.
Public Class dxwEditor
    Inherits DXWindow
    Private ReadOnly fichero As String

    Public Sub New(Documento As Stream, FormatoEntrada As DevExpress.XtraRichEdit.DocumentFormat, FormatoSalida As DevExpress.XtraRichEdit.DocumentFormat, Guardar As Action(Of MemoryStream), Opciones As Object, SoloLectura As Boolean)
        Title = "Editor de documentos"
        SizeToContent = SizeToContent.WidthAndHeight
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        fichero = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & If(FormatoEntrada = DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, ".odt", ".docx"))
        Using f = File.Create(fichero)
            Documento?.CopyTo(f)
        End Using
        Dim info As New TextBlock With {.Text = "Documento: " & fichero}
        Dim btGuardar = SplashScreenJalberen.Boton("Guardar", Sub()
                                                                  Guardar(New MemoryStream(File.ReadAllBytes(fichero)))
                                                                  DXMessageBox.Show("Documento guardado", "Atención")
                                                              End Sub)
        btGuardar.IsEnabled = Not SoloLectura
        Content = SplashScreenJalberen.Pila(New Thickness(15), info, SplashScreenJalberen.Fila(
            SplashScreenJalberen.Boton("Editar", Sub() Process.Start(fichero)),
            SplashScreenJalberen.Boton("Abrir fichero...", Sub()
                                                               Dim d As New OpenFileDialog With {.Filter = "Documentos|*" & Path.GetExtension(fichero)}
                                                               If d.ShowDialog(Me) Then File.Copy(d.FileName, fichero, True)
                                                           End Sub),
            btGuardar, SplashScreenJalberen.Boton("Cerrar", AddressOf Close)))
    End Sub
End Class

' Report layout: a layout file (.repx) is imported into the report, and Guardar hands its bytes and the template id
' to the save routine. There is no visual designer.
Public Class ucDiseñadorInformes
    Inherits UserControl
    Private diseño As Byte()

    Public Sub New(Informe As XtraReport, idPlantilla As Integer, Guardar As Action(Of Byte(), Integer))
        Dim info As New TextBlock With {.Text = "Sin diseño importado. Parámetros: " & String.Join(", ", Informe.Parameters.Select(Function(p) p.Name))}
        Dim btGuardar = SplashScreenJalberen.Boton("Guardar", Sub() Guardar(diseño, idPlantilla))
        btGuardar.IsEnabled = False
        Dim importar = SplashScreenJalberen.Boton("Importar diseño...", Sub()
                                                                            Dim d As New OpenFileDialog With {.Filter = "Diseños de informe|*.repx;*.xml"}
                                                                            If Not d.ShowDialog Then Return
                                                                            diseño = File.ReadAllBytes(d.FileName)
                                                                            Informe.LoadLayout(New MemoryStream(diseño))
                                                                            info.Text = "Diseño: " & d.FileName & ". Parámetros: " & String.Join(", ", Informe.Parameters.Select(Function(p) p.Name))
                                                                            btGuardar.IsEnabled = True
                                                                        End Sub)
        Dim fila = SplashScreenJalberen.Fila(importar, btGuardar)
        fila.HorizontalAlignment = HorizontalAlignment.Left
        Content = SplashScreenJalberen.Pila(New Thickness(10), info, fila)
    End Sub
End Class

Public Class ucVisualizadorInformesa
    Inherits UserControl
    Public ReadOnly Property Visualizador As New VisorInformes

    Public Sub New()
        Content = Visualizador
    End Sub
End Class

' Shows what the preview model holds (report parameters and number of data rows); reports are not drawn.
Public Class VisorInformes
    Inherits ContentControl
    Private _modelo As Object

    Public Property Model As Object
        Get
            Return _modelo
        End Get
        Set(value As Object)
            _modelo = value
            Dim r = TryCast(value, DevExpress.Xpf.Printing.XtraReportPreviewModel)?.Report
            If r Is Nothing Then
                Content = Nothing
                Return
            End If
            Dim filas = If(TypeOf r.DataSource Is IEnumerable, CType(r.DataSource, IEnumerable).Cast(Of Object).Count, If(r.DataSource Is Nothing, 0, 1))
            Content = New TextBlock With {.Margin = New Thickness(10), .Text = "Vista previa no disponible (no hay motor de informes)." & Environment.NewLine &
                "Registros: " & filas & Environment.NewLine & String.Join(Environment.NewLine, r.Parameters.Select(Function(p) p.Name & ": " & If(p.Value, "").ToString))}
        End Set
    End Property
End Class

Public Class tsXtraReportPreviewModel
    Inherits DevExpress.Xpf.Printing.XtraReportPreviewModel

    Public Sub New(Informe As XtraReport)
        MyBase.New(Informe)
    End Sub
End Class
