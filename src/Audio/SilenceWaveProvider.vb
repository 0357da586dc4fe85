Imports NAudio
Imports NAudio.Wave

Namespace Audio
''' <summary>
''' Provides silence
''' </summary>
Public Class SilenceWaveProvider
    Implements IWaveProvider

    ''' <summary>
    ''' Fills the requested bytes with zeros and reports them all read, so this source never ends on
    ''' its own. After Stop it returns -1 without touching the buffer.
    ''' </summary>
    Public Function Read(buffer As Byte(), offset As Int32, count As Int32) As Int32 Implements IWaveProvider.Read
        If Not IsStopped Then
            For n As Int32 = 0 To count - 1
                buffer(n + offset) = 0
            Next
            Return count
        Else
            Return -1
        End If
    End Function

    Private DefaultSampleRate As Int32 = 44100
    Private DefaultBitsPerSample As Int32 = 32
    Private GivenWaveFormat As WaveFormat = Nothing
    Private IsStopped As Boolean = False

    Public Sub New()

    End Sub

    Public Sub New(SampleRate As Integer)
        DefaultSampleRate = SampleRate
    End Sub

    Public Sub New(SampleRate As Integer, BitsPerSample As Integer)
        DefaultSampleRate = SampleRate
        DefaultBitsPerSample = BitsPerSample
    End Sub

    ''' <summary>
    ''' Silence in the given format, channel count included.
    ''' </summary>
    Public Sub New(Format As WaveFormat)
        GivenWaveFormat = Format
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            ' The given format, else mono at the given rate and bits, 44100 and 32 by default.
            If GivenWaveFormat IsNot Nothing Then Return GivenWaveFormat
            Return New WaveFormat(DefaultSampleRate, DefaultBitsPerSample, 1)
        End Get
    End Property

    Public Sub [Stop]()

        'Force the player to stop playing. Triggers PlaybackStopped which is intercepted to start the process of actually disabling audio
        IsStopped = True

    End Sub


End Class
End Namespace
