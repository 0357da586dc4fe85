' Turns a WindowState into a Visibility, and the parameter picks the rule. With 1 the result is
' Visible only when the window is maximized; with 2 it is Visible in every state except maximized.
' Any other number falls through to Visible. A parameter or value that cannot be converted is
' caught and also gives Visible.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization
Namespace UI.Converters
Public Class WindowStatusToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim status As WindowState = CType(value, WindowState)
            ' CInt accepts the string "1" or "2" that markup passes as the parameter. A missing
            ' parameter converts to 0, which gives Visible.
            If CInt(parameter) = 1 Then
                If status = WindowState.Maximized Then
                    Return System.Windows.Visibility.Visible
                Else
                    Return System.Windows.Visibility.Collapsed
                End If

            ElseIf CInt(parameter) = 2 Then
                If status = WindowState.Maximized Then
                    Return System.Windows.Visibility.Collapsed
                Else
                    Return System.Windows.Visibility.Visible
                End If
            End If
            Return System.Windows.Visibility.Visible

        Catch
            Return System.Windows.Visibility.Visible

        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
