' Picks the data template for a cue-list item by its runtime cue type. The template is looked up
' by resource key through the container element, so the lookup follows that element's resource
' scope.
Imports Q2Q.Cues
Imports System.Windows
Imports System.Windows.Controls

Namespace Cues.Helpers
Public Class CueTypeTemplateSelector : Inherits DataTemplateSelector
    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As System.Windows.DependencyObject) As System.Windows.DataTemplate
        Dim Content As FrameworkElement = TryCast(container, FrameworkElement)

        If Not Content Is Nothing AndAlso Not item Is Nothing Then
            If TypeOf item Is Audio Then
                ' FindResource throws when a key cannot be found, so each of the three keys must
                ' be defined where the container can reach it.
                Return TryCast(Content.FindResource("AudioCueDataTemplate"), DataTemplate)
            ElseIf TypeOf item Is Transport Then
                Return TryCast(Content.FindResource("TransportCueDataTemplate"), DataTemplate)
            ElseIf TypeOf item Is Stack Then
                Return TryCast(Content.FindResource("StackCueDataTemplate"), DataTemplate)
            End If
        End If
        ' Nothing is returned for a container that is not a FrameworkElement, a null item, or any
        ' other item type, which leaves WPF to its default.
        Return Nothing
    End Function
End Class
End Namespace
