Imports System.Globalization
Imports System.Windows.Data
Imports tsl5.Utilidades

Namespace Convertidores
    ''' <summary>
    ''' Shows an integer of the form year times 100 plus month as a month name and year; converting
    ''' back is not supported and always yields Nothing.
    ''' </summary>
    Public Class AnnoMesConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                ' Nothing and zero both mean no period and display as empty text.
                If value Is Nothing OrElse value = 0 Then
                    Return ""
                Else
                    ' For 202403, Mod 100 gives month 3 and integer division by 100 gives year
                    ' 2024, so the result is the name MesCastellano returns for 3 followed by " de
                    ' 2024".
                    Dim mes As Integer = Integer.Parse(value) Mod 100
                    Dim anno As Integer = Integer.Parse(value) \ 100
                    Return MesCastellano(mes) + " de " + anno.ToString
                End If

            Catch ex As Exception
                ' A parse or lookup failure shows a critical message box and returns empty text
                ' instead of throwing into the binding.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Error convert-AnnoMes-Converter")
                Return ""
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

            Return Nothing

        End Function
    End Class

End Namespace
