' Wraps one of the looping readers behind a single WaveStream and ISampleProvider that delivers
' 32-bit float samples through NAudio's SampleChannel. BuildReader picks the reader from the file
' extension. When the show is stored as a package, BuildReader loads the audio from the zip part
' into memory, or into a temp file for formats opened through Media Foundation. Length and
' Position are translated between the source byte layout and the float layout, while
' EnableLooping, StartTime and DoRead are forwarded to or from the inner reader. A lock keeps
' reads and repositioning from overlapping.
Imports System.ComponentModel
Imports NAudio.Wave
Imports System.IO

Namespace Audio
Public Class LoopingAudioFileReader
    Inherits WaveStream
    Implements ISampleProvider

    ''' <summary>
    ''' Either a path on disk or a name that BuildReader resolves to a part of the show package.
    ''' </summary>
    Private fileName As String
    Private readerStream As WaveStream ' the waveStream which we will use to get samples
    Private sampleChannel As NAudio.Wave.SampleProviders.SampleChannel ' raw samples from the source
    ''' <summary>
    ''' Output bytes per frame: 4 bytes per float sample times the SampleChannel's channel count.
    ''' </summary>
    Private destBytesPerSample As Integer
    ''' <summary>
    ''' Input bytes per frame across all channels, from the inner reader's bit depth.
    ''' </summary>
    Private sourceBytesPerSample As Integer
    ''' <summary>
    ''' Computed once in BuildReader from the inner reader's length, already converted to float
    ''' bytes.
    ''' </summary>
    Private m_length As Long
    ''' <summary>
    ''' Held by the Position setter and the float Read so that a seek cannot move the inner reader
    ''' while SampleChannel is pulling data from it.
    ''' </summary>
    Private ReadOnly lockObject As New Object()


#Region " Ducking "

#End Region

#Region " Looping "

    Public Event DoRead(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Re-raises the inner reader's DoRead with the inner reader as sender, not this wrapper.
    ''' </summary>
    Private Sub PropagateDoRead(sender As Object, e As EventArgs)

        RaiseEvent DoRead(sender, e)

    End Sub


    ''' <summary>
    ''' Matches the exact runtime type of readerStream, so a reader wrapped in a conversion stream,
    ''' or no reader at all, reads as False and ignores assignments.
    ''' </summary>
    Public Property EnableLooping As Boolean
        Get

            If Not readerStream Is Nothing Then
                If readerStream.GetType Is GetType(LoopingWaveFileReader) Then
                    Return DirectCast(readerStream, LoopingWaveFileReader).EnableLooping
                ElseIf readerStream.GetType Is GetType(LoopingAiffFileReader) Then
                    Return DirectCast(readerStream, LoopingAiffFileReader).EnableLooping
                ElseIf readerStream.GetType Is GetType(LoopingMp3FileReader) Then
                    Return DirectCast(readerStream, LoopingMp3FileReader).EnableLooping
                ElseIf readerStream.GetType Is GetType(LoopingMediaFoundationReader) Then
                    Return DirectCast(readerStream, LoopingMediaFoundationReader).EnableLooping
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If Not readerStream Is Nothing Then
                If readerStream.GetType Is GetType(LoopingWaveFileReader) Then
                    DirectCast(readerStream, LoopingWaveFileReader).EnableLooping = value
                ElseIf readerStream.GetType Is GetType(LoopingAiffFileReader) Then
                    DirectCast(readerStream, LoopingAiffFileReader).EnableLooping = value
                ElseIf readerStream.GetType Is GetType(LoopingMp3FileReader) Then
                    DirectCast(readerStream, LoopingMp3FileReader).EnableLooping = value
                ElseIf readerStream.GetType Is GetType(LoopingMediaFoundationReader) Then
                    DirectCast(readerStream, LoopingMediaFoundationReader).EnableLooping = value

                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Same dispatch as EnableLooping: without a recognised inner reader the getter returns zero
    ''' and the setter does nothing. Setting a different value on the inner reader seeks it to that
    ''' time.
    ''' </summary>
    Public Property StartTime As TimeSpan
        Get

            If Not readerStream Is Nothing Then
                If readerStream.GetType Is GetType(LoopingWaveFileReader) Then
                    Return DirectCast(readerStream, LoopingWaveFileReader).StartTime
                ElseIf readerStream.GetType Is GetType(LoopingAiffFileReader) Then
                    Return DirectCast(readerStream, LoopingAiffFileReader).StartTime
                ElseIf readerStream.GetType Is GetType(LoopingMp3FileReader) Then
                    Return DirectCast(readerStream, LoopingMp3FileReader).StartTime
                ElseIf readerStream.GetType Is GetType(LoopingMediaFoundationReader) Then
                    Return DirectCast(readerStream, LoopingMediaFoundationReader).StartTime
                Else
                    Return New TimeSpan(0)
                End If
            Else
                Return New TimeSpan(0)
            End If
        End Get
        Set(value As TimeSpan)
            If Not readerStream Is Nothing Then
                If readerStream.GetType Is GetType(LoopingWaveFileReader) Then
                    DirectCast(readerStream, LoopingWaveFileReader).StartTime = value
                ElseIf readerStream.GetType Is GetType(LoopingAiffFileReader) Then
                    DirectCast(readerStream, LoopingAiffFileReader).StartTime = value
                ElseIf readerStream.GetType Is GetType(LoopingMp3FileReader) Then
                    DirectCast(readerStream, LoopingMp3FileReader).StartTime = value
                ElseIf readerStream.GetType Is GetType(LoopingMediaFoundationReader) Then
                    DirectCast(readerStream, LoopingMediaFoundationReader).StartTime = value

                End If

            End If
        End Set
    End Property

#End Region


    ''' <summary>
    ''' The reader is built immediately, so the file or package part must be available when the
    ''' object is constructed.
    ''' </summary>
    Public Sub New(ByVal fileName As String)

        Me.fileName = fileName
        BuildReader()
    End Sub

    ''' <summary>
    ''' Defaults to Wave. BuildReader sets it from the name before the stream overload of
    ''' CreateReaderStream reads it, and Dispose uses it to pick the cast for removing the handler.
    ''' </summary>
    Dim ReaderType As AudioFileReaders = AudioFileReaders.Wave

    ''' <summary>
    ''' Every branch ends in one of the CreateReaderStream overloads, and the frame sizes and length
    ''' at the end are computed from whatever reader that call produced.
    ''' </summary>
    Public Sub BuildReader()

        ' We will attempt to get the audio from the show archive
        If My.Application.Show.ShowFile.IsPackage Then

            ' These extension tests are case-sensitive, unlike the .wav and .mp3 tests in
            ' CreateReaderStream(String).
            If fileName.EndsWith(".wav") Then
                ReaderType = AudioFileReaders.Wave
            ElseIf fileName.EndsWith(".aif") OrElse fileName.EndsWith(".aiff") Then
                ReaderType = AudioFileReaders.Aiff
            ElseIf fileName.EndsWith(".mp3") Then
                ReaderType = AudioFileReaders.Mp3
            Else
                ReaderType = AudioFileReaders.MediaFoundation
            End If

            ' In the wav, AIFF and MP3 branch the reader keeps reading from this stream for its
            ' lifetime, so it is not wrapped in a Using.
            Dim Stream As New IO.MemoryStream 'Create a memory stream
            Dim package As System.IO.Packaging.ZipPackage = My.Application.Show.GetPack ' Get the zip package
            Dim zipPath As Uri = Shows.Archiving.GetAudioUri(fileName) ' get the path to the audio file
            ' When the part is missing from the package, the name is opened as a file path
            ' instead.
            If package.PartExists(zipPath) Then
                ' Check and see if our audio file exists in the zip package, if it does, lets get it copied into
                ' a memory stream for NAudio or a temp file if the filetype is not supported by NAudio.
                Dim audioPart As System.IO.Packaging.ZipPackagePart = DirectCast(package.GetPart(Shows.Archiving.GetAudioUri(fileName)), System.IO.Packaging.ZipPackagePart)
                If audioPart IsNot Nothing Then
                    If ReaderType = AudioFileReaders.Aiff OrElse ReaderType = AudioFileReaders.Wave OrElse ReaderType = AudioFileReaders.Mp3 Then
                        Using partStream As IO.Stream = audioPart.GetStream
                            partStream.CopyTo(Stream)
                        End Using
                        Stream.Flush()
                        ' Rewinding is required because CopyTo leaves the position at the end, and
                        ' the reader parses the header from the current position.
                        Stream.Position = 0
                        CreateReaderStream(Stream)

                    Else
                        Stream.Position = 0

                        'For other filetypes Naudio doesn't support
                        Using partStream As IO.Stream = audioPart.GetStream
                            partStream.CopyTo(Stream)
                        End Using


                        ' Any error creating the folder or file is swallowed, and the reader is
                        ' still opened from the temp path below, so such a failure surfaces there
                        ' instead.
                        Try
                            If Not FileIO.FileSystem.DirectoryExists(My.Application.Show.ShowFile.Path & "\q2qAudio.Temp") Then
                                FileIO.FileSystem.CreateDirectory(My.Application.Show.ShowFile.Path & "\q2qAudio.Temp")
                            End If
                            ' The temp file takes the audio file's own name, inside a folder
                            ' beside the show file.
                            Using tempFile As New FileStream(My.Application.Show.ShowFile.Path & "\q2qAudio.Temp\" & FileIO.FileSystem.GetName(fileName), FileMode.Create)
                                ' WriteTo copies the whole memory buffer regardless of its
                                ' Position.
                                Stream.WriteTo(tempFile)
                            End Using
                        Catch
                        End Try

                        ' Goes through the path overload, which chooses the reader again from the
                        ' temp file's extension.
                        CreateReaderStream(My.Application.Show.ShowFile.Path & "\q2qAudio.Temp\" & FileIO.FileSystem.GetName(fileName))
                    End If

                Else
                    CreateReaderStream(fileName)
                End If
            Else
                ' Theres no zip path, try it with filename only
                CreateReaderStream(fileName)
            End If
        Else
            CreateReaderStream(fileName)
        End If


        ' Example: 16-bit stereo gives 16 / 8 * 2 = 4 source bytes per frame; float output over
        ' two channels gives destBytesPerSample = 4 * 2 = 8.
        sourceBytesPerSample = CInt(readerStream.WaveFormat.BitsPerSample / 8 * readerStream.WaveFormat.Channels)
        ' The False argument keeps the source channel count instead of forcing stereo output.
        sampleChannel = New NAudio.Wave.SampleProviders.SampleChannel(readerStream, False)
        destBytesPerSample = 4 * sampleChannel.WaveFormat.Channels
        ' Length in output bytes: a 400,000-byte 16-bit stereo source is 100,000 frames, so Length
        ' becomes 800,000.
        Me.m_length = SourceToDest(readerStream.Length)

    End Sub

    Private Sub CreateReaderStream(ByVal fileName As String)

        ' Only the .wav and .mp3 tests ignore case; an upper-case .AIFF name falls through to
        ' Media Foundation.
        If fileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase) Then
            ReaderType = AudioFileReaders.Wave
            readerStream = New LoopingWaveFileReader(fileName)
            ' The handler is attached before any conversion wrapping, so DoRead still propagates
            ' from the original reader.
            AddHandler DirectCast(readerStream, LoopingWaveFileReader).DoRead, AddressOf PropagateDoRead

            ' Compressed wave formats are decoded to PCM, and BlockAlignReductionStream allows
            ' reads and seeks that are not whole blocks. After this, readerStream is no longer a
            ' LoopingWaveFileReader, so the looping properties fall to their defaults.
            If readerStream.WaveFormat.Encoding <> WaveFormatEncoding.Pcm AndAlso readerStream.WaveFormat.Encoding <> WaveFormatEncoding.IeeeFloat Then

                readerStream = WaveFormatConversionStream.CreatePcmStream(readerStream)
                readerStream = New BlockAlignReductionStream(readerStream)
            End If
        ElseIf fileName.EndsWith(".mp3", StringComparison.OrdinalIgnoreCase) Then
            ReaderType = AudioFileReaders.Mp3
            readerStream = New LoopingMp3FileReader(fileName)
            AddHandler DirectCast(readerStream, LoopingMp3FileReader).DoRead, AddressOf PropagateDoRead
        ElseIf fileName.EndsWith(".aiff") OrElse fileName.EndsWith(".aif") Then
            ReaderType = AudioFileReaders.Aiff
            readerStream = New LoopingAiffFileReader(fileName)
            AddHandler DirectCast(readerStream, LoopingAiffFileReader).DoRead, AddressOf PropagateDoRead
        Else
            ReaderType = AudioFileReaders.MediaFoundation
            ' fall back to media foundation reader, see if that can play it
            readerStream = New LoopingMediaFoundationReader(fileName)
            AddHandler DirectCast(readerStream, LoopingMediaFoundationReader).DoRead, AddressOf PropagateDoRead
        End If
    End Sub

    Private Sub CreateReaderStream(ByVal fileStream As Stream)
        ' Relies on BuildReader having set ReaderType first, because a stream carries no extension
        ' to choose from.
        If ReaderType = AudioFileReaders.Wave Then
            readerStream = New LoopingWaveFileReader(fileStream)
            AddHandler DirectCast(readerStream, LoopingWaveFileReader).DoRead, AddressOf PropagateDoRead
            If readerStream.WaveFormat.Encoding <> WaveFormatEncoding.Pcm AndAlso readerStream.WaveFormat.Encoding <> WaveFormatEncoding.IeeeFloat Then
                readerStream = WaveFormatConversionStream.CreatePcmStream(readerStream)
                readerStream = New BlockAlignReductionStream(readerStream)
            End If
        ElseIf ReaderType = AudioFileReaders.Mp3 Then
            readerStream = New LoopingMp3FileReader(fileStream)
            AddHandler DirectCast(readerStream, LoopingMp3FileReader).DoRead, AddressOf PropagateDoRead
        ElseIf ReaderType = AudioFileReaders.Aiff Then
            readerStream = New LoopingAiffFileReader(fileStream)
            AddHandler DirectCast(readerStream, LoopingAiffFileReader).DoRead, AddressOf PropagateDoRead
        Else
            ReaderType = AudioFileReaders.MediaFoundation
            ' fall back to media foundation reader, see if that can play it
            readerStream = New LoopingMediaFoundationReader(Nothing, fileStream)
            AddHandler DirectCast(readerStream, LoopingMediaFoundationReader).DoRead, AddressOf PropagateDoRead
        End If


    End Sub

    ''' <summary>
    ''' Reports the SampleChannel's float format, not the source format, so it needs BuildReader to
    ''' have run.
    ''' </summary>
    Public Overrides ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat Implements ISampleProvider.WaveFormat

        Get
            Return sampleChannel.WaveFormat
        End Get

    End Property

    Public Overrides ReadOnly Property Length As Long

        Get
            Return Me.m_length
        End Get

    End Property

    Public Overrides Property Position As Long

        Get
            ' Converted from the inner reader's byte position; a partial source frame is dropped
            ' by the integer division.
            Return SourceToDest(readerStream.Position)

        End Get

        Set(ByVal value As Long)

            SyncLock lockObject

                ' DestToSource rounds down, so the value passed on is a whole number of source
                ' frames.
                Me.readerStream.Position = DestToSource(value)

            End SyncLock

        End Set

    End Property

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        ' WaveBuffer overlays the byte array as floats. Offset and count are therefore turned into
        ' float counts, and the result is turned back into bytes. Both are expected to be
        ' multiples of 4, since CInt rounds a fractional quotient.
        Dim waveBuffer As New WaveBuffer(buffer)
        Return Me.Read(waveBuffer.FloatBuffer, CInt(offset / 4), CInt(count / 4)) * 4
    End Function

    Public Overloads Function Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read

        SyncLock lockObject

            ' SampleChannel pulls from readerStream, so the inner reader's Read, its looping and
            ' its DoRead all run inside this lock.
            Return sampleChannel.Read(buffer, offset, count)

        End SyncLock

    End Function

    ''' <summary>
    ''' Scales the samples SampleChannel returns; readerStream itself is untouched.
    ''' </summary>
    Public Property Volume As Single

        Get

            Return Me.sampleChannel.Volume

        End Get

        Set(ByVal value As Single)

            Me.sampleChannel.Volume = value

        End Set

    End Property

    Private Function SourceToDest(ByVal sourceBytes As Long) As Long

        ' Integer division discards a trailing partial frame before scaling.
        Return Me.destBytesPerSample * (sourceBytes \ Me.sourceBytesPerSample)

    End Function

    Private Function DestToSource(ByVal destBytes As Long) As Long

        ' Example: 800,003 output bytes is 100,000 whole frames of 8 bytes, giving 400,000 source
        ' bytes at 4 bytes per frame.
        Return Me.sourceBytesPerSample * (destBytes \ Me.destBytesPerSample)

    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then

            If readerStream IsNot Nothing Then

                Try
                    ' The cast follows ReaderType. For a wave reader wrapped in conversion streams
                    ' the cast fails, and the empty Catch lets disposal carry on.
                    If ReaderType = AudioFileReaders.Wave Then
                        RemoveHandler DirectCast(readerStream, LoopingWaveFileReader).DoRead, AddressOf PropagateDoRead
                    ElseIf ReaderType = AudioFileReaders.Mp3 Then
                        RemoveHandler DirectCast(readerStream, LoopingMp3FileReader).DoRead, AddressOf PropagateDoRead
                    ElseIf ReaderType = AudioFileReaders.Aiff Then
                        RemoveHandler DirectCast(readerStream, LoopingAiffFileReader).DoRead, AddressOf PropagateDoRead
                    ElseIf ReaderType = AudioFileReaders.MediaFoundation Then
                        RemoveHandler DirectCast(readerStream, LoopingMediaFoundationReader).DoRead, AddressOf PropagateDoRead

                    End If

                Catch
                End Try

                Try
                    readerStream.Dispose()
                    ' Set to Nothing so a second Dispose skips this block.
                    readerStream = Nothing
                Catch
                End Try

            End If

        End If

        MyBase.Dispose(disposing)

    End Sub
End Class
End Namespace
