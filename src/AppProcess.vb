''' <summary>
''' Pairs a Process object with a path string; the constructor sets both, and the read-write
''' properties can replace either one later without any validation or any action on the process.
''' </summary>
Public Class AppProcess

    Private m_Proc As Process
    Private m_AppPath As String

    Public Sub New(ByVal AppProc As Process, ByVal AppPath As String)
        m_Proc = AppProc
        m_AppPath = AppPath
    End Sub

    Public Property Proc() As Process
        Get

            Return m_Proc
        End Get
        Set(ByVal value As Process)

            m_Proc = value
        End Set
    End Property

    Public Property AppPath() As String
        Get
            Return m_AppPath
        End Get
        Set(ByVal value As String)

            m_AppPath = value
        End Set
    End Property
End Class
