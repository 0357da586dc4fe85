' Hides the bound element when a transport cue's action is StopAllActiveCues, and shows it for
' every other action or for a value that cannot be read.
Imports Q2Q.Cues
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Namespace Cues.Converters
Public Class TransportCueActionToVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Try
            If CType(value, Integer) = TransportActions.StopAllActiveCues Then
                Return Visibility.Hidden
            Else
                Return Visibility.Visible
            End If
        Catch ex As Exception
            Return Visibility.Visible
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Try
            ' Visibility values are read as Byte, where Visible is 0, Hidden is 1 and Collapsed is
            ' 2. Both non-visible states map back to StopAllActiveCues, and a failed cast gives
            ' StopSpecificCue.
            If CType(value, Byte) = Visibility.Collapsed OrElse CType(value, Byte) = Visibility.Hidden Then
                Return TransportActions.StopAllActiveCues
            Else
                Return TransportActions.StopSpecificCue
            End If
        Catch ex As Exception
            Return TransportActions.StopSpecificCue
        End Try
    End Function
End Class
End Namespace
