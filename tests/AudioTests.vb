Imports System.IO
Imports NAudio.Wave
Imports Q2Q.Audio
Imports Q2Q.Audio.Devices
Imports Xunit

Public Class DeviceChannelTests

    <Fact>
    Public Sub StereoChannelCoversItsPair()
        Dim channel As New DeviceChannel(2, DeviceChannelType.Stereo, False)
        ' ID 2 in stereo covers outputs 2 and 3, the ID and the one after it, so the count is 2.
        Assert.Equal({2, 3}, channel.GetChannelNumbers)
        Assert.Equal(2, channel.GetChannelCount)
        ' A channel that was never given an ID has no outputs.
        Assert.Null(New DeviceChannel().GetChannelNumbers)
    End Sub

    <Fact>
    Public Sub EqualChannelsMatchOnIdDefaultAndName()
        Dim channel As New DeviceChannel(1, DeviceChannelType.Stereo, True)
        Assert.True(channel.Equals(New DeviceChannel(1, DeviceChannelType.Stereo, True)))
        ' Only the third constructor argument differs here, and that alone breaks equality.
        Assert.False(channel.Equals(New DeviceChannel(1, DeviceChannelType.Stereo, False)))
        ' The constructor arguments are the same but Name is set afterwards, so Name is compared
        ' too.
        Assert.False(channel.Equals(New DeviceChannel(1, DeviceChannelType.Stereo, True) With {.Name = "Stage"}))
        ' A string is not equal to a channel, so Equals takes an object of another type without
        ' throwing.
        Assert.False(channel.Equals("Audio Channel"))
    End Sub

End Class

