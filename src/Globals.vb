''' <summary>
''' State shared by the whole program: the settings read at start, the lock that every
''' FileLogger.Write is made under, and the newest block of each coin.
''' </summary>
Public Module Globals
    Public MySetting As New Config
    Public Logger As New Object
    ''' <summary>
    ''' BhdGraber replaces this with each block it reads. Nothing reads BURST blocks, so
    ''' CurrentBURST keeps its zero values.
    ''' </summary>
    Public CurrentBHD As New CurrentBlock
    Public CurrentBURST As New CurrentBlock
End Module
