' Maps a boolean binding value to Visibility: True shows the element and False collapses it. Any
' non-null converter parameter inverts that mapping, whatever its value.
Imports System.Windows
Imports System.Windows.Data

Public Class CustomBooleanToVisibilityConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If parameter Is Nothing Then
                ' value is late-bound to Boolean. A value that cannot be converted throws and
                ' falls to the Catch, which shows the element.
                If value Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                If value Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            End If
        Catch ex As Exception
            Return Visibility.Visible
        End Try
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
