''' <summary>
''' Wraps a CommState so it can be handed to event handlers and replaced through its property.
''' </summary>
Public Class ReceivedEvent_Args

    Private m_CommState As CommState

    Public Sub New(CommState As CommState)
        m_CommState = CommState
    End Sub

    Property CommState As CommState
        Get
            Return Me.m_CommState
        End Get

        Set(value As CommState)
            Me.m_CommState = value
        End Set
    End Property

End Class
