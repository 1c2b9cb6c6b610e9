' Keeps the player's progress: the highest unlocked level and the best score for each of levels 1
' to 12. The constructor reads them from a file in isolated storage. SetLevel and SetScore only
' raise values in memory, and SaveData writes the whole record back. The file holds a 4-byte Int32
' level followed by twelve 8-byte Int64 scores, 100 bytes in all, written and read in the same
' order.
Imports Microsoft.Xna.Framework
Imports System.IO
Imports System.IO.IsolatedStorage

Public Class SaveGameDetails
    Public CurrentLevel As Integer
    ''' <summary>
    ''' Upper bound 11 gives 12 slots; level n uses slot n - 1.
    ''' </summary>
    Public LevelScores(11) As Long

    Public Sub New()
        CurrentLevel = 1
    End Sub
End Class

Public Class savegame

    Dim mData As SaveGameDetails
    Public Function LevelUnLocked(ByVal Level As Integer) As Boolean
        ' CurrentLevel starts at 1, so level 1 is unlocked even without a save file.
        Return Level <= mData.CurrentLevel
    End Function

    Public Function LevelScore(ByVal Level As Integer) As Long
        Return mData.LevelScores(Level - 1)
    End Function

    Public Sub New()
        LoadData()
    End Sub

    ''' <summary>
    ''' Keeps only the highest unlocked level. Nothing is stored until SaveData runs.
    ''' </summary>
    Public Sub SetLevel(ByVal Level As Integer)
        If Level > mData.CurrentLevel Then mData.CurrentLevel = Level
    End Sub

    Public Sub SetScore(ByVal Level As Integer, ByVal Score As Long)
        ' Only a higher score replaces the stored one; Level must be between 1 and 12 or the array
        ' index fails.
        If Score > mData.LevelScores(Level - 1) Then
            mData.LevelScores(Level - 1) = Score
        End If

    End Sub

    Private Sub LoadData()
        mData = Nothing
        mData = New SaveGameDetails
        Dim store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
        ' OpenOrCreate gives an empty file on first run, and an empty file leaves the defaults in
        ' place.
        Dim stream As New IsolatedStorageFileStream("gamedata.txt", FileMode.OpenOrCreate, store)

        If Not stream Is Nothing Then
            If stream.Length > 0 Then
                ' The buffer holds five bytes but only four are read, and ToInt32 uses just the
                ' first four.
                Dim datValue() As Byte = New Byte(4) {}
                stream.Read(datValue, 0, 4)
                mData.CurrentLevel = BitConverter.ToInt32(datValue, 0)

                For n As Integer = 0 To mData.LevelScores.Count - 1

                    datValue = Nothing
                    datValue = New Byte(8) {}
                    ' The count Read returns is not checked; if the file ends early, the unread
                    ' bytes of this fresh buffer stay zero and so does that score.
                    stream.Read(datValue, 0, 8)

                    mData.LevelScores(n) = BitConverter.ToInt64(datValue, 0)

                Next
            End If
            stream.Close()
            stream.Dispose()
            stream = Nothing
        End If

        store.Dispose()
        store = Nothing

    End Sub

    Public Sub SaveData()

        If mData Is Nothing Then
            Exit Sub
        End If

        Dim store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
        ' Deleting first makes the write start from an empty file.
        store.DeleteFile("gamedata.txt")
        Dim stream As New IsolatedStorageFileStream("gamedata.txt", FileMode.OpenOrCreate, store)
        If Not stream Is Nothing Then
            ' BitConverter uses the machine's byte order on both read and write, so the file is
            ' read back correctly on the same kind of machine.
            Dim datValue() As Byte = BitConverter.GetBytes(mData.CurrentLevel)
            stream.Write(datValue, 0, datValue.Length)
            For m As Integer = 0 To mData.LevelScores.Count - 1
                datValue = Nothing
                datValue = BitConverter.GetBytes(mData.LevelScores(m))
                stream.Write(datValue, 0, datValue.Length)
            Next
            datValue = Nothing
            stream.Close()
            stream.Dispose()
            stream = Nothing
        End If
        store.Dispose()
        store = Nothing
    End Sub


End Class
