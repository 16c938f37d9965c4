' Stand-in for a coin's chain behind the pools mivoVan is pointed at: a new block every few seconds,
' each with its own generation signature, and submissions checked against the current height.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class Chain
    Public ReadOnly Name As String
    Public ReadOnly BaseTarget As Long
    ''' <summary>
    ''' The largest deadline, in seconds after scaling by the base target, that the pool takes.
    ''' </summary>
    Public ReadOnly TargetDeadline As Long = 86400 * 30
    Private m_Height As Long
    Private m_Signature As String
    Private m_BlockStart As Date
    Private m_BestDeadline As Long
    Private ReadOnly Forger As Timer

    Public Event NewBlock As EventHandler

    Public Sub New(Name As String, Height As Long, BaseTarget As Long, BlockSeconds As Integer)
        Me.Name = Name
        Me.BaseTarget = BaseTarget
        m_Height = Height - 1
        m_Signature = Name
        Forge(Nothing)
        Forger = New Timer(AddressOf Forge, Nothing, BlockSeconds * 1000, BlockSeconds * 1000)
    End Sub

    ''' <summary>
    ''' The next block's signature is the SHA-256 of the previous one and the new height.
    ''' </summary>
    Private Sub Forge(State As Object)
        SyncLock Me
            m_Height += 1
            Using Sha As SHA256 = SHA256.Create()
                m_Signature = BitConverter.ToString(Sha.ComputeHash(Encoding.ASCII.GetBytes(m_Signature & m_Height))).Replace("-", "").ToLower()
            End Using
            m_BlockStart = Now
            m_BestDeadline = 0
        End SyncLock
        Console.WriteLine("[{0}] block {1} forged", Name, m_Height)
        RaiseEvent NewBlock(Me, EventArgs.Empty)
    End Sub

    Public Function MiningInfo() As String
        SyncLock Me
            Return String.Format("{{""height"":{0},""generationSignature"":""{1}"",""baseTarget"":{2},""targetDeadline"":{3},""requestProcessingTime"":0}}", m_Height, m_Signature, BaseTarget, TargetDeadline)
        End SyncLock
    End Function

    ''' <summary>
    ''' The progress of the current block as the hpool site shows it.
    ''' </summary>
    Public Function Progress() As String
        SyncLock Me
            Return String.Format("{{""height"":{0},""bestDeadline"":{1},""elasped"":{2}}}", m_Height, m_BestDeadline, CLng(Now.Subtract(m_BlockStart).TotalSeconds))
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes an unscaled deadline for a height (0: the current one) and keeps the best one.
    ''' Returns the scaled deadline, or the reason it is refused.
    ''' </summary>
    Public Function Submit(Height As Long, Deadline As Long, ByRef Scaled As Long) As String
        SyncLock Me
            Scaled = Deadline \ BaseTarget
            If Height <> 0 AndAlso Height <> m_Height Then Return String.Format("Submitted on height {0}, the chain is at {1}", Height, m_Height)
            If Scaled > TargetDeadline Then Return String.Format("Deadline {0} exceeds the target {1}", Scaled, TargetDeadline)
            If m_BestDeadline = 0 OrElse Scaled < m_BestDeadline Then m_BestDeadline = Scaled
            Return Nothing
        End SyncLock
    End Function
End Class
