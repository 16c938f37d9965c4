Imports System
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Holds the state of one miner and pool socket pair and the text gathered on each side.
''' </summary>
Public Class CommState
    ''' <summary>
    ''' Retry starts at 0 and Reset sets it back to 0; nothing in this class raises it, so any count
    ''' comes from callers.
    ''' </summary>
    Private m_Retry As Integer
    Public Property Retry() As Integer
        Get
            Return Me.m_Retry
        End Get
        Set(ByVal value As Integer)
            Me.m_Retry = value
        End Set
    End Property

    ''' <summary>
    ''' Miner and Pool are Nothing until a caller assigns them and again after Reset, so any code
    ''' reading them must handle Nothing.
    ''' </summary>
    Private m_Miner As Socket = Nothing
    Public Property Miner() As Socket
        Get
            Return Me.m_Miner
        End Get
        Set(ByVal value As Socket)
            Me.m_Miner = value
        End Set
    End Property

    ''' <summary>
    ''' MinerText and PoolText start with the same literal that Reset writes back, so after Reset
    ''' each holds exactly its constructed value.
    ''' </summary>
    Private m_MinerText As String = "mivoVan"
    Public Property MinerText() As String
        Get
            Return Me.m_MinerText
        End Get
        Set(ByVal value As String)
            Me.m_MinerText = value
        End Set
    End Property

    Private m_Pool As Socket = Nothing
    Public Property Pool() As Socket
        Get
            Return Me.m_Pool
        End Get
        Set(ByVal value As Socket)
            Me.m_Pool = value
        End Set
    End Property

    Private m_PoolText As String = "mivoVan"
    Public Property PoolText() As String
        Get
            Return Me.m_PoolText
        End Get
        Set(ByVal value As String)
            Me.m_PoolText = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the live builder, so appending through ReqData changes this instance's
    ''' text directly.
    ''' </summary>
    Private m_ReqData As New StringBuilder()
    Public Property ReqData() As StringBuilder
        Get
            Return Me.m_ReqData
        End Get
        Set(ByVal value As StringBuilder)
            Me.m_ReqData = value
        End Set
    End Property

    ''' <summary>
    ''' Reset clears ReqData1 to an empty string, but RspData1 is not touched by Reset, so response
    ''' text survives it.
    ''' </summary>
    Private m_ReqData1 As String = ""
    Public Property ReqData1() As String
        Get
            Return Me.m_ReqData1
        End Get
        Set(ByVal value As String)
            Me.m_ReqData1 = value
        End Set
    End Property

    Private m_RspData As New StringBuilder()
    Public Property RspData() As StringBuilder
        Get
            Return Me.m_RspData
        End Get
        Set(ByVal value As StringBuilder)
            Me.m_RspData = value
        End Set
    End Property

    Private m_RspData1 As String = ""
    Public Property RspData1() As String
        Get
            Return Me.m_RspData1
        End Get
        Set(ByVal value As String)
            Me.m_RspData1 = value
        End Set
    End Property

    ''' <summary>
    ''' BaseTarget, TargetDL and Height are 64-bit and start at 0; Reset zeroes the first two but
    ''' keeps Height.
    ''' </summary>
    Private m_BaseTarget As Int64 = 0
    Public Property BaseTarget() As Int64
        Get
            Return Me.m_BaseTarget
        End Get
        Set(ByVal value As Int64)
            Me.m_BaseTarget = value
        End Set
    End Property

    Private m_TargetDL As Int64 = 0
    Public Property TargetDL() As Int64
        Get
            Return Me.m_TargetDL
        End Get
        Set(ByVal value As Int64)
            Me.m_TargetDL = value
        End Set
    End Property

    Private m_Height As Int64 = 0
    Public Property Height() As Int64
        Get
            Return Me.m_Height
        End Get
        Set(ByVal value As Int64)
            Me.m_Height = value
        End Set
    End Property

    ''' <summary>
    ''' BufferSize is only a number; it matches Buffer.Length while both keep their initial values,
    ''' or when a caller sets them together.
    ''' </summary>
    Private m_BufferSize As Integer = 1024
    Public Property BufferSize() As Integer
        Get
            Return Me.m_BufferSize
        End Get
        Set(ByVal value As Integer)
            Me.m_BufferSize = value
        End Set
    End Property

    ''' <summary>
    ''' Sized once from the initial BufferSize of 1024, giving indexes 0 to 1023. Setting BufferSize
    ''' later does not resize this array.
    ''' </summary>
    Private m_Buffer(Me.m_BufferSize - 1) As Byte
    ''' <summary>
    ''' The getter returns the same array instance each time, so bytes a caller writes into it land
    ''' in this object's storage; the setter swaps the whole array.
    ''' </summary>
    Public Property Buffer() As Byte()
        Get
            Return Me.m_Buffer
        End Get
        Set(ByVal value As Byte())
            Me.m_Buffer = value
        End Set
    End Property

    ''' <summary>
    ''' Drops the socket references without closing them. Height, RspData1, BufferSize and Buffer
    ''' keep their current values.
    ''' </summary>
    Public Sub Reset()
        ' Callers that want the connections released must close both sockets before calling Reset,
        ' since afterwards this object no longer refers to them.
        Me.m_Miner = Nothing
        Me.m_Pool = Nothing
        Me.m_MinerText = "mivoVan"
        Me.m_PoolText = "mivoVan"
        ' Fresh builders are assigned instead of clearing the old ones, so a builder a caller
        ' fetched earlier keeps its text and is no longer attached to this instance.
        Me.m_ReqData = New StringBuilder()
        Me.m_ReqData1 = ""
        Me.m_RspData = New StringBuilder()
        Me.m_Retry = 0
        Me.m_BaseTarget = 0
        Me.m_TargetDL = 0

    End Sub
End Class
