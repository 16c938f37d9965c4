''' <summary>
''' Reports a problem found among plot files. One PlotInfo means that plot is unfinished, and two
''' mean their nonce ranges overlap. ToString builds the message from the paths followed by the
''' matching Chinese notice. PlotInfo stores a plot file's path, key, first nonce and nonce count,
''' and IPlotInfoComparer orders such records by StartNonce.
''' </summary>
Public Class NonceException
    Inherits Exception
    Private m_PlotInfo1 As PlotInfo
    Private m_PlotInfo2 As PlotInfo
    ''' <summary>
    ''' No message is passed to Exception, so the details are read through ToString or the two
    ''' properties.
    ''' </summary>
    Public Sub New(p1 As PlotInfo, p2 As PlotInfo)
        m_PlotInfo1 = p1
        m_PlotInfo2 = p2
    End Sub
    Public Property PlotInfo1() As PlotInfo
        Get
            Return m_PlotInfo1
        End Get
        Set(ByVal value As PlotInfo)
            m_PlotInfo1 = value
        End Set
    End Property

    Public Property PlotInfo2() As PlotInfo
        Get
            Return m_PlotInfo2
        End Get
        Set(ByVal value As PlotInfo)
            m_PlotInfo2 = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Leaving PlotInfo2 as Nothing selects the unfinished-plot text, and PlotInfo1 must be set
        ' in both cases.
        If Me.PlotInfo2 Is Nothing Then
            Dim ret1 As String = Me.PlotInfo1.PlotPath & vbCrLf & vbCrLf
            ret1 = ret1 & "P 盘未完成！"
            Return ret1
        End If

        Dim ret As String = Me.PlotInfo1.PlotPath & vbCrLf
        ret = ret & Me.PlotInfo2.PlotPath & vbCrLf & vbCrLf
        ret = ret & "Nonce 范围重叠！"
        Return ret
    End Function
End Class

Public Class PlotInfo
    Private m_PlotPath As String             ' The path of PoC File
    Private m_PID As String             ' The x64 public key
    Private m_StartNonce As Decimal           ' Start Nonce of this x64 public key
    Private m_NonceCount As Long                ' The number of nonce stores in this file
    Public Property PlotPath() As String
        Get
            Return m_PlotPath
        End Get
        Set(ByVal value As String)
            m_PlotPath = value
        End Set
    End Property
    Public Property PID() As String
        Get
            Return m_PID
        End Get
        Set(ByVal value As String)
            m_PID = value
        End Set
    End Property
    Public Property StartNonce() As Decimal
        Get
            Return m_StartNonce
        End Get
        Set(ByVal value As Decimal)
            m_StartNonce = value
        End Set
    End Property
    Public Property NonceCount() As Long
        Get
            Return m_NonceCount
        End Get
        Set(ByVal value As Long)
            m_NonceCount = value
        End Set
    End Property
End Class

Public Class IPlotInfoComparer
    Implements System.Collections.Generic.IComparer(Of PlotInfo)

    Function Compare(x As PlotInfo, y As PlotInfo) As Integer Implements IComparer(Of PlotInfo).Compare
        ' Sorts ascending by StartNonce only, so plots starting at 5000, 0 and 1000 come out as 0,
        ' 1000, 5000, and equal starts compare as 0 whatever their counts or paths.
        If x.StartNonce < y.StartNonce Then
            Return -1
        ElseIf x.StartNonce = y.StartNonce Then
            Return 0
        End If
        Return 1
    End Function
End Class
