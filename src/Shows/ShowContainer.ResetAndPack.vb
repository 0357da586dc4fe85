Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Shows
Partial Public Class ShowContainer : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Delegates to the current show file's cue list, so ShowFile and its CueList must be set.
    ''' </summary>
    Public Async Function Reset() As Task

        Await Me.ShowFile.CueList.Reset

    End Function

    Private Pack As System.IO.Packaging.ZipPackage

    ''' <summary>
    ''' The archive of the open show, opened for reading on first use and kept open until
    ''' ClosePack.
    ''' </summary>
    Public Function GetPack() As System.IO.Packaging.ZipPackage
        If Pack Is Nothing Then
            Pack = CType(System.IO.Packaging.Package.Open(ShowFile.Path & "\" & ShowFile.Name, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), System.IO.Packaging.ZipPackage)
        End If
        Return Pack
    End Function

    ''' <summary>
    ''' Closes the open archive, so that it can be written or another show's opened.
    ''' </summary>
    Public Sub ClosePack()
        If Pack IsNot Nothing Then
            Pack.Close()
            Pack = Nothing
        End If
    End Sub

End Class
End Namespace
