''' <summary>
''' One entry of LevelInfo: the level image's asset name, its time in seconds and the jumps it
''' allows. Shared by the game and the content build, which reads LevelInfo.xml into an array of
''' these.
''' </summary>
Public Class LevelData
    Public Level As String
    Public Time As Integer
    Public Jumps As Byte
End Class
