Namespace UI
''' <summary>
''' Asks for a cue's new number. ShowDialog returns True on OK; Cancel or closing the window
''' returns False.
''' </summary>
Public Class ChangeCueNumber

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles OK.Click
        ' Taking focus commits a number still being typed in the value box.
        OK.Focus()
        Me.DialogResult = True
    End Sub

End Class
End Namespace
