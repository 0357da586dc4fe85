' Translates a transport cue's action into a two-item choice index and back. Index 1 stands for
' stopping all active cues, and index 0 for stopping a specific cue.
Imports Q2Q.Cues
Imports System.Windows.Data
Imports System.Globalization

Namespace Cues.Converters
Public Class TransportCueActionToSelectionConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try

            ' Every action other than StopAllActiveCues, and any value that fails the cast, gives
            ' index 0.
            If CType(value, Integer) = TransportActions.StopAllActiveCues Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' Only index 1 yields StopAllActiveCues. Index 0, any other number such as -1, and a
            ' failed cast all give StopSpecificCue.
            If CType(value, Integer) = 1 Then
                Return TransportActions.StopAllActiveCues
            ElseIf CType(value, Integer) = 0 Then
                Return TransportActions.StopSpecificCue
            Else
                Return TransportActions.StopSpecificCue
            End If
        Catch ex As Exception
            Return TransportActions.StopSpecificCue
        End Try

    End Function
End Class
End Namespace
