Imports System.IO

''' <summary>
''' Appends timestamped entries to mivoVan.log beside the exe. Callers serialize the writes by
''' taking the Logger lock.
''' </summary>
Public Class FileLogger
    Public Shared ReadOnly Property LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mivoVan.log")

    Public Shared Sub Write(Source As String, ex As Exception)
        Write(Source, ex.ToString)
    End Sub

    Public Shared Sub Write(Source As String, MinerText As String, PoolText As String, Data As String)
        Write(Source, String.Format("{0} <-> {1}{2}{3}", MinerText, PoolText, vbCrLf, Data))
    End Sub

    Public Shared Sub Write(Source As String, Text As String)
        File.AppendAllText(LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}: {2}{3}", Now, Source, Text, vbCrLf))
    End Sub
End Class
