' A dialog for picking a network interface from a name-to-interface map supplied by the caller,
' shown in a UI language the caller chooses. Load localizes the controls, lists the map's keys and
' selects the first one. That selection raises the handler that shows the interface's IPv4
' address, its mask and a NicName configuration line. Clicking OK stores the chosen interface,
' which the caller then reads through NIC.
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions

Public Class frmFindNIC
    Private m_NIC As NetworkInterface
    Public Property Language As String
    Public Property NICs As Dictionary(Of String, NetworkInterface)
    Public ReadOnly Property NIC As NetworkInterface
        Get
            Return m_NIC
        End Get
    End Property
    Private Sub ChangeLanguage(lang As String)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFindNIC))
        Dim cultureInfo As System.Globalization.CultureInfo
        cultureInfo = New System.Globalization.CultureInfo(lang)
        doRecursiveChange(Me, cultureInfo, resources)
        ' Change the language of the main Form itself
        Me.Text = resources.GetString("$this.Text", cultureInfo)
    End Sub
    ''' <summary>
    ''' Recurses into containers so that nested controls are localized too, and looks up each
    ''' control's resources by its Name.
    ''' </summary>
    Private Sub doRecursiveChange(parent As Control, cultureInfo As System.Globalization.CultureInfo, resources As System.ComponentModel.ComponentResourceManager)
        For Each ctl As Control In parent.Controls
            resources.ApplyResources(ctl, ctl.Name, cultureInfo)
            If ctl.Controls.Count > 0 Then
                doRecursiveChange(ctl, cultureInfo, resources)
            End If
        Next
    End Sub
    Private Sub frmFindNIC_Load(sender As Object, e As EventArgs) Handles Me.Load
        ChangeLanguage(Language)
        For Each NicName In Me.NICs.Keys
            Me.cbxNIC.Items.Add(NicName)
        Next
        ' Setting the index raises cbxNIC_SelectedIndexChanged for the first entry, so NICs must
        ' hold at least one key.
        Me.cbxNIC.SelectedIndex = 0
    End Sub

    Private Sub cbxNIC_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxNIC.SelectedIndexChanged
        Dim n As NetworkInterface = Me.NICs(Me.cbxNIC.Text)
        Dim p = n.GetIPProperties
        ' If an interface has several IPv4 addresses, the labels end up showing the last one; if
        ' it has none, they keep their earlier text.
        For Each ipi As UnicastIPAddressInformation In p.UnicastAddresses
            If ipi.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                Me.lblIP.Text = ipi.Address.ToString
                Me.lblMask.Text = ipi.IPv4Mask.ToString
            End If
        Next
        Me.txtConf.Text = String.Format("NicName: ""{0}"",", Me.cbxNIC.Text)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' NIC stays Nothing until OK is clicked.
        m_NIC = Me.NICs(Me.cbxNIC.Text)
    End Sub
End Class
