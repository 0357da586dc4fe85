' Extends the NAudio AIFF reader with optional looping: when a read reaches the end of the data
' and looping is on, the reader seeks back to StartTime so that later reads continue from there.
' StartTime also acts as an immediate seek when it changes, and every Read raises DoRead so the
' wrapper can follow playback.
Imports NAudio.Wave
Namespace Audio
Public Class LoopingAiffFileReader
    Inherits AiffFileReader
    Public Sub New(file As String)
        MyBase.New(file)
    End Sub

    Public Sub New(inputstream As IO.Stream)
        MyBase.New(inputstream)
    End Sub
    ''' <summary>
    ''' Off by default, so a new reader plays through once.
    ''' </summary>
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
            ' Only a changed value moves the playback position; assigning the current StartTime
            ' again leaves CurrentTime where it is.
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
                ' The end is found by CurrentTime reaching TotalTime, not by a zero-byte read.
                If Me.TotalTime.TotalMilliseconds - Me.CurrentTime.TotalMilliseconds <= 0 Then
                    ' Reaching the end while at Position 0 means there is nothing to loop over, so
                    ' the read stops here just as it does with looping off.
                    If Me.Position = 0 OrElse Not EnableLooping Then
                        totalBytesread += bytesRead
                        Exit Do
                    Else
                        Me.CurrentTime = StartTime
                        totalBytesread += bytesRead
                        ' AiffFileReader cannot read at an offset, so the next call goes on from
                        ' StartTime.
                        Exit Do
                    End If
                Else
                    totalBytesread += bytesRead
                End If
            Catch
                Throw
            End Try
        Loop
        ' Raised once per call, after the loop, even when no bytes were read.
        RaiseEvent DoRead(Me, New EventArgs)
        Return totalBytesread
    End Function

    Public Event DoRead(sender As Object, e As EventArgs)
End Class
End Namespace
