<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.Button1 = New System.Windows.Forms.Button()
        Me.cbxProfiles = New System.Windows.Forms.ComboBox()
        Me.cbxRateTables = New System.Windows.Forms.ComboBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(202, 26)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(806, 53)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Print this report to the Ontario IFTA Form"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'cbxProfiles
        '
        Me.cbxProfiles.FormattingEnabled = True
        Me.cbxProfiles.Location = New System.Drawing.Point(13, 26)
        Me.cbxProfiles.Name = "cbxProfiles"
        Me.cbxProfiles.Size = New System.Drawing.Size(121, 21)
        Me.cbxProfiles.TabIndex = 2
        Me.cbxProfiles.Text = "testUser"
        '
        'cbxRateTables
        '
        Me.cbxRateTables.FormattingEnabled = True
        Me.cbxRateTables.Location = New System.Drawing.Point(12, 58)
        Me.cbxRateTables.Name = "cbxRateTables"
        Me.cbxRateTables.Size = New System.Drawing.Size(121, 21)
        Me.cbxRateTables.TabIndex = 3
        Me.cbxRateTables.Text = "1Q2013"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(6, 96)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(276, 176)
        Me.TextBox1.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1070, 86)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.cbxRateTables)
        Me.Controls.Add(Me.cbxProfiles)
        Me.Controls.Add(Me.Button1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cbxProfiles As System.Windows.Forms.ComboBox
    Friend WithEvents cbxRateTables As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox

End Class
