<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.menuConnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuEtc = New System.Windows.Forms.ToolStripMenuItem()
        Me.outputTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuConnect, Me.menuEtc})
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'menuConnect
        '
        Me.menuConnect.Name = "menuConnect"
        Me.menuConnect.Text = "Connect"
        '
        'menuEtc
        '
        Me.menuEtc.Name = "menuEtc"
        Me.menuEtc.Text = "Electronic Throttle Control"
        '
        'outputTimer
        '
        Me.outputTimer.Interval = 250
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(480, 120)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.Text = "syvaRia"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents menuConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuEtc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents outputTimer As System.Windows.Forms.Timer
End Class
