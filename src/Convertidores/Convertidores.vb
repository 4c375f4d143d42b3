' WPF binding converters: ImagenConverter turns stored image bytes into a bitmap and back, and
' DoubleToDecimalConverter moves numbers between Decimal and Double by parsing their text form.
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace Convertidores
    Public Class ImagenConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Try
                If value Is Nothing Then Return Nothing
                Dim data As Byte() = value
                Dim ms As New IO.MemoryStream(data)
                Dim bi As New BitmapImage
                bi.BeginInit()
                bi.StreamSource = ms
                ' OnLoad reads the whole stream during EndInit, and Freeze makes the bitmap
                ' read-only so it can be shared across threads. Bytes that fail to decode give
                ' Nothing instead of an error.
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.EndInit()
                bi.Freeze()
                Return bi
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Try
                If value Is Nothing Then Return Nothing
                Dim bi As BitmapImage = value
                Dim ms As IO.MemoryStream = bi.StreamSource
                ' ToArray returns the whole buffer regardless of the stream's position.
                Return ms.ToArray
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function
    End Class

    Public Class DoubleToDecimalConverter
        Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Null becomes the Integer 0. Otherwise the value is turned into text and parsed with
            ' the current culture's number format.
            If value Is Nothing Then Return 0
            Return Decimal.Parse(value)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            If value Is Nothing Then Return 0
            Return Double.Parse(value)

        End Function
    End Class

End Namespace
