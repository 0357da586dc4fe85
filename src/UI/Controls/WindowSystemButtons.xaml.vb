' Shows minimize, maximize/restore and close buttons that act on a window through the WindowState
' dependency property instead of touching the window directly. Only Close reaches the hosting
' window itself. Changing ResizeMode runs a shared callback that forwards to the instance, which
' shows or collapses the Minimize and MaxRestoreButtons elements. The callback runs only when the
' value changes, so while ResizeMode keeps its CanResize default the buttons stay as the markup
' declares them.
Imports System.Windows

Namespace UI.Controls
Public Class WindowSystemButtons

#Region " Dependency Properties "

    ' WindowState
    Public Shared ReadOnly WindowStateProperty As DependencyProperty = _
                           DependencyProperty.Register("WindowState", GetType(WindowState), GetType(WindowSystemButtons), _
                           New PropertyMetadata(WindowState.Normal))
    Public Property WindowState As WindowState
        Get
            Return CType(GetValue(WindowStateProperty), WindowState)
        End Get
        Set(e As WindowState)
            SetValue(WindowStateProperty, e)
        End Set
    End Property

    ' ResizeMode
    Public Shared ReadOnly ResizeModeProperty As DependencyProperty = _
                           DependencyProperty.Register("ResizeMode", GetType(ResizeMode), GetType(WindowSystemButtons), _
                           New PropertyMetadata(ResizeMode.CanResize, AddressOf ResizeModeUpdated))
    Public Property ResizeMode As ResizeMode
        Get
            Return CType(GetValue(ResizeModeProperty), ResizeMode)
        End Get
        Set(e As ResizeMode)
            SetValue(ResizeModeProperty, e)
        End Set
    End Property

    ''' <summary>
    ''' Register needs a shared callback, so this casts sender, which is the control whose property
    ''' changed, and hands the work to that instance.
    ''' </summary>
    Public Shared Sub ResizeModeUpdated(sender As Object, e As DependencyPropertyChangedEventArgs)
        CType(sender, WindowSystemButtons).ResizeModeUpdate(sender, e)
    End Sub

    Public Sub ResizeModeUpdate(sender As Object, e As DependencyPropertyChangedEventArgs)

        ' CanResizeWithGrip shows the same buttons as CanResize; only NoResize and CanMinimize
        ' hide any.
        Select Case e.NewValue

            Case ResizeMode.NoResize
                Minimize.Visibility = Visibility.Collapsed
                MaxRestoreButtons.Visibility = Visibility.Collapsed

            Case ResizeMode.CanMinimize
                Minimize.Visibility = Visibility.Visible
                MaxRestoreButtons.Visibility = Visibility.Collapsed

            Case ResizeMode.CanResize, ResizeMode.CanResizeWithGrip
                Minimize.Visibility = Visibility.Visible
                MaxRestoreButtons.Visibility = Visibility.Visible

        End Select
    End Sub
#End Region

#Region " Window Interactions "

    ''' <summary>
    ''' Each click handler only assigns WindowState, so the window changes only if something binds
    ''' to this property.
    ''' </summary>
    Private Sub MinimizeClick(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub MaximizeClick(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Maximized
    End Sub

    Private Sub RestoreClick(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Normal
    End Sub

    Private Sub CloseClick(sender As Object, e As RoutedEventArgs)
        ' GetWindow finds the window that contains this control, so the control must be placed
        ' inside a Window when Close is clicked.
        Window.GetWindow(Me).Close()
    End Sub
#End Region

End Class
End Namespace
