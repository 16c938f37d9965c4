''' <summary>
''' Holds a snapshot of tracked miners as MonitorMessage entries and totals them: the dictionary
''' constructor copies the values into its own list, and both count methods walk that list while
''' holding a lock on it.
''' </summary>
Public Class MinerChangedEvent_Args

#Region "Member Variables"

    Private m_Miners As List(Of MonitorMessage)

#End Region


#Region "Instance Methods"


    Public Sub New()
        m_Miners = New List(Of MonitorMessage)
    End Sub

    ''' <summary>
    ''' Copies only the dictionary's values into the new list, so later adds or removes on the
    ''' dictionary do not reach this list.
    ''' </summary>
    Public Sub New(Miners As Dictionary(Of String, MonitorMessage))
        Me.New()
        For Each Miner As MonitorMessage In Miners.Values
            m_Miners.Add(Miner)
        Next
    End Sub
    ''' <summary>
    '''     The list of the currently tracked Miners .
    ''' </summary>
    Public Property Miners() As List(Of MonitorMessage)
        Get
            Return m_Miners
        End Get
        Set(value As List(Of MonitorMessage))
            m_Miners = value
        End Set
    End Property


    ''' <summary>
    ''' Counts only the entries whose Online flag is True, and returns 0 for an empty list.
    ''' </summary>
    Public Function OnlineCount() As Integer
        OnlineCount = 0
        SyncLock Miners
            For Each Miner As MonitorMessage In Miners
                If (Miner.Online = True) Then
                    OnlineCount += 1
                End If
            Next
        End SyncLock

    End Function

    ''' <summary>
    ''' Adds up the Capacity of each online miner in a Long; for example, two online miners of 100
    ''' and 250 give 350.
    ''' </summary>
    Public Function OnlineCapacity() As Long
        OnlineCapacity = 0
        SyncLock Miners
            For Each Miner As MonitorMessage In Miners
                If (Miner.Online = True) Then
                    OnlineCapacity += Miner.Capacity
                End If
            Next
        End SyncLock

    End Function

#End Region

End Class
