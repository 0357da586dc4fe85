' Code-behind for a volume slider with a percentage readout, exposing label visibility, readout
' visibility and a Volume value as dependency properties so they can be bound. Mouse-wheel
' movement anywhere over the control nudges the slider, and each slider change refreshes the
' readout while it is visible.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class VolumeControl
    Public Shared ReadOnly VolumeLabelVisibilityProperty As DependencyProperty = DependencyProperty.Register("VolumeLabelVisibility", GetType(Visibility), GetType(VolumeControl), New PropertyMetadata(Visibility.Visible))
    Public Shared ReadOnly VolumeLevelVisibilityProperty As DependencyProperty = DependencyProperty.Register("VolumeLevelVisibility", GetType(Visibility), GetType(VolumeControl), New PropertyMetadata(Visibility.Visible))
    Public Shared ReadOnly VolumeProperty As DependencyProperty = DependencyProperty.Register("Volume", GetType(Double), GetType(VolumeControl), New PropertyMetadata(0.0))

    Public Property VolumeLabelVisibility As Visibility
        Get
            Return GetValue(VolumeLabelVisibilityProperty)
        End Get
        Set(ByVal Value As Visibility)
            SetValue(VolumeLabelVisibilityProperty, Value)
        End Set
    End Property

    Public Property VolumeLevelVisibility As Visibility
        Get
            Return GetValue(VolumeLevelVisibilityProperty)
        End Get
        Set(ByVal Value As Visibility)
            SetValue(VolumeLevelVisibilityProperty, Value)
        End Set
    End Property

    Public Property Volume As Double
        Get
            Return GetValue(VolumeProperty)
        End Get
        Set(ByVal Value As Double)
            SetValue(VolumeProperty, Value)
        End Set
    End Property

    Private Sub VolumeSlider_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles VolumeSlider.ValueChanged
        If VolumeLevelVisibility = Visibility.Visible Then
            ' P0 shows 0.25 as 25 percent with no decimals, placing the symbol by the current
            ' culture; while the readout is hidden its text is left unchanged and may be out of
            ' date when shown again.
            VolumeLevel.Text = VolumeSlider.Value.ToString("P0")
        End If
    End Sub

    Private Sub VolumeControl_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Me.PreviewMouseWheel
        ' As a preview event this reaches the control before its children; each notch moves the
        ' slider by 0.01 whatever the Delta size, and the Slider keeps Value within its Minimum
        ' and Maximum.
        If e.Delta > 0 Then
            VolumeSlider.Value += 0.01
        ElseIf e.Delta < 0 Then
            VolumeSlider.Value -= 0.01
        End If
    End Sub
End Class
