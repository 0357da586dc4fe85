' Lightens a SolidColorBrush by adding the integer parameter to each of its red, green and blue
' channels, capped at 255. It returns a new brush and leaves the source brush as it was. For
' example, (200,100,50) with parameter 40 gives (240,140,90), and 250 in any channel gives 255. If
' the value is not a brush or the parameter is not a number, the original value is returned.
Imports System
Namespace UI.Converters
Public Class SolidColorBrushToAccentConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Dim brush As New System.Windows.Media.SolidColorBrush
            brush.Color = CType(value, System.Windows.Media.SolidColorBrush).Color
            ' FromRgb always sets full opacity, so any transparency in the source brush is lost. A
            ' negative sum overflows the byte conversion, and the catch then returns the original
            ' brush.
            brush.Color = System.Windows.Media.Color.FromRgb(Math.Min((brush.Color.R + CInt(parameter)), 255), Math.Min((brush.Color.G + CInt(parameter)), 255), Math.Min((brush.Color.B + CInt(parameter)), 255))
            Return brush
        Catch ex As Exception
            Return value
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
