Imports NAudio.Wave

Namespace Audio
''' <summary>
''' Calculates maximum values for ongoing audio sent through it
''' Allows us to get an maximum volume for chunks of audio
''' </summary>
Public Class SampleAggregator
    Implements ISampleProvider
    Public Event MaximumCalculated As EventHandler(Of MaxSampleEventArgs)

    ''' <summary>
    ''' Samples per notification, counting one channel only. A value of zero or less never raises
    ''' MaximumCalculated.
    ''' </summary>
    Public Property NotificationCount As Int32
        Get
            Return m_NotificationCount
        End Get
        Set(value As Int32)
            m_NotificationCount = value
        End Set
    End Property
    Private m_NotificationCount As Int32

    'The count will be incremented when each sample is added, and when it reaches the notification count,
    'an event will be fired and the count reset to zero
    Public ReadOnly Property CurrentCount As Int32
        Get
            Return count
        End Get
    End Property

    Private maxValue As Single
    Private minValue As Single
    Private count As Int32

    Public Sub New(source As ISampleProvider)
        channels = source.WaveFormat.Channels
        Me.source = source
    End Sub

    Public Sub Reset()
        count = 0
        ' Both min and max restart at 0, so a block's maximum is never below zero and its minimum
        ' never above zero.
        maxValue = InlineAssignHelper(minValue, 0)
    End Sub

    Private Sub Add(value As Single)
        maxValue = Math.Max(maxValue, value)
        minValue = Math.Min(minValue, value)
        count += 1
        If count >= NotificationCount AndAlso NotificationCount > 0 Then
            RaiseEvent MaximumCalculated(Me, New MaxSampleEventArgs(minValue, maxValue))
            Reset()
        End If
    End Sub

#Region "ISampleProvider Members"

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property

    Private ReadOnly channels As Int32
    Private ReadOnly source As ISampleProvider

    'The Read method will process the samples
    'We're not modifying the buffer, just the data in the buffer
    'We can work with one channel (Left) of a stereo stream since we'll end up analyzing both ends of the spectrum
    Public Function Read(buffer As Single(), offset As Int32, count As Int32) As Int32 Implements ISampleProvider.Read
        ' Only the first channel of each frame is measured, so for stereo the offsets are 0, 2, 4
        ' and so on. Inside Read, count is the parameter, not the field that Add uses.
        Dim n As Int32
        Dim samplesRead As Int32 = source.Read(buffer, offset, count)
        'Select the channel we want to work with
        n = 0
        While n < samplesRead
            Add(buffer(n + offset))
            n += channels
        End While

        Return samplesRead
    End Function

#End Region

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class
End Namespace
