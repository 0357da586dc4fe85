' Formats a NumericalIncrementer.ValueInformation for display with a fixed number of decimals, and
' wraps an edited number in a new ValueInformation.
Imports System.Windows.Data
Imports System.Globalization

Namespace Controls.Converters
Public Class IntegerToDecimalCountConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Try
            ' The format string is "F" followed by MaxDecimals, so a Value of 2.5 with MaxDecimals
            ' 2 gives "2.50". A failed cast or a null value returns "0".
            Return CType(value, NumericalIncrementer.ValueInformation).Value.ToString("F" + CType(value, NumericalIncrementer.ValueInformation).MaxDecimals.ToString)
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Try
            Dim info As New NumericalIncrementer.ValueInformation
            ' Only Value is filled in on the returned object, and input that cannot convert to
            ' Double gives Nothing.
            info.Value = CType(value, Double)
            Return info
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
