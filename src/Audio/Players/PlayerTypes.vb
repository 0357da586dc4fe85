' Declares an enum of three player kinds, valued zero to two in order.
Namespace Audio.Players

    Public Enum PlayerTypes
        Wave
        Wasapi
        Asio
    End Enum

End Namespace
