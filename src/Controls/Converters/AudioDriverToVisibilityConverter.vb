' Contains two WPF value converters for binding. The first turns the selected audio-driver
' ComboBoxItem into a Visibility, using the converter parameter to choose which settings panel to
' show. The second formats a number to a bound count of decimal places.
Imports System.Windows.Data

Namespace Controls.Converters
    Public Class AudioDriverToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim item As System.Windows.Controls.ComboBoxItem = value
            ' Parameter 0 shows the panel only for Wave, 1 only for WASAPI, 2 only for ASIO, and 3
            ' for either Wave or WASAPI. Any other content collapses the panel.
            If item.Content = "Wave Player" Then
                If CInt(parameter) = 0 OrElse CInt(parameter) = 3 Then
                    Return Windows.Visibility.Visible
                Else
                    Return Windows.Visibility.Collapsed
                End If
            ElseIf item.Content = "WASAPI Player" Then
                If CInt(parameter) = 1 OrElse CInt(parameter) = 3 Then
                    Return Windows.Visibility.Visible
                Else
                    Return Windows.Visibility.Collapsed
                End If
            ElseIf item.Content = "ASIO Player" Then
                If CInt(parameter) = 2 Then
                    Return Windows.Visibility.Visible
                Else
                    Return Windows.Visibility.Collapsed
                End If
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' The binding is one-way, so converting back throws.
            Throw New NotImplementedException
        End Function
    End Class

    Public Class NumericalIncrementerValueConverter
        Implements System.Windows.Data.IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                ' values(0) is the number and values(1) is the decimal count. For example, 2.5
                ' with 2 becomes "F2", which gives "2.50". Any conversion failure returns 0.
                Return CDbl(values(0)).ToString("F" & values(1))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            ' Only the first bound value receives the parsed number. No value is returned for the
            ' decimal-count binding.
            Return New Object() {CDbl(value)}
        End Function
    End Class

End Namespace
