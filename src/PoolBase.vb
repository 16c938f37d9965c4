Imports System.Text.RegularExpressions

''' <summary>
''' Holds a pool's server and port for derived pool classes, which can be built either from the two
''' parts or from a URL string.
''' </summary>
Public MustInherit Class PoolBase
    Private m_Server As String
    Private m_Port As Integer

    Public Sub New(Server As String, Port As Integer)
        m_Server = Server
        m_Port = Port
    End Sub

    Public Sub New(PoolUrl As String)
        Dim Regex As New Regex("(http://)?(?<SERVER>.+?):(?<PORT>\d+)", RegexOptions.IgnoreCase)
        Dim Match As Match = Regex.Match(PoolUrl)

        If Match.Success Then
            m_Server = Match.Groups("SERVER").ToString
            m_Port = Match.Groups("PORT").ToString
        Else
            Regex = New Regex("(http://)?(?<SERVER>.+)", RegexOptions.IgnoreCase)
            Match = Regex.Match(PoolUrl)
            If Match.Success Then
                m_Server = Match.Groups("SERVER").ToString
                m_Port = 80
            End If
        End If
    End Sub
    Property Server As String
        Get
            Return m_Server
        End Get

        Set(value As String)
            m_Server = value
        End Set
    End Property

    Property Port As Integer
        Get
            Return m_Port
        End Get

        Set(value As Integer)
            m_Port = value
        End Set
    End Property
End Class

''' <summary>
''' The dialect a pool speaks: the three BHD kinds that BhdPool tells from its URL, and BURST.
''' </summary>
Public Enum POOL_TYPE
    BHD_HPOOL
    BHD_HDPOOL
    BHD_HDPROXY
    BURST_POOL
End Enum
