' Puts the bound value into a template given as the converter parameter by replacing every "~"
' with the value's text. For example, parameter "Cue ~" and value "5" give "Cue 5". If the
' parameter is missing or a cast fails, the value is returned unchanged, and converting back is
' not supported.
Imports System.Windows.Data
Imports System.Globalization
Namespace UI.Converters
Public Class ItemToEmbeddedStringConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Return CType(parameter, String).Replace("~", CType(value, String))
        Catch ex As Exception
            Return value

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
