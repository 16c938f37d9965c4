<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pbBhd = New mivoVan.MyProgressBar()
        Me.picBhd = New System.Windows.Forms.PictureBox()
        Me.lblBhd = New System.Windows.Forms.Label()
        Me.picBurst = New System.Windows.Forms.PictureBox()
        Me.lblBurst = New System.Windows.Forms.Label()
        CType(Me.picBhd, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBurst, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbBhd
        '
        Me.pbBhd.Location = New System.Drawing.Point(12, 12)
        Me.pbBhd.Maximum = 300
        Me.pbBhd.Name = "pbBhd"
        Me.pbBhd.Size = New System.Drawing.Size(360, 24)
        Me.pbBhd.TabIndex = 0
        '
        'picBhd
        '
        Me.picBhd.Image = Global.mivoVan.My.Resources.Resources.server_gray
        Me.picBhd.Location = New System.Drawing.Point(12, 48)
        Me.picBhd.Name = "picBhd"
        Me.picBhd.Size = New System.Drawing.Size(16, 16)
        Me.picBhd.TabIndex = 1
        Me.picBhd.TabStop = False
        '
        'lblBhd
        '
        Me.lblBhd.AutoSize = True
        Me.lblBhd.Location = New System.Drawing.Point(34, 49)
        Me.lblBhd.Name = "lblBhd"
        Me.lblBhd.TabIndex = 2
        Me.lblBhd.Text = "BHD"
        '
        'picBurst
        '
        Me.picBurst.Image = Global.mivoVan.My.Resources.Resources.server_gray
        Me.picBurst.Location = New System.Drawing.Point(120, 48)
        Me.picBurst.Name = "picBurst"
        Me.picBurst.Size = New System.Drawing.Size(16, 16)
        Me.picBurst.TabIndex = 3
        Me.picBurst.TabStop = False
        '
        'lblBurst
        '
        Me.lblBurst.AutoSize = True
        Me.lblBurst.Location = New System.Drawing.Point(142, 49)
        Me.lblBurst.Name = "lblBurst"
        Me.lblBurst.TabIndex = 4
        Me.lblBurst.Text = "BURST"
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 76)
        Me.Controls.Add(Me.lblBurst)
        Me.Controls.Add(Me.picBurst)
        Me.Controls.Add(Me.lblBhd)
        Me.Controls.Add(Me.picBhd)
        Me.Controls.Add(Me.pbBhd)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "mivoVan"
        CType(Me.picBhd, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBurst, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pbBhd As MyProgressBar
    Friend WithEvents picBhd As PictureBox
    Friend WithEvents lblBhd As Label
    Friend WithEvents picBurst As PictureBox
    Friend WithEvents lblBurst As Label
End Class
