' Chooses the loop icon's pack URI from a Boolean: the colored image when looping is on, the gray
' one when it is off. Converting back is not supported.
Imports System.Windows.Data
Imports System.Globalization

Namespace Cues.Converters
Public Class BooleanToLoopImageConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' A value that cannot be converted to Boolean lands in the Catch and yields Nothing.
            If value Then
                Return "/Q2Q;component/Images/Loop.png"
            Else
                Return "/Q2Q;component/Images/LoopGray.png"
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
