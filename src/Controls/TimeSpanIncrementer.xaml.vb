' Edits a TimeSpan through four integer fields for hours, minutes, seconds and milliseconds, each
' backed by its own dependency property; the Tenths field counts milliseconds. Focusing a text box
' selects its field, and IncrementValue and DecrementValue change only that field, then rebuild
' Value from all four. The Value setter clamps to MinValue and MaxValue, splits the result back
' into the fields and calls CheckValue, which enables Incrementer and Decrementer only while a
' field is selected and the value is off the matching bound. Typed digits go through the same
' rebuild once a field holds a full-width number.
Namespace Controls
Public Class TimeSpanIncrementer

#Region "Dependency Properties"
    ''' <summary>
    ''' Value and MinValue start at zero and MaxValue at TimeSpan.MaxValue, so an untouched control
    ''' is bounded only below.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(TimeSpan), GetType(TimeSpanIncrementer), New PropertyMetadata(New TimeSpan(0)))
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register("MaxValue", GetType(TimeSpan), GetType(TimeSpanIncrementer), New PropertyMetadata(TimeSpan.MaxValue))
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register("MinValue", GetType(TimeSpan), GetType(TimeSpanIncrementer), New PropertyMetadata(New TimeSpan(0)))
    Public Shared ReadOnly TimeHoursProperty As DependencyProperty = DependencyProperty.Register("TimeHours", GetType(Integer), GetType(TimeSpanIncrementer), New PropertyMetadata(0))
    Public Shared ReadOnly TimeMinutesProperty As DependencyProperty = DependencyProperty.Register("TimeMinutes", GetType(Integer), GetType(TimeSpanIncrementer), New PropertyMetadata(0))
    Public Shared ReadOnly TimeSecondsProperty As DependencyProperty = DependencyProperty.Register("TimeSeconds", GetType(Integer), GetType(TimeSpanIncrementer), New PropertyMetadata(0))
    Public Shared ReadOnly TimeTenthsProperty As DependencyProperty = DependencyProperty.Register("TimeTenths", GetType(Integer), GetType(TimeSpanIncrementer), New PropertyMetadata(0))
    ''' <summary>
    ''' The GotFocus handlers set exactly one of these flags True, and that flag decides which part
    ''' the increment and decrement handlers change.
    ''' </summary>
    Public Shared ReadOnly HoursFocusedProperty As DependencyProperty = DependencyProperty.Register("HoursFocused", GetType(Boolean), GetType(TimeSpanIncrementer), New PropertyMetadata(False))
    Public Shared ReadOnly MinutesFocusedProperty As DependencyProperty = DependencyProperty.Register("MinutesFocused", GetType(Boolean), GetType(TimeSpanIncrementer), New PropertyMetadata(False))
    Public Shared ReadOnly SecondsFocusedProperty As DependencyProperty = DependencyProperty.Register("SecondsFocused", GetType(Boolean), GetType(TimeSpanIncrementer), New PropertyMetadata(False))
    Public Shared ReadOnly TenthsFocusedProperty As DependencyProperty = DependencyProperty.Register("TenthsFocused", GetType(Boolean), GetType(TimeSpanIncrementer), New PropertyMetadata(False))
#End Region

#Region "Dependency Property Accessors"
    ''' <summary>
    ''' Value and MinValue return Nothing when unset, which for a TimeSpan is TimeSpan.Zero. An
    ''' unset MaxValue is TimeSpan.MaxValue, so it sets no limit.
    ''' </summary>
    Public Property Value As TimeSpan
        Get
            Dim _Val = GetValue(ValueProperty)

            If _Val Is Nothing Then
                Return Nothing
            Else
                Return CType(_Val, TimeSpan)
            End If
        End Get
        Set(value As TimeSpan)

            ' Clamping happens before storing: with MaxValue 1:00:00, assigning 1:30:00 stores
            ' 1:00:00 and the fields then show 1, 0, 0, 0.
            If value > MaxValue Then
                value = MaxValue
            ElseIf value < MinValue Then
                value = MinValue
            End If

            SetValue(ValueProperty, value)
            CheckValue()

            ' Whole days are counted into the hours, so a 25-hour value shows 25 in the hours box.
            If Not TimeHours = value.Days * 24 + value.Hours Then TimeHours = value.Days * 24 + value.Hours
            ' Each part is written only when it differs, and split parts are already in range, so
            ' none of the carrying setters below fire from here.
            If Not TimeMinutes = value.Minutes Then TimeMinutes = value.Minutes
            If Not TimeSeconds = value.Seconds Then TimeSeconds = value.Seconds
            If Not TimeTenths = value.Milliseconds Then TimeTenths = value.Milliseconds
        End Set
    End Property

    Public Property MaxValue As TimeSpan
        Get
            Dim _Val = GetValue(MaxValueProperty)

            If _Val Is Nothing Then
                Return Nothing
            Else
                Return CType(_Val, TimeSpan)
            End If
        End Get
        Set(value As TimeSpan)
            ' Changing either bound only re-checks the buttons; a current Value outside the new
            ' bound stays as it is until Value is next assigned.
            SetValue(MaxValueProperty, value)
            CheckValue()
        End Set
    End Property

    Public Property MinValue As TimeSpan
        Get
            Dim _Val = GetValue(MinValueProperty)

            If _Val Is Nothing Then
                Return Nothing
            Else
                Return CType(_Val, TimeSpan)
            End If
        End Get
        Set(value As TimeSpan)
            SetValue(MinValueProperty, value)
            CheckValue()
        End Set
    End Property

    Public Property TimeHours As Integer
        Get
            Return GetValue(TimeHoursProperty)
        End Get
        Set(value As Integer)
            SetValue(TimeHoursProperty, value)
        End Set
    End Property

    Public Property TimeMinutes As Integer
        Get
            Return GetValue(TimeMinutesProperty)
        End Get
        Set(value As Integer)
            ' Overflow above 59 carries into hours: setting 75 adds 1 to TimeHours and stores 15.
            ' Values below zero are stored as given and left for the TimeSpan rebuild to borrow
            ' from larger units.
            If value > 59 Then
                TimeHours += value \ 60
                value = value Mod 60
            End If
            SetValue(TimeMinutesProperty, value)
        End Set
    End Property

    Public Property TimeSeconds As Integer
        Get
            Return GetValue(TimeSecondsProperty)
        End Get
        Set(value As Integer)
            ' Carries into TimeMinutes, whose own setter may carry on into hours: 3599 seconds
            ' adds 59 minutes and stores 59.
            If value > 59 Then
                TimeMinutes += value \ 60
                value = value Mod 60
            End If
            SetValue(TimeSecondsProperty, value)
        End Set
    End Property

    Public Property TimeTenths As Integer
        Get
            Return GetValue(TimeTenthsProperty)
        End Get
        Set(value As Integer)
            ' Milliseconds carry per 1000 into TimeSeconds, so 1500 adds 1 second and stores 500,
            ' and the carry can ripple through seconds and minutes.
            If value > 999 Then
                TimeSeconds += value \ 1000
                value = value Mod 1000
            End If
            SetValue(TimeTenthsProperty, value)
        End Set
    End Property
#End Region

#Region "Maniupulator"
    ''' <summary>
    ''' Neither routed-event argument is used. Incrementing minutes at 59 sets 60, which the
    ''' TimeMinutes setter carries into the next hour before Value is rebuilt.
    ''' </summary>
    Public Sub IncrementValue(sender As Object, e As RoutedEventArgs)
        If HoursFocused Then
            TimeHours += 1
        ElseIf MinutesFocused Then
            TimeMinutes += 1
        ElseIf SecondsFocused Then
            TimeSeconds += 1
        ElseIf TenthsFocused Then
            TimeTenths += 1
        End If

        ' With no field selected nothing changes and Value is reassigned as it was. A step past
        ' MaxValue is clamped and re-split, so the fields snap back to the bound.
        Value = New TimeSpan(0, TimeHours, TimeMinutes, TimeSeconds, TimeTenths)
    End Sub

    Public Sub DecrementValue(sender As Object, e As RoutedEventArgs)
        If HoursFocused Then
            TimeHours -= 1
        ElseIf MinutesFocused Then
            TimeMinutes -= 1
        ElseIf SecondsFocused Then
            TimeSeconds -= 1
        ElseIf TenthsFocused Then
            TimeTenths -= 1
        End If

        ' Going below zero is left to the TimeSpan constructor: with fields 1, 0, 0, 0 and minutes
        ' selected, this builds 0:59:00, and the Value setter then writes 0 and 59 back into the
        ' fields.
        Value = New TimeSpan(0, TimeHours, TimeMinutes, TimeSeconds, TimeTenths)
    End Sub
#End Region

#Region "Loaded"
    ''' <summary>
    ''' Repeats the clamping and splitting of the Value setter for a value that reached the
    ''' dependency property without passing through that setter, such as one set from XAML or a
    ''' binding.
    ''' </summary>
    Private Sub TimeSpanIncrementer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' MaxValue = Nothing compares against TimeSpan.Zero, so with a zero MaxValue no clamping
        ' happens here at all.
        If Not MaxValue = Nothing Then
            If Value > MaxValue Then
                Value = MaxValue
            ElseIf Value < MinValue Then
                Value = MinValue
            End If
        End If

        CheckValue()

        ' initial binding to different properties
        If Not TimeHours = Value.Days * 24 + Value.Hours Then TimeHours = Value.Days * 24 + Value.Hours
        If Not TimeMinutes = Value.Minutes Then TimeMinutes = Value.Minutes
        If Not TimeSeconds = Value.Seconds Then TimeSeconds = Value.Seconds
        If Not TimeTenths = Value.Milliseconds Then TimeTenths = Value.Milliseconds
    End Sub
