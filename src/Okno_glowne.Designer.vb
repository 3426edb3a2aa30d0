<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Okno_glowne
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
        Me.ComboBox_porty = New System.Windows.Forms.ComboBox()
        Me.Button_programuj = New System.Windows.Forms.Button()
        Me.ProgressBar_postep = New System.Windows.Forms.ProgressBar()
        Me.Label_status = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ComboBox_porty
        '
        Me.ComboBox_porty.Location = New System.Drawing.Point(12, 12)
        Me.ComboBox_porty.Name = "ComboBox_porty"
        Me.ComboBox_porty.Size = New System.Drawing.Size(230, 21)
        Me.ComboBox_porty.TabIndex = 0
        '
        'Button_programuj
        '
        Me.Button_programuj.Location = New System.Drawing.Point(252, 10)
        Me.Button_programuj.Name = "Button_programuj"
        Me.Button_programuj.Size = New System.Drawing.Size(100, 25)
        Me.Button_programuj.TabIndex = 1
        Me.Button_programuj.Text = "Program"
        '
        'ProgressBar_postep
        '
        Me.ProgressBar_postep.Location = New System.Drawing.Point(12, 45)
        Me.ProgressBar_postep.Name = "ProgressBar_postep"
        Me.ProgressBar_postep.Size = New System.Drawing.Size(340, 20)
        Me.ProgressBar_postep.TabIndex = 2
        '
        'Label_status
        '
        Me.Label_status.Location = New System.Drawing.Point(12, 75)
        Me.Label_status.Name = "Label_status"
        Me.Label_status.Size = New System.Drawing.Size(340, 40)
        Me.Label_status.TabIndex = 3
        Me.Label_status.Text = "Choose the device's port and press Program."
        '
        'Okno_glowne
        '
        Me.ClientSize = New System.Drawing.Size(364, 124)
        Me.Controls.Add(Me.ComboBox_porty)
        Me.Controls.Add(Me.Button_programuj)
        Me.Controls.Add(Me.ProgressBar_postep)
        Me.Controls.Add(Me.Label_status)
        Me.Name = "Okno_glowne"
        Me.Text = "PLoader"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ComboBox_porty As System.Windows.Forms.ComboBox
    Friend WithEvents Button_programuj As System.Windows.Forms.Button
    Friend WithEvents ProgressBar_postep As System.Windows.Forms.ProgressBar
    Friend WithEvents Label_status As System.Windows.Forms.Label
End Class
