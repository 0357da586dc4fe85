' Reads an audio file through Media Foundation and, when looping is enabled, wraps back to the
' start so each Read fills the caller's whole request across the loop point. DoRead is raised
' after every Read call.
Namespace Audio
Public Class LooperStream
    Inherits NAudio.Wave.MediaFoundationReader

    Public Sub New(File As String)
        MyBase.New(File)
    End Sub

    Public Sub New(File As String, Settings As MediaFoundationReaderSettings)
        MyBase.New(File, Settings)
    End Sub

    Public Event DoRead(sender As Object, e As EventArgs)

    Private EnableLoopingProperty As Boolean = False

    Public Property EnableLooping As Boolean
        Get
            Return EnableLoopingProperty
        End Get
        Set(value As Boolean)
            EnableLoopingProperty = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps reading until count bytes are filled. When a read returns zero bytes, it stops if the
    ''' position is already 0, which prevents endless rewinding on an empty stream, or if looping is
    ''' off. Otherwise it rewinds. For example, with count 1000 and 300 bytes left, the first pass
    ''' reads 300, the next returns 0 and rewinds, and the third reads 700.
    ''' </summary>
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim TotalBytesRead As Integer = 0
        Dim CurrentBytesRead As Integer

        While TotalBytesRead < count
            CurrentBytesRead = MyBase.Read(buffer, offset + TotalBytesRead, count - TotalBytesRead)
            If CurrentBytesRead = 0 Then
                If MyBase.Position = 0 Then
                    Exit While
                End If

                If EnableLooping = False Then
                    Exit While
                End If

                MyBase.Position = 0
            End If

            TotalBytesRead += CurrentBytesRead
        End While


        ' Raised once per call, including calls that return 0 bytes.
        RaiseEvent DoRead(Me, New EventArgs())

        Return TotalBytesRead
    End Function
End Class

End Namespace
