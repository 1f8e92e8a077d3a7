''' <summary>
''' 凸版のNFCリーダー。PC/SC (winscard.dll) のリーダーとして WscICReader と同じ手順で読む。
''' </summary>
Public Class ToppanNfcReader
    Inherits WscICReader

End Class
