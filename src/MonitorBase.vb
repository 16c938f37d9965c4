' Abstract base for monitors. It stores the ServerChan and miner name given at construction and
' chooses the resource set for localized text. Each subclass supplies its own Start.
Imports System.IO.Pipes
Imports System.Resources

''' <summary>
'''     Base of all Monitoring classes in mivoVan.
''' </summary>
Public MustInherit Class MonitorBase

#Region "Member Variables"

    ''' <summary>
    ''' The constructor assigns this, and subclasses read localized strings through it.
    ''' </summary>
    Protected LocRM As System.Resources.ResourceManager

    Private m_ServerChan As ServerChan
    Private m_MinerName As String


#End Region


#Region "Instance Methods"

    Public Sub New(ServerChan As ServerChan, MinerName As String, Language As String)
        m_ServerChan = ServerChan
        m_MinerName = MinerName
        ' The match on "en" ignores case, so "EN" also selects English, and any other value
        ' selects the Chinese resources.
        If (String.Compare(Language, "en", True) = 0) Then
            LocRM = My.Resources.English.ResourceManager
        Else
            LocRM = My.Resources.Chinese.ResourceManager
        End If
    End Sub


    ''' <summary>
    '''     Starts monitoring.
    ''' </summary>
    Public MustOverride Sub Start()



    Public Property ServerChan() As ServerChan
        Get
            Return m_ServerChan
        End Get
        Set(value As ServerChan)
            m_ServerChan = value
        End Set
    End Property

    Public Property MinerName() As String
        Get
            Return m_MinerName
        End Get
        Set(value As String)
            m_MinerName = value
        End Set
    End Property


#End Region


End Class
