' Registers a Boolean attached property, False by default, that any DependencyObject can carry,
' and provides the static Get and Set pair that XAML uses to read and write it on an element.
Namespace Controls
Public Class IsSelectedForWriting
    Inherits DependencyObject

    Public Shared ReadOnly IsSelectedForWritingProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "IsSelectedForWriting",
        GetType(Boolean),
        GetType(IsSelectedForWriting),
        New PropertyMetadata(False)
    )

    ''' <summary>
    ''' Both accessors reject a null element with ArgumentNullException.
    ''' </summary>
    Public Shared Function GetIsSelectedForWriting(element As DependencyObject) As Boolean
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return element.GetValue(IsSelectedForWritingProperty)
    End Function

    Public Shared Sub SetIsSelectedForWriting(element As DependencyObject, value As Boolean)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(IsSelectedForWritingProperty, value)
    End Sub

End Class
End Namespace
