<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormDbg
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
        Me.txtdbg = New System.Windows.Forms.TextBox
        Me.Check = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'txtdbg
        '
        Me.txtdbg.Location = New System.Drawing.Point(24, 62)
        Me.txtdbg.Multiline = True
        Me.txtdbg.Name = "txtdbg"
        Me.txtdbg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtdbg.Size = New System.Drawing.Size(299, 138)
        Me.txtdbg.TabIndex = 8
        '
        'Check
        '
        Me.Check.AutoSize = True
        Me.Check.Location = New System.Drawing.Point(24, 25)
        Me.Check.Name = "Check"
        Me.Check.Size = New System.Drawing.Size(94, 17)
        Me.Check.TabIndex = 10
        Me.Check.Text = "Ver comandos"
        Me.Check.UseVisualStyleBackColor = True
        '
        'FormDbg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(354, 222)
        Me.ControlBox = False
        Me.Controls.Add(Me.Check)
        Me.Controls.Add(Me.txtdbg)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormDbg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Neo Security Antivirus 5.0.0.1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtdbg As System.Windows.Forms.TextBox
    Friend WithEvents Check As System.Windows.Forms.CheckBox
End Class
