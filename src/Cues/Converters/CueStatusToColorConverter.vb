' Maps a cue's status to a background brush: Active gives light green, Cued gives cornflower blue,
' and every other status gives white.
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization
Imports Q2Q.Cues

Namespace Cues.Converters
Public Class CueStatusToColorConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' The value is cast through Integer before the comparison, so a boxed CueStatus and a
            ' plain number are handled alike. A value that fails the cast also gives white.
            Dim status As CueStatus = CType(value, Integer)
            Select Case status
                Case CueStatus.Active
                    Return Brushes.LightGreen
                Case CueStatus.Cued
                    Return Brushes.CornflowerBlue
                Case Else
                    Return Brushes.White
            End Select
        Catch ex As Exception
            Return Brushes.White
        End Try
    End Function

    ''' <summary>
    ''' Converting back throws, so this converter supports one-way bindings only.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
