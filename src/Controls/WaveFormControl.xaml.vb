' Draws a waveform preview of an audio file on a canvas, one vertical line per pixel column, with
' red rules marking each minute. Loading the control, or changing AudioFile after it has loaded,
' starts a background STA thread that reads the file through a SampleAggregator. Each
' MaximumCalculated event is sent back to the UI thread, where DrawWaveForm adds the next column
' and widens the canvas. When reading ends the loader is hidden; if the file is missing or reading
' fails, the error panel shows a message instead.
Imports Q2Q.Audio
Imports System.Threading
Imports NAudio.Wave
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Controls
Public Class WaveFormControl

    Public Shared ReadOnly AudioFileProperty As DependencyProperty = DependencyProperty.Register("AudioFile", GetType(String), GetType(WaveFormControl), New PropertyMetadata("", AddressOf AudioFileChanged))

    Public Property AudioFile As String
        Get
            Return GetValue(AudioFileProperty)
        End Get
        Set(ByVal Value As String)
            If GetValue(AudioFileProperty) <> Value Then
                SetValue(AudioFileProperty, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs for a binding as well as the setter. Before Loaded, the load waits for Loaded.
    ''' </summary>
    Private Shared Sub AudioFileChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim MyControl As WaveFormControl = d
        ' A change that arrives while IsInitializing is True starts no new load, so the path
        ' already being read is the one drawn.
        If MyControl.IsLoaded AndAlso Not MyControl.IsInitializing Then
            MyControl.InitializeWaveFormThread()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Property IsInitializing As Boolean = False
    Private Delegate Sub DrawWaveFormDelegate(ByVal sender As Object, ByVal e As MaxSampleEventArgs)
    Private Delegate Sub ClearCanvasDelegate()
    Private Delegate Sub RevealWaveformDelegate()
    Private Delegate Sub RevealErrorDelegate(ByVal Msg As String)
    Private Delegate Sub WriteTimesDelegate(ByVal Minutes As Object)
    ''' <summary>
    ''' X position of the next column in canvas pixels; ClearCanvas resets it to 0 and DrawWaveForm
    ''' adds 1 per column.
    ''' </summary>
    Private RenderLocation As Double = 0
    Private MyHeight As Double = 0
    Private MyWidth As Double = 0

    Private Sub ClearCanvas()
        mainCanvas.Children.Clear()
        RenderLocation = 0
    End Sub

    Private Sub InitializeWaveFormThread()
        Loader.Visibility = Windows.Visibility.Visible

        ' The path is read here on the UI thread and passed as the thread argument, because a
        ' dependency property can only be read on the thread that owns the control.
        Dim MyThread As New System.Threading.Thread(AddressOf InitializeWaveForm)
        MyThread.SetApartmentState(System.Threading.ApartmentState.STA)
        MyThread.Start(AudioFile)
    End Sub

    Private Sub InitializeWaveForm(ByVal Audio As String)

        'Check to make sure the file exists first:
        If Not FileIO.FileSystem.FileExists(Audio) Then
            Dim RevealError As New RevealErrorDelegate(AddressOf Me.RevealError)
            Dispatcher.Invoke(RevealError, "There is currently no audio file selected to show a waveform preview for, or else the selected audio file doesn't exist in the specified location.")
            Exit Sub
        End If

        'If it is already running on another thread, don't bother starting a new process:
        If IsInitializing Then Exit Sub

        Dim Reader As AudioFileReader = Nothing
        Try
            IsInitializing = True
            Dim ClearC As New ClearCanvasDelegate(AddressOf Me.ClearCanvas)
            ' Dispatcher.Invoke waits for the UI thread, so the old columns are gone and
            ' RenderLocation is 0 before any new column is drawn.
            Dispatcher.Invoke(ClearC)
            Reader = New AudioFileReader(Audio)
            Dim myAggregator As New SampleAggregator(Reader)

            ' Samples per column: a 44100 Hz file with a WaveFormResolution setting of 100 gives
            ' 441, and each read below asks for the same count.
            myAggregator.NotificationCount = (Reader.WaveFormat.SampleRate / My.Settings.WaveFormResolution)

            AddHandler myAggregator.MaximumCalculated, AddressOf MaximumCalculated

            Dim samples(Reader.Length) As Single
            Dim totalRead As Integer = 0

            Dim MyLoop As Boolean = True
            ' Reading stops once a call adds nothing to totalRead; the MaximumCalculated handler
            ' is attached only for these reads.
            While (MyLoop)
                Dim prevTotalRead As Integer = totalRead
                totalRead += myAggregator.Read(samples, totalRead, Reader.WaveFormat.SampleRate / My.Settings.WaveFormResolution)

                If totalRead = prevTotalRead Then
                    MyLoop = False
                End If
            End While

            Dim WriteTimes As New WriteTimesDelegate(AddressOf Me.WriteTimes)
            ' Canvas width tracks the number of columns drawn, so this is pixels per minute: 600
            ' columns for a 300-second file is 2 px per second, or 120 px per minute.
            Dispatcher.Invoke(WriteTimes, (mainCanvas.ActualWidth / Reader.TotalTime.TotalSeconds) * 60)

            RemoveHandler myAggregator.MaximumCalculated, AddressOf MaximumCalculated

            IsInitializing = False
            Dim RevealWaveform As New RevealWaveformDelegate(AddressOf Me.RevealWaveform)
            Dispatcher.Invoke(RevealWaveform)
        Catch ex As Exception
            ' On failure the loader stays visible and the error panel shows the exception message.
            Dim RevealError As New RevealErrorDelegate(AddressOf Me.RevealError)
            Dispatcher.Invoke(RevealError, ex.Message)
            IsInitializing = False
        Finally
            If Reader IsNot Nothing Then Reader.Dispose()
        End Try

    End Sub

    Private Sub RevealWaveform()
        Loader.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub WriteTimes(ByVal Minutes As Object)
        Try
            ' Draws a full-height red rule at X = 0 and then every Minutes pixels; with 120 px per
            ' minute on a 600 px canvas, rules fall at 0, 120, 240, 360, 480 and 600.
            For X = 0 To mainCanvas.ActualWidth Step Minutes
                Dim Rule As New Line
                Rule.X1 = X
                Rule.X2 = X
                Rule.Y1 = 0
                Rule.Y2 = MyHeight
                Rule.StrokeThickness = 1
                Rule.Stroke = Brushes.Red
                mainCanvas.Children.Add(Rule)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub RevealError(ByVal Msg As String)
        ErrorDetails.Text = Msg
        Errors.Visibility = Windows.Visibility.Visible
    End Sub

    Public Async Sub MaximumCalculated(ByVal sender As Object, ByVal e As MaxSampleEventArgs)
        Dim DrawWF As New DrawWaveFormDelegate(AddressOf DrawWaveForm)
        ' Runs on the reading thread; Invoke blocks it until the column is drawn, so columns are
        ' added in order and RenderLocation is touched only on the UI thread.
        Me.Dispatcher.Invoke(DrawWF, sender, e)
    End Sub

    Sub DrawWaveForm(ByVal sender As Object, ByVal e As MaxSampleEventArgs)
        Dim MyLine As New Line

        MyLine.X1 = RenderLocation
        MyLine.X2 = RenderLocation

        Dim Center As Double = MyHeight / 2

        ' WPF's Y axis grows downward, so positive samples land below the center, and (Center -
        ' 20) leaves a 20 px margin: height 200 with MaxSample 0.5 gives Y1 = 100 + 0.5 * 80 =
        ' 140.
        MyLine.Y1 = Center + e.MaxSample * (Center - 20)
        MyLine.Y2 = Center + e.MinSample * (Center - 20)

        MyLine.StrokeThickness = 1
        MyLine.Stroke = Brushes.Black
        MyLine.Fill = Brushes.Transparent
        mainCanvas.Children.Add(MyLine)

        mainCanvas.Width = RenderLocation

        RenderLocation += 1
    End Sub

    Private Sub WaveFormControl_Loaded(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles Me.Loaded
        MyHeight = Me.ActualHeight
        MyWidth = Me.ActualWidth

        mainCanvas.Height = MyHeight

        If Not IsInitializing Then InitializeWaveFormThread()
    End Sub
End Class
End Namespace
