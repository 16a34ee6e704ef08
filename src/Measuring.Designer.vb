<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Measuring
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BreakButton As System.Windows.Forms.Button
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents MeasurementLabel As System.Windows.Forms.Label
    Friend WithEvents SignalLabel As System.Windows.Forms.Label
    Friend WithEvents IterationLabel As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Measuring))
        Me.InfoLabel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.BreakButton = New System.Windows.Forms.Button
        Me.MeasurementLabel = New System.Windows.Forms.Label
        Me.SignalLabel = New System.Windows.Forms.Label
        Me.IterationLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(0, 56)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(200, 80)
        Me.InfoLabel.TabIndex = 3
        Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.InfoLabel.Visible = False
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(32, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(136, 24)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Measuring"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BreakButton
        '
        Me.BreakButton.Location = New System.Drawing.Point(8, 144)
        Me.BreakButton.Name = "BreakButton"
        Me.BreakButton.Size = New System.Drawing.Size(184, 23)
        Me.BreakButton.TabIndex = 4
        Me.BreakButton.Text = "Cancel"
        '
        'MeasurementLabel
        '
        Me.MeasurementLabel.Location = New System.Drawing.Point(0, 64)
        Me.MeasurementLabel.Name = "MeasurementLabel"
        Me.MeasurementLabel.Size = New System.Drawing.Size(200, 20)
        Me.MeasurementLabel.TabIndex = 5
        Me.MeasurementLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.MeasurementLabel.Visible = False
        '
        'SignalLabel
        '
        Me.SignalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SignalLabel.Location = New System.Drawing.Point(0, 88)
        Me.SignalLabel.Name = "SignalLabel"
        Me.SignalLabel.Size = New System.Drawing.Size(200, 20)
        Me.SignalLabel.TabIndex = 6
        Me.SignalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.SignalLabel.Visible = False
        '
        'IterationLabel
        '
        Me.IterationLabel.Location = New System.Drawing.Point(0, 112)
        Me.IterationLabel.Name = "IterationLabel"
        Me.IterationLabel.Size = New System.Drawing.Size(200, 20)
        Me.IterationLabel.TabIndex = 7
        Me.IterationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.IterationLabel.Visible = False
        '
        'Measuring
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Info
        Me.ClientSize = New System.Drawing.Size(200, 173)
        Me.Controls.Add(Me.IterationLabel)
        Me.Controls.Add(Me.SignalLabel)
        Me.Controls.Add(Me.MeasurementLabel)
        Me.Controls.Add(Me.BreakButton)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Measuring"
        Me.Opacity = 0.9
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class