''' <summary>
''' Checks that the aggregator returns the full count read and reports peaks once per block of
''' frames.
''' </summary>
Public Class SampleAggregatorTests

    ''' <summary>
    ''' Gives the samples it holds, then nothing.
    ''' </summary>
    Private Class Samples
        Implements ISampleProvider

        Private ReadOnly Values As Single()
        Private Position As Integer

        Public Sub New(channels As Integer, ParamArray values As Single())
            Me.Values = values
            WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(44100, channels)
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            ' Copies at most what is left, so once every value has been read each call returns 0,
            ' which ends the source.
            Dim n As Integer = Math.Min(count, Values.Length - Position)
            Array.Copy(Values, Position, buffer, offset, n)
            Position += n
            Return n
        End Function
    End Class

    <Fact>
    Public Sub ReportsTheLeftChannelsPeaksOnceEveryNotificationCount()
        ' Left samples 0.5, -0.25 | 0.1, 0.2; the right channel's larger values are not measured.
        Dim aggregator As New SampleAggregator(New Samples(2, 0.5F, 0.9F, -0.25F, -0.9F, 0.1F, 0.9F, 0.2F, 0.9F)) With {.NotificationCount = 2}
        Dim reports As New List(Of MaxSampleEventArgs)
        AddHandler aggregator.MaximumCalculated, Sub(sender, e) reports.Add(e)
        ' Upper bound 7 gives eight slots, four stereo frames; with NotificationCount 2 that makes
        ' two reports, one per pair of left samples.
        Dim buffer(7) As Single
        Assert.Equal(8, aggregator.Read(buffer, 0, 8))
        Assert.Equal(2, reports.Count)
        Assert.Equal(0.5F, reports(0).MaxSample)
        Assert.Equal(-0.25F, reports(0).MinSample)
        ' Each block starts again from zero.
        Assert.Equal(0.2F, reports(1).MaxSample)
        ' The second block's left samples are 0.1 and 0.2, but the minimum starts from zero, so it
        ' reports 0 rather than 0.1.
        Assert.Equal(0F, reports(1).MinSample)
        Assert.Equal(0, aggregator.CurrentCount)
    End Sub

End Class

''' <summary>
''' Checks looping, the end of the file and a disposed reader on a small wave file.
''' </summary>
Public Class LoopingWaveFileReaderTests

    ''' <summary>
    ''' Writes a mono 8-bit WAV of 100 samples, each holding its own index.
    ''' </summary>
    Private Shared Function MakeWave() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString & ".wav")
        ' At 100 samples a second, 8-bit mono, one byte is one sample and 100 samples last one
        ' second, so 0.5 s is byte 50.
        Using writer As New WaveFileWriter(path, New WaveFormat(100, 8, 1))
            Dim samples(99) As Byte
            For i = 0 To 99
                samples(i) = CByte(i)
            Next
            writer.Write(samples, 0, samples.Length)
        End Using
        Return path
    End Function

    <Fact>
    Public Sub LoopingReadWrapsToTheStartTimeAndFillsTheRequest()
        Dim path As String = MakeWave()
        Try
            Using reader As New LoopingWaveFileReader(path)
                reader.EnableLooping = True
                reader.StartTime = TimeSpan.FromSeconds(0.5)
                Dim buffer(119) As Byte
                ' One call fills all 120 bytes: samples 50 to 99, again 50 to 99, then 50 to 69.
                Assert.Equal(120, reader.Read(buffer, 0, 120))
                ' From sample 50 to the end, then back to sample 50.
                Assert.Equal(50, buffer(0))
                Assert.Equal(99, buffer(49))
                Assert.Equal(50, buffer(50))
                Assert.Equal(69, buffer(119))
            End Using
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ReadStopsAtTheEndWhenNotLooping()
        Dim path As String = MakeWave()
        Try
            Using reader As New LoopingWaveFileReader(path)
                Dim reads As Integer = 0
                AddHandler reader.DoRead, Sub(sender, e) reads += 1
                Dim buffer(149) As Byte
                Assert.Equal(100, reader.Read(buffer, 0, 150))
                Assert.Equal(0, reader.Read(buffer, 0, 150))
                Assert.Equal(2, reads)
            End Using
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ReadOfADisposedReaderFailsInsteadOfHanging()
        Dim path As String = MakeWave()
        Try
            Dim reader As New LoopingWaveFileReader(path)
            reader.Dispose()
            Dim buffer(99) As Byte
            ' Read runs on another thread, so a hang fails the test instead of blocking the run:
            ' Wait returns False after 5 seconds rather than throwing.
            Dim read As Task(Of Integer) = Task.Run(Function() reader.Read(buffer, 0, 100))
            ' An exception thrown inside Read reaches Wait wrapped in an AggregateException.
            Assert.Throws(Of AggregateException)(Sub() read.Wait(5000))
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class

Public Class LoopingMediaFoundationReaderTests

    <Fact>
    Public Sub ReadFailsWhenTheSourceCannotBeRead()
        ' No source reader was ever made, so every read from the source throws.
        Dim reader As LoopingMediaFoundationReader = DirectCast(Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(GetType(LoopingMediaFoundationReader)), LoopingMediaFoundationReader)
        Dim buffer(15) As Byte
        ' Same pattern as the disposed wave reader: a hang fails after 5 seconds instead of
        ' blocking.
        Dim read As Task(Of Integer) = Task.Run(Function() reader.Read(buffer, 0, 16))
        Assert.Throws(Of AggregateException)(Sub() read.Wait(5000))
    End Sub

End Class

''' <summary>
''' Checks how the AIFF reader ends a read at the end of the data, with and without looping.
''' </summary>
Public Class LoopingAiffFileReaderTests

    ''' <summary>
    ''' A mono 8-bit AIFF of 100 samples, each holding its own index.
    ''' </summary>
    Private Shared Function MakeAiff() As Stream
        Dim file As New MemoryStream
        Using writer As New AiffFileWriter(file, New WaveFormat(100, 8, 1))
            writer.Write(Enumerable.Range(0, 100).Select(Function(i) CByte(i)).ToArray(), 0, 100)
        End Using
        ' The copy starts at position zero for the reader, and ToArray works even after the writer
        ' is disposed.
        Return New MemoryStream(file.ToArray())
    End Function

    <Fact>
    Public Sub LastReadKeepsItsBytesWhenNotLooping()
        Using reader As New LoopingAiffFileReader(MakeAiff())
            Dim buffer(149) As Byte
            ' Asking for 150 bytes of a 100-byte file returns 100 and leaves the last sample in
            ' place.
            Assert.Equal(100, reader.Read(buffer, 0, 150))
            Assert.Equal(99, buffer(99))
        End Using
    End Sub

    <Fact>
    Public Sub LoopingReadGivesTheLastBytesThenGoesOnFromTheStartTime()
        ' StartTime 0.5 s is sample 50 at 100 samples a second, so reading starts there.
        Using reader As New LoopingAiffFileReader(MakeAiff()) With {.EnableLooping = True, .StartTime = TimeSpan.FromSeconds(0.5)}
            Dim buffer(149) As Byte
            ' Samples 50 to 99, then samples 50 to 69.
            Assert.Equal(50, reader.Read(buffer, 0, 150))
            Assert.Equal(99, buffer(49))
            ' Unlike the wave reader, a looping read stops at the end of the file, and the wrap
            ' happens on the next call.
            Assert.Equal(20, reader.Read(buffer, 0, 20))
            Assert.Equal(50, buffer(0))
            Assert.Equal(69, buffer(19))
        End Using
    End Sub

End Class

''' <summary>
''' Checks the silence provider's format, what Read writes and what Read returns after Stop.
''' </summary>
Public Class SilenceWaveProviderTests

    <Fact>
    Public Sub GivesSilenceInTheFormatItWasMadeForUntilStopped()
        Dim stereo As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
        Dim silence As New SilenceWaveProvider(stereo)
        Assert.Same(stereo, silence.WaveFormat)
        Assert.Equal(New WaveFormat(44100, 16, 1), New SilenceWaveProvider(44100, 16).WaveFormat)
        Dim buffer As Byte() = {9, 9, 9, 9, 9, 9}
        Assert.Equal(4, silence.Read(buffer, 1, 4))
        ' Only the four requested bytes from offset 1 are zeroed; the bytes on either side keep 9.
        Assert.Equal(New Byte() {9, 0, 0, 0, 0, 9}, buffer)
        silence.Stop()
        ' After Stop, Read returns -1 instead of a byte count.
        Assert.Equal(-1, silence.Read(buffer, 0, 4))
    End Sub

End Class
