''' <summary>
''' Holds the application's settings tree, with Config as the root. Config carries one Network, one
''' BHD and one BURST section, and each section is created by its property initializer, so a new
''' Config never lacks a section. Each class only stores values with defaults, and nothing here
''' checks ports, URLs or keys.
''' </summary>
Public Class Network
    ''' <summary>
    ''' Defaults to 13000, which differs from the BHD default of 11000 and the BURST default of
    ''' 12000.
    ''' </summary>
    Private m_ListenPort As Integer = 13000
    Private m_GroupName As String = "矿机1组"
    Private m_NicName As String = ""

    Public Property ListenPort As Integer
        Get
            Return m_ListenPort
        End Get
        Set(value As Integer)
            m_ListenPort = value
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return m_GroupName
        End Get
        Set(value As String)
            m_GroupName = value
        End Set
    End Property

    Public Property NicName As String
        Get
            Return m_NicName
        End Get
        Set(value As String)
            m_NicName = value
        End Set
    End Property
End Class

Public Class BHD
    Private m_BhdListenPort As Integer = 11000
    Private m_BhdUrl As String = ""
    Private m_BhdAccountKey As String = ""

    Public Property BhdListenPort As Integer
        Get
            Return m_BhdListenPort
        End Get
        Set(value As Integer)
            m_BhdListenPort = value
        End Set
    End Property

    Public Property BhdUrl As String
        Get
            Return m_BhdUrl
        End Get
        Set(value As String)
            m_BhdUrl = value
        End Set
    End Property

    Public Property BhdAccountKey As String
        Get
            Return m_BhdAccountKey
        End Get
        Set(value As String)
            m_BhdAccountKey = value
        End Set
    End Property
End Class

Public Class BURST
    Private m_BurstListenPort As Integer = 12000
    Private m_BurstAccountKey As String = ""
    Private m_BurstUrl As String = ""

    Public Property BurstListenPort As Integer
        Get
            Return m_BurstListenPort
        End Get
        Set(value As Integer)
            m_BurstListenPort = value
        End Set
    End Property

    Public Property BurstUrl As String
        Get
            Return m_BurstUrl
        End Get
        Set(value As String)
            m_BurstUrl = value
        End Set
    End Property

    Public Property BurstAccountKey As String
        Get
            Return m_BurstAccountKey
        End Get
        Set(value As String)
            m_BurstAccountKey = value
        End Set
    End Property
End Class

''' <summary>
''' The root of mivoVan.json. Capacity is in GB; ScanWarn and HeartBeatWarn are in seconds.
''' Language "en" selects English, any other value Chinese.
''' </summary>
Public Class Config
    Public Property MinerName As String = ""
    Public Property Capacity As Long = 0
    Public Property Verbose As Boolean = False
    ''' <summary>
    ''' The default of 600 seconds is ten minutes, and HeartBeatWarn's 300 is five.
    ''' </summary>
    Public Property ScanWarn As Integer = 600
    Public Property HeartBeatWarn As Integer = 300
    Public Property SCKEY As String = ""
    Public Property Language As String = "zh-CN"
    Public Property Network As New Network
    Public Property BHD As New BHD
    Public Property BURST As New BURST
End Class
