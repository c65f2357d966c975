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
        Me.btn_ResetRight = New System.Windows.Forms.Button()
        Me.btn_ResetLeft = New System.Windows.Forms.Button()
        Me.lbl_Instructions = New System.Windows.Forms.Label()
        Me.txt_RightRight = New System.Windows.Forms.TextBox()
        Me.txt_RightLeft = New System.Windows.Forms.TextBox()
        Me.btn_RightRight = New System.Windows.Forms.Button()
        Me.btn_RightLeft = New System.Windows.Forms.Button()
        Me.txt_LeftRight = New System.Windows.Forms.TextBox()
        Me.txt_LeftLeft = New System.Windows.Forms.TextBox()
        Me.btn_LeftRight = New System.Windows.Forms.Button()
        Me.btn_LeftLeft = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_Score = New System.Windows.Forms.TextBox()
        Me.btn_Compare = New System.Windows.Forms.Button()
        Me.btn_Right = New System.Windows.Forms.Button()
        Me.btn_Left = New System.Windows.Forms.Button()
        Me.Picbox_Right = New System.Windows.Forms.PictureBox()
        Me.Picbox_Left = New System.Windows.Forms.PictureBox()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.chkLeftUseEyes = New System.Windows.Forms.CheckBox()
        Me.chkRightUseEyes = New System.Windows.Forms.CheckBox()
        Me.btnSetProbe = New System.Windows.Forms.Button()
        CType(Me.Picbox_Right, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Picbox_Left, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btn_ResetRight
        '
        Me.btn_ResetRight.Location = New System.Drawing.Point(457, 449)
        Me.btn_ResetRight.Name = "btn_ResetRight"
        Me.btn_ResetRight.Size = New System.Drawing.Size(75, 23)
        Me.btn_ResetRight.TabIndex = 35
        Me.btn_ResetRight.Text = "Reset Eyes"
        '
        'btn_ResetLeft
        '
        Me.btn_ResetLeft.Location = New System.Drawing.Point(9, 449)
        Me.btn_ResetLeft.Name = "btn_ResetLeft"
        Me.btn_ResetLeft.Size = New System.Drawing.Size(75, 23)
        Me.btn_ResetLeft.TabIndex = 34
        Me.btn_ResetLeft.Text = "Reset Eyes"
        '
        'lbl_Instructions
        '
        Me.lbl_Instructions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Instructions.Location = New System.Drawing.Point(122, 502)
        Me.lbl_Instructions.Name = "lbl_Instructions"
        Me.lbl_Instructions.Size = New System.Drawing.Size(440, 23)
        Me.lbl_Instructions.TabIndex = 33
        Me.lbl_Instructions.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txt_RightRight
        '
        Me.txt_RightRight.Location = New System.Drawing.Point(537, 425)
        Me.txt_RightRight.Name = "txt_RightRight"
        Me.txt_RightRight.ReadOnly = True
        Me.txt_RightRight.Size = New System.Drawing.Size(100, 20)
        Me.txt_RightRight.TabIndex = 32
        '
        'txt_RightLeft
        '
        Me.txt_RightLeft.Location = New System.Drawing.Point(537, 401)
        Me.txt_RightLeft.Name = "txt_RightLeft"
        Me.txt_RightLeft.ReadOnly = True
        Me.txt_RightLeft.Size = New System.Drawing.Size(100, 20)
        Me.txt_RightLeft.TabIndex = 31
        '
        'btn_RightRight
        '
        Me.btn_RightRight.Enabled = False
        Me.btn_RightRight.Location = New System.Drawing.Point(457, 425)
        Me.btn_RightRight.Name = "btn_RightRight"
        Me.btn_RightRight.Size = New System.Drawing.Size(75, 23)
        Me.btn_RightRight.TabIndex = 30
        Me.btn_RightRight.Text = "Right Eye"
        '
        'btn_RightLeft
        '
        Me.btn_RightLeft.Enabled = False
        Me.btn_RightLeft.Location = New System.Drawing.Point(457, 401)
        Me.btn_RightLeft.Name = "btn_RightLeft"
        Me.btn_RightLeft.Size = New System.Drawing.Size(75, 23)
        Me.btn_RightLeft.TabIndex = 29
        Me.btn_RightLeft.Text = "Left Eye"
        '
        'txt_LeftRight
        '
        Me.txt_LeftRight.Location = New System.Drawing.Point(89, 425)
        Me.txt_LeftRight.Name = "txt_LeftRight"
        Me.txt_LeftRight.ReadOnly = True
        Me.txt_LeftRight.Size = New System.Drawing.Size(100, 20)
        Me.txt_LeftRight.TabIndex = 28
        '
        'txt_LeftLeft
        '
        Me.txt_LeftLeft.Location = New System.Drawing.Point(89, 401)
        Me.txt_LeftLeft.Name = "txt_LeftLeft"
        Me.txt_LeftLeft.ReadOnly = True
        Me.txt_LeftLeft.Size = New System.Drawing.Size(100, 20)
        Me.txt_LeftLeft.TabIndex = 27
        '
        'btn_LeftRight
        '
        Me.btn_LeftRight.Enabled = False
        Me.btn_LeftRight.Location = New System.Drawing.Point(9, 425)
        Me.btn_LeftRight.Name = "btn_LeftRight"
        Me.btn_LeftRight.Size = New System.Drawing.Size(75, 23)
        Me.btn_LeftRight.TabIndex = 26
        Me.btn_LeftRight.Text = "Right Eye"
        '
        'btn_LeftLeft
        '
        Me.btn_LeftLeft.Enabled = False
        Me.btn_LeftLeft.Location = New System.Drawing.Point(9, 401)
        Me.btn_LeftLeft.Name = "btn_LeftLeft"
        Me.btn_LeftLeft.Size = New System.Drawing.Size(75, 23)
        Me.btn_LeftLeft.TabIndex = 25
        Me.btn_LeftLeft.Text = "Left Eye"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(202, 470)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 23)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Similarity Score"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txt_Score
        '
        Me.txt_Score.Location = New System.Drawing.Point(290, 470)
        Me.txt_Score.Name = "txt_Score"
        Me.txt_Score.ReadOnly = True
        Me.txt_Score.Size = New System.Drawing.Size(100, 20)
        Me.txt_Score.TabIndex = 23
        '
        'btn_Compare
        '
        Me.btn_Compare.Location = New System.Drawing.Point(303, 441)
        Me.btn_Compare.Name = "btn_Compare"
        Me.btn_Compare.Size = New System.Drawing.Size(75, 23)
        Me.btn_Compare.TabIndex = 22
        Me.btn_Compare.Text = "Compare"
        '
        'btn_Right
        '
        Me.btn_Right.Location = New System.Drawing.Point(353, 33)
        Me.btn_Right.Name = "btn_Right"
        Me.btn_Right.Size = New System.Drawing.Size(75, 23)
        Me.btn_Right.TabIndex = 21
        Me.btn_Right.Text = "Browse"
        '
        'btn_Left
        '
        Me.btn_Left.Location = New System.Drawing.Point(9, 33)
        Me.btn_Left.Name = "btn_Left"
        Me.btn_Left.Size = New System.Drawing.Size(75, 23)
        Me.btn_Left.TabIndex = 20
        Me.btn_Left.Text = "Browse"
        '
        'Picbox_Right
        '
        Me.Picbox_Right.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Picbox_Right.Location = New System.Drawing.Point(353, 57)
        Me.Picbox_Right.Name = "Picbox_Right"
        Me.Picbox_Right.Size = New System.Drawing.Size(320, 340)
        Me.Picbox_Right.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Picbox_Right.TabIndex = 19
        Me.Picbox_Right.TabStop = False
        '
        'Picbox_Left
        '
        Me.Picbox_Left.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Picbox_Left.Location = New System.Drawing.Point(9, 57)
        Me.Picbox_Left.Name = "Picbox_Left"
        Me.Picbox_Left.Size = New System.Drawing.Size(320, 340)
        Me.Picbox_Left.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Picbox_Left.TabIndex = 18
        Me.Picbox_Left.TabStop = False
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog1"
        '
        'chkLeftUseEyes
        '
        Me.chkLeftUseEyes.AutoSize = True
        Me.chkLeftUseEyes.Location = New System.Drawing.Point(204, 406)
        Me.chkLeftUseEyes.Name = "chkLeftUseEyes"
        Me.chkLeftUseEyes.Size = New System.Drawing.Size(71, 17)
        Me.chkLeftUseEyes.TabIndex = 36
        Me.chkLeftUseEyes.Text = "Use Eyes"
        Me.chkLeftUseEyes.UseVisualStyleBackColor = True
        '
        'chkRightUseEyes
        '
        Me.chkRightUseEyes.AutoSize = True
        Me.chkRightUseEyes.Location = New System.Drawing.Point(353, 407)
        Me.chkRightUseEyes.Name = "chkRightUseEyes"
        Me.chkRightUseEyes.Size = New System.Drawing.Size(71, 17)
        Me.chkRightUseEyes.TabIndex = 37
        Me.chkRightUseEyes.Text = "Use Eyes"
        Me.chkRightUseEyes.UseVisualStyleBackColor = True
        '
        'btnSetProbe
        '
        Me.btnSetProbe.Location = New System.Drawing.Point(114, 451)
        Me.btnSetProbe.Name = "btnSetProbe"
        Me.btnSetProbe.Size = New System.Drawing.Size(75, 23)
        Me.btnSetProbe.TabIndex = 38
        Me.btnSetProbe.Text = "Set Probe"
        Me.btnSetProbe.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(682, 537)
        Me.Controls.Add(Me.btnSetProbe)
        Me.Controls.Add(Me.chkRightUseEyes)
        Me.Controls.Add(Me.chkLeftUseEyes)
        Me.Controls.Add(Me.btn_ResetRight)
        Me.Controls.Add(Me.btn_ResetLeft)
        Me.Controls.Add(Me.lbl_Instructions)
        Me.Controls.Add(Me.txt_RightRight)
        Me.Controls.Add(Me.txt_RightLeft)
        Me.Controls.Add(Me.btn_RightRight)
        Me.Controls.Add(Me.btn_RightLeft)
        Me.Controls.Add(Me.txt_LeftRight)
        Me.Controls.Add(Me.txt_LeftLeft)
        Me.Controls.Add(Me.btn_LeftRight)
        Me.Controls.Add(Me.btn_LeftLeft)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txt_Score)
        Me.Controls.Add(Me.btn_Compare)
        Me.Controls.Add(Me.btn_Right)
        Me.Controls.Add(Me.btn_Left)
        Me.Controls.Add(Me.Picbox_Right)
        Me.Controls.Add(Me.Picbox_Left)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.Picbox_Right, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Picbox_Left, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btn_ResetRight As System.Windows.Forms.Button
    Friend WithEvents btn_ResetLeft As System.Windows.Forms.Button
    Friend WithEvents lbl_Instructions As System.Windows.Forms.Label
    Friend WithEvents txt_RightRight As System.Windows.Forms.TextBox
    Friend WithEvents txt_RightLeft As System.Windows.Forms.TextBox
    Friend WithEvents btn_RightRight As System.Windows.Forms.Button
    Friend WithEvents btn_RightLeft As System.Windows.Forms.Button
    Friend WithEvents txt_LeftRight As System.Windows.Forms.TextBox
    Friend WithEvents txt_LeftLeft As System.Windows.Forms.TextBox
    Friend WithEvents btn_LeftRight As System.Windows.Forms.Button
    Friend WithEvents btn_LeftLeft As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_Score As System.Windows.Forms.TextBox
    Friend WithEvents btn_Compare As System.Windows.Forms.Button
    Friend WithEvents btn_Right As System.Windows.Forms.Button
    Friend WithEvents btn_Left As System.Windows.Forms.Button
    Friend WithEvents Picbox_Right As System.Windows.Forms.PictureBox
    Friend WithEvents Picbox_Left As System.Windows.Forms.PictureBox
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkLeftUseEyes As System.Windows.Forms.CheckBox
    Friend WithEvents chkRightUseEyes As System.Windows.Forms.CheckBox
    Friend WithEvents btnSetProbe As System.Windows.Forms.Button

End Class
