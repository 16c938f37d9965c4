' Both upgrade hooks ignore the old version passed in and always return True.
Partial Public Module Upgrader

    Private Function PreUpgrade(ByVal oldVersion As Version) As Boolean
        Return True
    End Function

    Private Function PostUpgrade(ByVal oldVersion As Version) As Boolean
        Return True
    End Function

End Module
