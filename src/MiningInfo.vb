' Holds the mining state from one server response and builds it from raw text. Parse finds a
' brace-delimited span in the response and imports that JSON into a MiningInfo through Jayrock's
' JsonConvert. It also keeps the full response text in RawRsp. When no braces match, Parse returns
' a default instance, whose RawRsp stays "".
Imports System.IO.Pipes
Imports Jayrock.Json.Conversion
Imports Jayrock.Json
Imports System.Text.RegularExpressions

Public Class MiningInfo

#Region "Member Variables"

    Private m_LastHeight As Long

    Private m_height As Long
    Private m_generationSignature As String
    Private m_baseTarget As Long
    Private m_targetDeadline As Long
    Private m_requestProcessingTime As Integer
    Private m_RawRsp As String = ""
    ''' <summary>
    ''' Starts True, so every instance, whether parsed or default, counts as newly arrived until a
    ''' caller clears it.
    ''' </summary>
    Private m_NewArrived As Boolean = True


#End Region


#Region "Instance Methods"


    Public Property LastHeight() As Long
        Get
            Return m_LastHeight
        End Get
        Set(value As Long)
            m_LastHeight = value
        End Set
    End Property

    Public Property height() As Long
        Get
            Return m_height
        End Get
        Set(value As Long)
            m_height = value
        End Set
    End Property


    Public Property generationSignature() As String
        Get
            Return m_generationSignature
        End Get
        Set(value As String)
            m_generationSignature = value
        End Set
    End Property


    Public Property baseTarget() As Long
        Get
            Return m_baseTarget
        End Get
        Set(value As Long)
            m_baseTarget = value
        End Set
    End Property


    Public Property targetDeadline() As Long
        Get
            Return m_targetDeadline
        End Get
        Set(value As Long)
            m_targetDeadline = value
        End Set
    End Property

    Public Property requestProcessingTime() As Integer
        Get
            Return m_requestProcessingTime
        End Get
        Set(value As Integer)
            m_requestProcessingTime = value
        End Set
    End Property


    Public Property RawRsp() As String
        Get
            Return m_RawRsp
        End Get
        Set(value As String)
            m_RawRsp = value
        End Set
    End Property


    Public Property NewArrived() As Boolean
        Get
            Return m_NewArrived
        End Get
        Set(value As Boolean)
            m_NewArrived = value
        End Set
    End Property

    Public Shared Function Parse(RawRsp As String) As MiningInfo

        ' The pattern is greedy and not Singleline, so it matches from the first '{' to the last
        ' '}' on a single line; for example, 'ok {"height":5} end' yields '{"height":5}'.
        Dim cReg As New Regex("\{.+\}")
        Dim match As Match = cReg.Match(RawRsp)
        Dim cInfo As New MiningInfo
        If match.Success Then
            ' Replaces the default instance with the imported one, so only the members present in
            ' the JSON text get values from the response.
            cInfo = CType(JsonConvert.Import(GetType(MiningInfo), match.Value), MiningInfo)
            ' The whole original text is stored, including anything outside the braces, not just
            ' the JSON span.
            cInfo.RawRsp = RawRsp
        End If
        Return cInfo

    End Function


#End Region


End Class
