<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Diff3DDat0
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(176, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(456, 18)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = ""
        Me.Label2.Location = New System.Drawing.Point(176, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(456, 18)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = ""
        Me.Label3.Location = New System.Drawing.Point(176, 52)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(456, 18)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = ""
        Me.Button1.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button1.Location = New System.Drawing.Point(8, 8)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(160, 26)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "データファイルを開く"
        Me.Button1.UseVisualStyleBackColor = False
        Me.Button2.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button2.Location = New System.Drawing.Point(8, 38)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(160, 26)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "データファイルの保存"
        Me.Button2.UseVisualStyleBackColor = False
        Me.Button3.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button3.Location = New System.Drawing.Point(8, 78)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(160, 26)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "境界データの入力"
        Me.Button3.UseVisualStyleBackColor = False
        Me.Button4.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button4.Location = New System.Drawing.Point(8, 118)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(160, 26)
        Me.Button4.TabIndex = 3
        Me.Button4.Text = "計算（ICCG法）"
        Me.Button4.UseVisualStyleBackColor = False
        Me.Button5.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button5.Location = New System.Drawing.Point(8, 148)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(160, 26)
        Me.Button5.TabIndex = 4
        Me.Button5.Text = "計算（バンドマトリックス法）"
        Me.Button5.UseVisualStyleBackColor = False
        Me.Button6.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button6.Location = New System.Drawing.Point(8, 188)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(160, 26)
        Me.Button6.TabIndex = 5
        Me.Button6.Text = "等濃度線図"
        Me.Button6.UseVisualStyleBackColor = False
        Me.Button7.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button7.Location = New System.Drawing.Point(8, 218)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(160, 26)
        Me.Button7.TabIndex = 6
        Me.Button7.Text = "スライドショー"
        Me.Button7.UseVisualStyleBackColor = False
        Me.Button8.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button8.Location = New System.Drawing.Point(8, 248)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(160, 26)
        Me.Button8.TabIndex = 7
        Me.Button8.Text = "流れベクトル図"
        Me.Button8.UseVisualStyleBackColor = False
        Me.Button9.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button9.Location = New System.Drawing.Point(8, 278)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(160, 26)
        Me.Button9.TabIndex = 8
        Me.Button9.Text = "解析結果の端数処理"
        Me.Button9.UseVisualStyleBackColor = False
        Me.Button10.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button10.Location = New System.Drawing.Point(8, 308)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(160, 26)
        Me.Button10.TabIndex = 9
        Me.Button10.Text = "解析結果の主要値表示"
        Me.Button10.UseVisualStyleBackColor = False
        Me.Button11.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Button11.Location = New System.Drawing.Point(8, 348)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(160, 26)
        Me.Button11.TabIndex = 10
        Me.Button11.Text = "終了"
        Me.Button11.UseVisualStyleBackColor = False
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox1.Location = New System.Drawing.Point(176, 74)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(456, 340)
        Me.PictureBox1.TabIndex = 30
        Me.PictureBox1.TabStop = False
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(640, 424)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button11)
        Me.Controls.Add(Me.Button10)
        Me.Controls.Add(Me.Button9)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Name = "Diff3DDat0"
        Me.Text = "3D-Disp"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
