Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks
Imports Q2Q.Audio
Imports Xunit

Public Class LoopingMediaFoundationReaderTests

    <Fact>
    Public Sub ReadEndsWhenTheSourceCannotBeRead()
        ' No source reader was ever made, so every read from the source throws.
        Dim reader As LoopingMediaFoundationReader = DirectCast(RuntimeHelpers.GetUninitializedObject(GetType(LoopingMediaFoundationReader)), LoopingMediaFoundationReader)
        Dim buffer(15) As Byte
        Dim read As Task(Of Integer) = Task.Run(Function() reader.Read(buffer, 0, 16))
        Assert.True(read.Wait(TimeSpan.FromSeconds(10)))
        Assert.Equal(0, read.Result)
    End Sub

End Class
