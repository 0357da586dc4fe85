' Adds optional looping to the NAudio MP3 reader. When looping is on, a read that runs out of data
' seeks back to StartTime and keeps filling the same buffer, so a looping reader returns the full
' count requested. Each Read raises DoRead once at the end.
Imports NAudio.Wave
Namespace Audio
Public Class LoopingMp3FileReader
    Inherits Mp3FileReader


    Public Sub New(File As String)

        MyBase.New(File)

    End Sub

    Public Sub New(inputStream As IO.Stream)

        MyBase.New(inputStream)

    End Sub

    Private EnableLoopingProperty As Boolean = False
    Public Property EnableLooping As Boolean
        Get
            Return EnableLoopingProperty
        End Get
        Set(value As Boolean)
            EnableLoopingProperty = value
        End Set
    End Property

    Private StartTimeProperty As New TimeSpan(0)
    Public Property StartTime As TimeSpan
        Get
            Return StartTimeProperty
        End Get
        Set(value As TimeSpan)
            ' Setting a new StartTime seeks there at once; reassigning the same value does not
            ' move the position.
            If StartTimeProperty <> value Then
                StartTimeProperty = value
                CurrentTime = StartTime
            End If
        End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim totalBytesread As Integer = 0

        Do While totalBytesread < count
            Try
                Dim bytesRead As Integer
                bytesRead = MyBase.Read(buffer, offset + totalBytesread, count - totalBytesread)
                ' A zero-byte read marks the end. Example: count 4096 with 1000 bytes left gives
                ' 1000, then 0, which seeks to StartTime, and the next pass fills the remaining
                ' 3096.
                If bytesRead = 0 Then
                    ' A zero-byte read at Position 0 means the stream has no data, so the loop
                    ' exits instead of seeking again.
                    If Me.Position = 0 OrElse Not EnableLooping Then
                        Exit Do
                    Else
                        Me.CurrentTime = StartTime
                    End If
                End If
                totalBytesread += bytesRead
            Catch
                Throw
            End Try
        Loop
        ' Raised even when the call returns zero bytes.
        RaiseEvent DoRead(Me, New EventArgs)
        Return totalBytesread
    End Function

    Public Event DoRead(sender As Object, e As EventArgs)

End Class
End Namespace
