' Carries the CommState for a connection event; the constructor sets it, and the CommState
' property can read or replace it later.
Imports System.Net.Sockets
Public Class ConnectedEvent_Args
    Public Sub New(CommState As CommState)
        m_CommState = CommState
    End Sub

    Private m_CommState As CommState
    Public Property CommState() As CommState
        Get
            Return Me.m_CommState
        End Get
        Set(ByVal value As CommState)
            Me.m_CommState = value
        End Set
    End Property

End Class
