' Extension helpers: one runs an action on a control's UI thread, and the other shuffles a list in
' place.
Imports System.Runtime.CompilerServices
Public Module ControlExtensions
    <Extension()>
    Public Sub UIThread(ByVal ctrl As Control, ByVal code As Action)
        If ctrl.InvokeRequired Then
            ' BeginInvoke queues the action without waiting for it, so off-thread callers return
            ' at once, while on the UI thread the action runs synchronously.
            ctrl.BeginInvoke(code)
        Else
            code.Invoke()
        End If
    End Sub

    <Extension()>
    Public Function Randomize(Of T)(ByVal list As List(Of T)) As List(Of T)
        Dim r As New Random()

        Dim rnd As Integer
        Dim tmp As T
        Dim l As Integer = list.Count - 1

        For n As Integer = 0 To l
            ' Next's upper bound is exclusive, so the swap index ranges from n to the last index;
            ' an empty list gives l = -1 and skips the loop.
            rnd = r.Next(n, l + 1)
            tmp = list(rnd)
            list(rnd) = list(n)
            list(n) = tmp
        Next n

        Return list
    End Function
End Module
