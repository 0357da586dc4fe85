Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading

''' <summary>
''' Base for objects that notify the interface when their properties change.
''' </summary>
Public Class ViewBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised when a Property of this ViewModel has changed
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises this objects OnPropertyChanged event.
    ''' </summary>
    ''' <param name="PropertyName">Used Automatically</param>
    ''' <remarks></remarks>
    Protected Sub RaisePropertyChanged(ByVal PropertyName As String)
        ' Every raise uses the exact name given, so listeners compare against that string.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub


    ''' <summary>
    ''' Sets the given property and notifies listeners of Property Changed
    ''' if Property and Value are different
    ''' </summary>
    ''' <param name="Property">Property to Set</param>
    ''' <param name="Value">Value to set Property</param>
    ''' <param name="SenderName">Name of Property being set</param>
    ''' <returns>True if Value and Property are different</returns>
    ''' <remarks></remarks>
    Public Function SetProp(Of T)(ByRef [Property] As T, ByVal Value As T, <CallerMemberNameAttribute()> Optional ByVal SenderName As String = "") As Boolean

        'Exit with False if they are Equal
        If Object.Equals([Property], Value) Then Return False

        'Set New Value
        [Property] = Value

        'Raise PropertyChanged
        RaisePropertyChanged(SenderName)

        'return true
        Return True

    End Function

End Class
