<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebugger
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.t_NetTraffic = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        't_NetTraffic
        '
        Me.t_NetTraffic.Location = New System.Drawing.Point(12, 12)
        Me.t_NetTraffic.Multiline = True
        Me.t_NetTraffic.Name = "t_NetTraffic"
        Me.t_NetTraffic.Size = New System.Drawing.Size(570, 288)
        Me.t_NetTraffic.TabIndex = 0
        '
        'frmDebugger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 312)
        Me.Controls.Add(Me.t_NetTraffic)
        Me.Name = "frmDebugger"
        Me.Text = "Showdown Network Debugger"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents t_NetTraffic As System.Windows.Forms.TextBox
End Class
