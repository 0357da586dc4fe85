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
    Private IsStopped As Boolean = False

    Public Sub New()

    End Sub

    Public Sub New(SampleRate As Integer)
        DefaultSampleRate = SampleRate
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            ' Mono 32-bit at the given rate, 44100 by default.
            Return New WaveFormat(DefaultSampleRate, 32, 1)
        End Get
    End Property

    Public Sub [Stop]()

        'Force the player to stop playing. Triggers PlaybackStopped which is intercepted to start the process of actually disabling audio
        IsStopped = True

    End Sub


End Class
End Namespace
