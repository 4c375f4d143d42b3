Imports System.Globalization
Imports System.Windows.Data
Imports tsl5.Utilidades
Imports bdVelsaNor

Namespace Convertidores
    ''' <summary>
    ''' Lets a TimeSpan time-of-day value be edited through a DateTime-based binding by placing it
    ''' on today's date.
    ''' </summary>
    Public Class DateTimeToTimeSpanConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then
                Return Nothing
            Else
                Dim hora As TimeSpan = value
                ' The date part comes from AhoraSqlServer rather than DateTime.Now.
                Dim fechahoy As DateTime = bdVelsaNor.Utilidades.AhoraSqlServer(Nothing)
                ' Only hours through milliseconds are copied, so any whole days are dropped:
                ' 1.02:30:00 becomes today at 02:30:00.000.
                Return New DateTime(fechahoy.Year, fechahoy.Month, fechahoy.Day, hora.Hours, hora.Minutes, hora.Seconds, hora.Milliseconds)
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If value Is Nothing Then
                Return Nothing
            Else
                ' Keeps only the time of day and discards the date added in Convert.
                Return CDate(value).TimeOfDay
            End If
        End Function
    End Class

End Namespace
