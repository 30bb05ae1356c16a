<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SimpleSkin
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.ButtonMed = New System.Windows.Forms.Button()
        Me.ButtonLow = New System.Windows.Forms.Button()
        Me.ButtonFull = New System.Windows.Forms.Button()
        Me.ButtonOff = New System.Windows.Forms.Button()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(13, 27)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(33, 13)
        Me.Label9.TabIndex = 29
        Me.Label9.Text = "100%"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 199)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(21, 13)
        Me.Label1.TabIndex = 28
        Me.Label1.Text = "5%"
        '
        'TrackBar1
        '
        Me.TrackBar1.LargeChange = 10
        Me.TrackBar1.Location = New System.Drawing.Point(13, 42)
        Me.TrackBar1.Maximum = 100
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.TrackBar1.Size = New System.Drawing.Size(45, 154)
        Me.TrackBar1.SmallChange = 5
        Me.TrackBar1.TabIndex = 27
        Me.TrackBar1.TickFrequency = 20
        Me.TrackBar1.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        '
        'ButtonMed
        '
        Me.ButtonMed.BackColor = System.Drawing.Color.LightYellow
        Me.ButtonMed.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonMed.ForeColor = System.Drawing.Color.DarkOrange
        Me.ButtonMed.Location = New System.Drawing.Point(64, 122)
        Me.ButtonMed.Name = "ButtonMed"
        Me.ButtonMed.Size = New System.Drawing.Size(169, 46)
        Me.ButtonMed.TabIndex = 26
        Me.ButtonMed.Text = "Medium light"
        Me.ButtonMed.UseVisualStyleBackColor = False
        '
        'ButtonLow
        '
        Me.ButtonLow.Location = New System.Drawing.Point(64, 185)
        Me.ButtonLow.Name = "ButtonLow"
        Me.ButtonLow.Size = New System.Drawing.Size(169, 27)
        Me.ButtonLow.TabIndex = 25
        Me.ButtonLow.Text = "Low light"
        Me.ButtonLow.UseVisualStyleBackColor = True
        '
        'ButtonFull
        '
        Me.ButtonFull.BackColor = System.Drawing.Color.Gold
        Me.ButtonFull.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonFull.ForeColor = System.Drawing.Color.OrangeRed
        Me.ButtonFull.Location = New System.Drawing.Point(64, 27)
        Me.ButtonFull.Name = "ButtonFull"
        Me.ButtonFull.Size = New System.Drawing.Size(169, 78)
        Me.ButtonFull.TabIndex = 23
        Me.ButtonFull.Text = "Full light"
        Me.ButtonFull.UseVisualStyleBackColor = False
        '
        'ButtonOff
        '
        Me.ButtonOff.BackColor = System.Drawing.Color.LightSteelBlue
        Me.ButtonOff.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonOff.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.ButtonOff.Location = New System.Drawing.Point(257, 27)
        Me.ButtonOff.Name = "ButtonOff"
        Me.ButtonOff.Size = New System.Drawing.Size(189, 185)
        Me.ButtonOff.TabIndex = 24
        Me.ButtonOff.Text = "Light OFF"
        Me.ButtonOff.UseVisualStyleBackColor = False
        '
        'SimpleSkin_UL01
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TrackBar1)
        Me.Controls.Add(Me.ButtonMed)
        Me.Controls.Add(Me.ButtonLow)
        Me.Controls.Add(Me.ButtonFull)
        Me.Controls.Add(Me.ButtonOff)
        Me.Name = "SimpleSkin_UL01"
        Me.Size = New System.Drawing.Size(464, 238)
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label9 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents ButtonMed As Button
    Friend WithEvents ButtonLow As Button
    Friend WithEvents ButtonFull As Button
    Friend WithEvents ButtonOff As Button
End Class
