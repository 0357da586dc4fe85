Namespace Controls
''' <summary>
''' Attached property that gives an element an icon, such as the header icon of a settings tab.
''' </summary>
Public Class Icon

    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.RegisterAttached("Icon", GetType(ImageSource), GetType(Icon), New PropertyMetadata(Nothing))

    Public Shared Function GetIcon(element As DependencyObject) As ImageSource
        Return CType(element.GetValue(IconProperty), ImageSource)
    End Function

    Public Shared Sub SetIcon(element As DependencyObject, value As ImageSource)
        element.SetValue(IconProperty, value)
    End Sub

End Class
End Namespace
