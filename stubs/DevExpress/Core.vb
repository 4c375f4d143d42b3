' Stand-in for DevExpress WPF (Xpf.Core): plain WPF types with the members the program uses; not DevExpress code.
Imports System.Threading
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core", "DevExpress.Xpf.Core")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/docking", "DevExpress.Xpf.Docking")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/navbar", "DevExpress.Xpf.NavBar")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/bars", "DevExpress.Xpf.Bars")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors.Settings")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/layoutcontrol", "DevExpress.Xpf.LayoutControl")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/mvvm", "DevExpress.Mvvm.UI.Interactivity")>

Namespace DevExpress
    ' Shared helpers of the stand-in.
    Friend Module Utiles
        Function Reg(nombre As String, tipo As Type, dueño As Type, Optional defecto As Object = Nothing, Optional cambio As PropertyChangedCallback = Nothing, Optional dosVias As Boolean = False) As DependencyProperty
            If defecto Is Nothing AndAlso tipo.IsValueType Then defecto = Activator.CreateInstance(tipo)
            Return DependencyProperty.Register(nombre, tipo, dueño, New FrameworkPropertyMetadata(defecto, If(dosVias, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, FrameworkPropertyMetadataOptions.None), cambio))
        End Function

        Function Enlace(ruta As String, fuente As Object) As Binding
            Return New Binding(ruta) With {.Source = fuente}
        End Function

        Function DelPadre(ruta As String) As Binding
            Return New Binding(ruta) With {.RelativeSource = RelativeSource.TemplatedParent}
        End Function

        Function Ancestro(Of T As DependencyObject)(d As DependencyObject) As T
            While d IsNot Nothing AndAlso Not TypeOf d Is T
                d = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            End While
            Return d
        End Function

        ' Property path "a.b.c" read or written by reflection (grid cells).
        Function LeeValor(o As Object, ruta As String) As Object
            For Each parte In If(ruta, "").Split("."c)
                If o Is Nothing OrElse parte = "" Then Return o
                Dim p = o.GetType.GetProperty(parte)
                o = p?.GetValue(o)
            Next
            Return o
        End Function

        Sub EscribeValor(o As Object, ruta As String, valor As Object)
            Dim partes = ruta.Split("."c)
            o = LeeValor(o, String.Join(".", partes.Take(partes.Length - 1)))
            Dim p = o?.GetType.GetProperty(partes.Last)
            If p Is Nothing Then Return
            Dim t = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
            If valor IsNot Nothing AndAlso Not t.IsInstanceOfType(valor) Then valor = Convert.ChangeType(valor, t)
            p.SetValue(o, valor)
        End Sub
    End Module

    ' Turns a Boolean around (collapsed <-> expanded).
    Friend Class Inverso
        Implements IValueConverter
        Public Function Convert(v As Object, t As Type, p As Object, c As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Return Not CBool(v)
        End Function
        Public Function ConvertBack(v As Object, t As Type, p As Object, c As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Not CBool(v)
        End Function
    End Class
End Namespace

Namespace DevExpress.Xpf.Core
    Public Class DXWindow
        Inherits Window
    End Class

    Public Class DXTabControl
        Inherits TabControl
    End Class

    Public Class DXTabItem
        Inherits TabItem
    End Class

    ' {dx:DXImage Image=...}: the suite's image library is not here, so a blank 16x16 placeholder is given.
    Public Class DXImageExtension
        Inherits MarkupExtension
        Public Property Image As String
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New Controls.Image With {.Width = 16, .Height = 16}
        End Function
    End Class

    Public NotInheritable Class DXMessageBox
        ''' <summary>
        ''' The stub shows the plain WPF MessageBox, so the text appears in the system's unstyled
        ''' box; the DevExpress DXMessageBox shows its own window, styled by the application theme.
        ''' </summary>
        Public Shared Function Show(messageBoxText As String, Optional caption As String = "", Optional button As MessageBoxButton = MessageBoxButton.OK, Optional icon As MessageBoxImage = MessageBoxImage.None) As MessageBoxResult
            Return MessageBox.Show(messageBoxText, caption, button, icon)
        End Function
    End Class

    Public Enum SplashScreenClosingMode
        [Default]
    End Enum

    ' Shows the window on its own UI thread, so it keeps painting while the caller works;
    ' SetState's text becomes the window's DataContext.
    Public NotInheritable Class DXSplashScreen
        Private Shared ventana As Window

        Public Shared ReadOnly Property IsActive As Boolean
            Get
                Return ventana IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The owner and closingMode arguments are accepted but ignored in this stub, so the splash
        ''' is never tied to an owner window and closes only through Close; in DevExpress the owner
        ''' is used to tie the splash screen to that window.
        ''' </summary>
        Public Shared Sub Show(Of T As {Window, New})(Optional windowStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterScreen, Optional owner As Object = Nothing, Optional closingMode As SplashScreenClosingMode = SplashScreenClosingMode.Default)
            If ventana IsNot Nothing Then Return
            Dim listo As New ManualResetEvent(False)
            Dim hilo As New Thread(Sub()
                                       Dim w As New T With {.WindowStartupLocation = windowStartupLocation, .ShowInTaskbar = False}
                                       ventana = w
                                       listo.Set()
                                       w.Show()
                                       System.Windows.Threading.Dispatcher.Run()
                                   End Sub)
            hilo.SetApartmentState(ApartmentState.STA)
            hilo.IsBackground = True
            hilo.Start()
            listo.WaitOne()
        End Sub

        Public Shared Sub SetState(state As String)
            Dim w = ventana
            w?.Dispatcher.BeginInvoke(New Action(Sub() w.DataContext = state))
        End Sub

        Public Shared Sub Close()
            Dim w = ventana
            ventana = Nothing
            w?.Dispatcher.BeginInvoke(New Action(Sub()
                                                     w.Close()
                                                     w.Dispatcher.InvokeShutdown()
                                                 End Sub))
        End Sub
    End Class

    ' No themes in the stand-in: the name is kept and nothing is restyled.
    Public NotInheritable Class ApplicationThemeHelper
        Public Shared Property ApplicationThemeName As String
        Public Shared Sub UpdateApplicationThemeName()
        End Sub
    End Class
End Namespace
