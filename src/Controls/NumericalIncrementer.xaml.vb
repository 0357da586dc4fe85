Imports System.ComponentModel
Imports System.Windows
Namespace Controls
Partial Public Class NumericalIncrementer
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    ''' <summary>
    ''' Occurs when property change occurs.
    ''' </summary>
    Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the property change event.
    ''' </summary>
    ''' <param name="PropertyName">The name of the property changed.</param>
    Private Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region
#Region "Custom Classes"
    ''' <summary>
    ''' Contains the value of the control.
    ''' </summary>
    Public Class ValueInformation
        ''' <summary>
        ''' The defaults of 0 and 2 match the PropertyMetadata defaults of Value and MaxDecimals, so
        ''' a fresh ValueInformation looks like an untouched control.
        ''' </summary>
        Private _Value As Double = 0
        Public Property Value As Double
            Get
                Return _Value
            End Get
            Set(value As Double)
                _Value = value
            End Set
        End Property
        Private _MaxDecimals As Integer = 2
        Public Property MaxDecimals As Integer
            Get
                Return _MaxDecimals
            End Get
            Set(value As Integer)
                _MaxDecimals = value
            End Set
        End Property
    End Class
#End Region
#Region "Properties"
    ''' <summary>
    ''' Each get builds a new snapshot of Value and MaxDecimals, so editing the returned object
    ''' changes nothing until it is assigned back. The setter copies only Value, which still passes
    ''' through the clamping in Value. MaxDecimals on the assigned object is dropped, and Nothing is
    ''' ignored.
    ''' </summary>
    Public Property ConverterValueInformation As ValueInformation
        Get
            Dim information As New ValueInformation
            information.Value = Me.Value
            information.MaxDecimals = Me.MaxDecimals
            Return information
        End Get
        Set(value As ValueInformation)
            If Not value Is Nothing Then
                Me.Value = value.Value
            End If
        End Set
    End Property
    Public Shared ReadOnly MaxDecimalsProperty As DependencyProperty =
        DependencyProperty.Register("MaxDecimals", GetType(Integer), GetType(NumericalIncrementer), New PropertyMetadata(2))
    Public Property MaxDecimals As Integer
        Get
            Return GetValue(MaxDecimalsProperty)
        End Get
        Set(value As Integer)
            SetValue(MaxDecimalsProperty, value)
            ' Bindings to ConverterValueInformation read a snapshot, so they only see the new
            ' decimal count after this notification.
            RaisePropertyChanged("ConverterValueInformation")
        End Set
    End Property
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Double), GetType(NumericalIncrementer), New PropertyMetadata(0.0))
    Public Property Value As Double
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Double)
            ' The value is clamped before it is stored. For example, with MinValue 0 and MaxValue
            ' 10, assigning 12 stores 10. While MaxValue is NaN, its default, value > MaxValue is
            ' false for every value, so no upper limit applies.
            If Not MaxValue = Double.NaN AndAlso value > MaxValue Then
                value = MaxValue
            ElseIf Not MinValue = Double.NaN AndAlso value < MinValue Then
                value = MinValue
            End If
            ' The button states follow the stored value. Reaching a bound disables the button that
            ' would leave the range, and any value inside the range re-enables both buttons.
            If value = MinValue Then
                Decrementer.IsEnabled = False
            Else
                Decrementer.IsEnabled = True
            End If
            If value = MaxValue Then
                Incrementer.IsEnabled = False
            Else
                Incrementer.IsEnabled = True
            End If

            ' The clamping and button updates live only in this wrapper, so a binding or a
            ' SetValue call on ValueProperty stores the value without them.
            SetValue(ValueProperty, value)
            RaisePropertyChanged("ConverterValueInformation")
        End Set
    End Property
    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
        DependencyProperty.Register("MaxValue", GetType(Double), GetType(NumericalIncrementer), New PropertyMetadata(Double.NaN))
    Public Property MaxValue As Double
        Get
            Return GetValue(MaxValueProperty)
        End Get
        Set(value As Double)
            ' A maximum below the minimum is replaced by MinValue + 1, so with MinValue 5,
            ' assigning 3 stores 6. Changing either bound does not re-clamp Value or refresh the
            ' buttons.
            If value < MinValue Then
                value = MinValue + 1
            End If
            SetValue(MaxValueProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MinValueProperty As DependencyProperty =
        DependencyProperty.Register("MinValue", GetType(Double), GetType(NumericalIncrementer), New PropertyMetadata(0.0))
    Public Property MinValue As Double
        Get
            Return GetValue(MinValueProperty)
        End Get
        Set(value As Double)
            ' This mirrors MaxValue: a minimum above the maximum becomes MaxValue - 1, so with
            ' MaxValue 10, assigning 20 stores 9. While MaxValue is still NaN, any minimum is
            ' accepted.
            If value > MaxValue Then
                value = MaxValue - 1
            End If
            SetValue(MinValueProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IncrementAmountProperty As DependencyProperty =
        DependencyProperty.Register("IncrementAmount", GetType(Double), GetType(NumericalIncrementer), New PropertyMetadata(1.0))
    Public Property IncrementAmount As Double
        Get
            Return GetValue(IncrementAmountProperty)
        End Get
        Set(value As Double)
            SetValue(IncrementAmountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DisallowTextEntryProperty As DependencyProperty =
        DependencyProperty.Register("DisallowTextEntry", GetType(Boolean), GetType(NumericalIncrementer), New PropertyMetadata(False))
    Public Property DisallowTextEntry As Boolean
        Get
            Return GetValue(DisallowTextEntryProperty)
        End Get
        Set(value As Boolean)
            SetValue(DisallowTextEntryProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' This has the routed event handler signature and steps through the Value setter, so the
    ''' result is clamped. With Value 9.5, IncrementAmount 1 and MaxValue 10, the result is 10 and
    ''' the Incrementer is disabled.
    ''' </summary>
    Public Sub IncrementValue(sender As Object, e As RoutedEventArgs)
        Me.Value += Me.IncrementAmount
    End Sub
    ''' <summary>
    ''' The decrement is clamped the same way. With Value 0.5, IncrementAmount 1 and MinValue 0, the
    ''' result is 0 and the Decrementer is disabled.
    ''' </summary>
    Public Sub DecrementValue(sender As Object, e As RoutedEventArgs)
        Me.Value -= Me.IncrementAmount
    End Sub
    ''' <summary>
    ''' Default values never pass through the Value setter, so the initial button states are set
    ''' here once the control has loaded. This handler only disables buttons and never re-enables
    ''' them. The notification gives bindings their first snapshot.
    ''' </summary>
    Private Sub NumericalIncrementer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Value = MaxValue Then
            Incrementer.IsEnabled = False
        End If
        If Value = MinValue Then
            Decrementer.IsEnabled = False
        End If
        RaisePropertyChanged("ConverterValueInformation")
    End Sub

End Class
End Namespace
