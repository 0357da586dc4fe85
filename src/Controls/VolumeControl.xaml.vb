' Pairs a volume slider with a label and a percentage readout, exposing dependency properties for
' the two visibilities, the label text ("Volume" by default) and a Double volume starting at 0.
' Slider changes rewrite the readout, and the mouse wheel anywhere over the control nudges the
' slider.
Namespace Controls
Public Class VolumeControl
    Inherits UserControl

#Region "Dependency Properties"
    Public Shared ReadOnly VolumeLabelVisibilityProperty As DependencyProperty = DependencyProperty.Register("VolumeLabelVisibility", GetType(Visibility), GetType(VolumeControl), New PropertyMetadata(Visibility.Visible))
    Public Shared ReadOnly VolumeLevelVisibilityProperty As DependencyProperty = DependencyProperty.Register("VolumeLevelVisibility", GetType(Visibility), GetType(VolumeControl), New PropertyMetadata(Visibility.Visible))
    Public Shared ReadOnly LabelTextProperty As DependencyProperty = DependencyProperty.Register("LabelText", GetType(String), GetType(VolumeControl), New PropertyMetadata("Volume"))
    Public Shared ReadOnly VolumeProperty As DependencyProperty = DependencyProperty.Register("Volume", GetType(Double), GetType(VolumeControl), New PropertyMetadata(0.0))
#End Region

#Region "Dependency Property Accessors"
    Public Property VolumeLabelVisibility As Visibility
        Get
            Return GetValue(VolumeLabelVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(VolumeLabelVisibilityProperty, value)
        End Set
    End Property

    Public Property VolumeLevelVisibility As Visibility
        Get
            Return GetValue(VolumeLevelVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(VolumeLevelVisibilityProperty, value)
        End Set
    End Property

    Public Property LabelText As String
        Get
            Return GetValue(LabelTextProperty)
        End Get
        Set(value As String)
            SetValue(LabelTextProperty, value)
        End Set
    End Property

    Public Property Volume As Double
        Get
            Return GetValue(VolumeProperty)
        End Get
        Set(value As Double)
            SetValue(VolumeProperty, value)
        End Set
    End Property
#End Region

    Private Sub VolumeSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles VolumeSlider.ValueChanged
        ' A hidden readout is not updated, so when shown again it keeps the last text written
        ' while it was visible.
        If VolumeLevelVisibility = Visibility.Visible Then
            ' P0 multiplies by 100 and rounds to a whole percent, so 0.374 reads as 37 percent in
            ' the current culture's format.
            VolumeLevel.Text = VolumeSlider.Value.ToString("P0")
        End If
    End Sub

    Private Sub VolumeControl_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles Me.PreviewMouseWheel
        ' PreviewMouseWheel tunnels, so this runs before child elements see the wheel. Each event
        ' moves one hundredth by the sign of Delta alone, whatever its size; the slider keeps the
        ' value within its own range, and the change raises ValueChanged above.
        If e.Delta > 0 Then
            VolumeSlider.Value += 0.01
        ElseIf e.Delta < 0 Then
            VolumeSlider.Value -= 0.01
        End If

    End Sub
End Class
End Namespace