#End Region

#Region "User Interaction"
    Private Sub CheckValue()
        ' Reaching a bound disables only the control that would move past it; with MinValue equal
        ' to MaxValue both end up disabled.
        If Value = MinValue Then
            Decrementer.IsEnabled = False
        Else
            Decrementer.IsEnabled = True
        End If

        If Value = MaxValue Then
            Incrementer.IsEnabled = False
        Else
            Incrementer.IsEnabled = True
        End If

        ' Without a selected field neither control could change anything, so both are disabled
        ' whatever the value, as at load when no flag has been set.
        If Not HoursFocused AndAlso Not MinutesFocused AndAlso Not SecondsFocused AndAlso Not TenthsFocused Then
            Incrementer.IsEnabled = False
            Decrementer.IsEnabled = False
        End If
    End Sub

    ' Hours
    Public Property HoursFocused As Boolean
        Get
            Return GetValue(HoursFocusedProperty)
        End Get
        Set(value As Boolean)
            SetValue(HoursFocusedProperty, value)
        End Set
    End Property

    Private Sub Hours_GotFocus(sender As Object, e As RoutedEventArgs) Handles Hours.GotFocus
        ' Clearing the other three flags keeps a single selected field, and CheckValue then
        ' re-enables the controls that the empty selection had disabled.
        HoursFocused = True
        MinutesFocused = False
        SecondsFocused = False
        TenthsFocused = False

        CheckValue()
    End Sub

    ' Minutes
    Public Property MinutesFocused As Boolean
        Get
            Return GetValue(MinutesFocusedProperty)
        End Get
        Set(value As Boolean)
            SetValue(MinutesFocusedProperty, value)
        End Set
    End Property

    Private Sub Minutes_GotFocus(sender As Object, e As RoutedEventArgs) Handles Minutes.GotFocus
        HoursFocused = False
        MinutesFocused = True
        SecondsFocused = False
        TenthsFocused = False

        CheckValue()
    End Sub

    ' Seconds
    Public Property SecondsFocused As Boolean
        Get
            Return GetValue(SecondsFocusedProperty)
        End Get
        Set(value As Boolean)
            SetValue(SecondsFocusedProperty, value)
        End Set
    End Property

    Private Sub SecondsGotFocus(sender As Object, e As RoutedEventArgs) Handles Seconds.GotFocus
        HoursFocused = False
        MinutesFocused = False
        SecondsFocused = True
        TenthsFocused = False

        CheckValue()
    End Sub

    ' Tenths
    Public Property TenthsFocused As Boolean
        Get
            Return GetValue(TenthsFocusedProperty)
        End Get
        Set(value As Boolean)
            SetValue(TenthsFocusedProperty, value)
        End Set
    End Property

    Private Sub TenthsGotFocus(sender As Object, e As RoutedEventArgs) Handles Tenths.GotFocus
        HoursFocused = False
        MinutesFocused = False
        SecondsFocused = False
        TenthsFocused = True

        CheckValue()
    End Sub

    ' Block keyboard input on the textbox
    Private Sub Times_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Hours.PreviewKeyDown, Minutes.PreviewKeyDown, Seconds.PreviewKeyDown, Tenths.PreviewKeyDown
        ' Shift with a digit key still passes because only the key is tested, not the character;
        ' the KeyUp pattern check then keeps the typed symbol from being committed.
        If e.Key >= Input.Key.D0 AndAlso e.Key <= Input.Key.D9 Then
            ' Regular numbers
            Return
        End If

        If e.Key >= Input.Key.NumPad0 AndAlso e.Key <= Input.Key.NumPad9 Then
            ' Numpad numbers
            Return
        End If

        ' Left, Up, Right and Down are adjacent in the Key enumeration, so this range admits
        ' exactly the four arrows.
        If e.Key >= Input.Key.Left AndAlso e.Key <= Input.Key.Down Then
            ' Arrow keys
            Return
        End If

        If e.Key = Input.Key.Tab OrElse e.Key = Input.Key.LeftShift OrElse e.Key = Input.Key.RightShift Then
            ' Tab and shift
            Return
        End If

        ' Everything else, including Backspace, Delete, Enter and letters, never reaches the text
        ' box.
        e.Handled = True ' block the other keys
    End Sub

    ''' <summary>
    ''' The typed text is committed only once it fills MaxLength with digits. A single digit such
    ''' as "5" waits for a second one.
    ''' </summary>
    Private Sub Hours_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Hours.KeyUp
        ' Like "##" accepts exactly two digits, so hours typed here range from 00 to 99; the
        ' string is converted implicitly to Integer on assignment.
        If Hours.Text Like "##" Then
            TimeHours = Hours.Text
            Value = New TimeSpan(0, TimeHours, TimeMinutes, TimeSeconds, TimeTenths)
        End If
    End Sub

    Private Sub Minutes_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Minutes.KeyUp
        If Minutes.Text Like "##" Then
            ' Typed values are not capped at 59: "75" goes through the TimeMinutes setter, adding
            ' 1 hour and keeping 15, before Value is rebuilt and clamped.
            TimeMinutes = Minutes.Text
            Value = New TimeSpan(0, TimeHours, TimeMinutes, TimeSeconds, TimeTenths)
        End If
    End Sub

    Private Sub Seconds_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Seconds.KeyUp
        If Seconds.Text Like "##" Then
            TimeSeconds = Seconds.Text
            Value = New TimeSpan(0, TimeHours, TimeMinutes, TimeSeconds, TimeTenths)
        End If
    End Sub

    Private Sub Tenths_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Tenths.KeyUp
        ' Three digits are needed here, so "250" commits 250 milliseconds while "25" waits for
        ' another digit.
        If Tenths.Text Like "###" Then
            TimeTenths = Tenths.Text
            Value = New TimeSpan(0, TimeHours, TimeMinutes, TimeSeconds, TimeTenths)
        End If
    End Sub
#End Region

End Class
End Namespace
