' Configures the application object: it supplies three libraries from embedded resources when the
' runtime fails to resolve them, and runs as a single-instance Windows app whose main form is
' frmMain.
Imports System.Runtime.InteropServices
Namespace My

Partial Friend Class MyApplication

    Private WithEvents Domain As AppDomain = AppDomain.CurrentDomain
    Private Function Domain_AssemblyResolve(sender As Object, e As ResolveEventArgs) As [Reflection].Assembly Handles Domain.AssemblyResolve
        ' Checked before the plain Jayrock test, since any name containing Jayrock.Json also
        ' contains Jayrock and would otherwise get the wrong assembly.
        If e.Name.Contains("Jayrock.Json") Then Return System.Reflection.Assembly.Load(My.Resources.Jayrock_Json)
        If e.Name.Contains("Jayrock") Then Return System.Reflection.Assembly.Load(My.Resources.Jayrock)
        If e.Name.Contains("RsaLib") Then Return System.Reflection.Assembly.Load(My.Resources.RsaLib)
        ' Other names fall through so the runtime reports its usual load failure.
        Return Nothing
    End Function

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Sub New()
        MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        Me.IsSingleInstance = True
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = True
        Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = My.Forms.frmMain
    End Sub

End Class
End Namespace
