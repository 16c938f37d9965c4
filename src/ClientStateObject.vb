' Holds the state for one relayed exchange: the miner-side socket, the pool-side socket, a text
' payload and a base-target number. The constructor fills all four fields, and read-write
' properties expose each one without checks or copying.
Imports System.Net.Sockets

Public Class ClientStateObject

    Private m_Pool As Socket
    Private m_Miner As Socket
    Private m_Data As String
    Private m_baseTarget As Long


    ''' <summary>
    ''' The miner socket comes first and the pool socket second, the reverse of the field order, so
    ''' callers must pass them in this order.
    ''' </summary>
    Public Sub New(ByVal Miner As Socket,
                   ByVal Pool As Socket,
                   ByVal Data As String,
                   ByVal baseTarget As Long)
        Me.m_Pool = Pool
        Me.m_Miner = Miner
        Me.m_Data = Data
        Me.m_baseTarget = baseTarget
    End Sub

    Public Property Pool() As Socket
        Get
            Return m_Pool
        End Get
        Set(ByVal Value As Socket)
            m_Pool = Value
        End Set
    End Property

    Public Property Miner() As Socket
        Get
            Return m_Miner
        End Get
        Set(ByVal Value As Socket)
            m_Miner = Value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return m_Data
        End Get
        Set(ByVal Value As String)
            m_Data = Value
        End Set
    End Property

    Public Property baseTarget() As Long
        Get
            Return m_baseTarget
        End Get
        Set(ByVal Value As Long)
            m_baseTarget = Value
        End Set
    End Property

End Class
