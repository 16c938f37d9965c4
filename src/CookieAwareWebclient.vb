' A WebClient whose requests all share one cookie container, so seeded cookies and those the
' server returns are sent on later calls. Every constructor chains to the parameterless one, then
' may seed cookies. GetWebRequest sets up each HTTP request.
Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Text.RegularExpressions

Public Class CookieAwareWebClient
    Inherits WebClient

    Private cc As CookieContainer = New CookieContainer
    Private lastPage As String

    'Add one Cookie for which you know the Content
    Public Sub New(ByVal Cookie As Cookie)
        Me.New()
        cc.Add(Cookie)
    End Sub

    'Extract the Cookies from the Header using a Regular Expression
    Public Sub New(ByVal Cookie As String)
        Me.New()
        Dim L As New List(Of String)
        L.Add(Cookie)
        Me.InitCookies(L)
    End Sub

    Public Sub New(ByVal Cookies As List(Of String))
        Me.New()
        Me.InitCookies(Cookies)
    End Sub

    Protected Sub InitCookies(ByVal Cookies As List(Of String))
        For Each Cookie As String In Cookies
            Dim Name As String = Nothing
            Dim Value As String = Nothing
            Dim Domain As String = Nothing
            Dim Path As String = Nothing

            ' The pattern is anchored with ^, so only the leading pair counts; "sid=abc; Path=/"
            ' gives Name "sid" and Value "abc".
            For Each FoundCookie As Match In Regex.Matches(Cookie, "^(?<NAME>[\w\.]+)=(?<VALUE>[^;,\s]*);?")
                Name = FoundCookie.Groups("NAME").Value
                Value = FoundCookie.Groups("VALUE").Value
            Next

            ' Any attributes in the string are dropped, and each cookie gets path "/" and this
            ' fixed domain.
            cc.Add(New Cookie(Name, Value, "/", "bonuscloud.io"))
        Next
    End Sub

    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim req As WebRequest = MyBase.GetWebRequest(address)

        If TypeOf req Is HttpWebRequest Then
            Dim httpreq As HttpWebRequest = DirectCast(req, HttpWebRequest)
            ' An Integer compared with Nothing is compared with 0, so a timeout of 0 keeps the
            ' default.
            If m_Timeout <> Nothing Then httpreq.Timeout = m_Timeout
            httpreq.ProtocolVersion = HttpVersion.Version11
            httpreq.CookieContainer = cc
            If lastPage IsNot Nothing Then httpreq.Referer = lastPage
        End If
        ' This runs for every request, so each Referer names the previous address, and the first
        ' request sends none.
        lastPage = address.ToString()

        Return req
    End Function

    Private m_Timeout As Integer
    Public Property Timeout() As Integer
        Get
            Return Me.m_Timeout
        End Get
        Set(ByVal value As Integer)
            Me.m_Timeout = value
        End Set
    End Property

    Public Sub New()
        ' This replaces the container made by the field initializer before any constructor seeds
        ' it.
        cc = New CookieContainer
        Me.m_Timeout = Nothing
    End Sub

End Class
