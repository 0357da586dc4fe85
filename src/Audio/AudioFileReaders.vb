' Declares an enum of four audio file reader kinds, valued zero to three in order.
Namespace Audio

    Public Enum AudioFileReaders
        Aiff
        MediaFoundation
        Mp3
        Wave
    End Enum

End Namespace
