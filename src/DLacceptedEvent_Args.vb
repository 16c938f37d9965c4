''' <summary>
''' Carries the outcome of a nonce submission to event handlers. The Raw constructor parses a JSON
''' reply: when "result" is "success" it sets Success, Deadline and, if present, Height; otherwise
''' Comment comes from "errorDescription" or, failing that, from "result". Nonce and PoolType are
''' never read from the reply and are left for the caller to set through the properties. The empty
''' constructor leaves every field at its default, with Comment empty.
''' </summary>
Public Class DLacceptedEvent_Args

    Private m_Success As Boolean
    Private m_Nonce As String
    Private m_Deadline As Long
    Private m_Height As Long
    Private m_PoolType As POOL_TYPE
    Private m_Comment As String = ""

    Public Sub New()
    End Sub

    Public Sub New(Raw As String)
        Dim Obj As Jayrock.Json.JsonObject = Jayrock.Json.Conversion.JsonConvert.Import(Raw)

        If Obj("result") IsNot Nothing AndAlso Obj("result").ToString = "success" Then
            m_Success = True
            ' A successful reply must carry "deadline", because ToString is called on it directly;
            ' its text is converted to Long implicitly, so non-numeric text throws.
            m_Deadline = Obj("deadline").ToString
            If Obj("height") IsNot Nothing Then
                m_Height = Obj("height").ToString
            End If
        Else
            m_Success = False
            If Obj("errorDescription") IsNot Nothing Then
                m_Comment = Obj("errorDescription").ToString
            Else
                m_Comment = Obj("result").ToString
            End If
        End If

    End Sub


    Property Success As Boolean
        Get
            Return Me.m_Success
        End Get

        Set(value As Boolean)
            Me.m_Success = value
        End Set
    End Property

    Property Nonce As String
        Get
            Return Me.m_Nonce
        End Get

        Set(value As String)
            Me.m_Nonce = value
        End Set
    End Property

    Property Deadline As Long
        Get
            Return Me.m_Deadline
        End Get

        Set(value As Long)
            Me.m_Deadline = value
        End Set
    End Property

    Property Height As Long
        Get
            Return Me.m_Height
        End Get

        Set(value As Long)
            Me.m_Height = value
        End Set
    End Property

    Property PoolType As POOL_TYPE
        Get
            Return Me.m_PoolType
        End Get

        Set(value As POOL_TYPE)
            Me.m_PoolType = value
        End Set
    End Property

    Property Comment As String
        Get
            Return Me.m_Comment
        End Get

        Set(value As String)
            Me.m_Comment = value
        End Set
    End Property
End Class
