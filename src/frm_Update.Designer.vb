<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Update
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Update))
        Me.p_All = New System.Windows.Forms.Panel()
        Me.text_Log = New System.Windows.Forms.TextBox()
        Me.p_Title = New System.Windows.Forms.Panel()
        Me.lab_Sm = New System.Windows.Forms.Label()
        Me.p_bottom = New System.Windows.Forms.Panel()
        Me.p_Gzt = New System.Windows.Forms.Panel()
        Me.lab_Bfb = New System.Windows.Forms.Label()
        Me.Gzt = New System.Windows.Forms.ProgressBar()
        Me.butt_Yes = New System.Windows.Forms.Button()
        Me.butt_quit = New System.Windows.Forms.Button()
        Me.p_Top = New System.Windows.Forms.Panel()
        Me.p_Logo = New System.Windows.Forms.PictureBox()
        Me.lab_Title = New System.Windows.Forms.Label()
        Me.p_All.SuspendLayout()
        Me.p_Title.SuspendLayout()
        Me.p_bottom.SuspendLayout()
        Me.p_Gzt.SuspendLayout()
        Me.p_Top.SuspendLayout()
        CType(Me.p_Logo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'p_All
        '
        Me.p_All.BackColor = System.Drawing.Color.White
        Me.p_All.Controls.Add(Me.text_Log)
        Me.p_All.Controls.Add(Me.p_Title)
        Me.p_All.Controls.Add(Me.p_bottom)
        Me.p_All.Controls.Add(Me.p_Top)
        Me.p_All.Dock = System.Windows.Forms.DockStyle.Fill
        Me.p_All.Location = New System.Drawing.Point(1, 1)
        Me.p_All.Name = "p_All"
        Me.p_All.Size = New System.Drawing.Size(642, 443)
        Me.p_All.TabIndex = 0
        '
        'text_Log
        '
        Me.text_Log.BackColor = System.Drawing.Color.White
        Me.text_Log.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.text_Log.Dock = System.Windows.Forms.DockStyle.Fill
        Me.text_Log.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.text_Log.Location = New System.Drawing.Point(0, 123)
        Me.text_Log.Multiline = True
        Me.text_Log.Name = "text_Log"
        Me.text_Log.ReadOnly = True
        Me.text_Log.Size = New System.Drawing.Size(642, 255)
        Me.text_Log.TabIndex = 21
        '
        'p_Title
        '
        Me.p_Title.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.p_Title.Controls.Add(Me.lab_Sm)
        Me.p_Title.Dock = System.Windows.Forms.DockStyle.Top
        Me.p_Title.Location = New System.Drawing.Point(0, 87)
        Me.p_Title.Name = "p_Title"
        Me.p_Title.Size = New System.Drawing.Size(642, 36)
        Me.p_Title.TabIndex = 20
        '
        'lab_Sm
        '
        Me.lab_Sm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lab_Sm.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Sm.ForeColor = System.Drawing.Color.White
        Me.lab_Sm.Location = New System.Drawing.Point(0, 0)
        Me.lab_Sm.Name = "lab_Sm"
        Me.lab_Sm.Size = New System.Drawing.Size(642, 36)
        Me.lab_Sm.TabIndex = 0
        Me.lab_Sm.Text = "正在检测升级..."
        Me.lab_Sm.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'p_bottom
        '
        Me.p_bottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.p_bottom.Controls.Add(Me.p_Gzt)
        Me.p_bottom.Controls.Add(Me.butt_Yes)
        Me.p_bottom.Controls.Add(Me.butt_quit)
        Me.p_bottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.p_bottom.Location = New System.Drawing.Point(0, 378)
        Me.p_bottom.Name = "p_bottom"
        Me.p_bottom.Size = New System.Drawing.Size(642, 65)
        Me.p_bottom.TabIndex = 19
        '
        'p_Gzt
        '
        Me.p_Gzt.Controls.Add(Me.lab_Bfb)
        Me.p_Gzt.Controls.Add(Me.Gzt)
        Me.p_Gzt.Dock = System.Windows.Forms.DockStyle.Left
        Me.p_Gzt.Location = New System.Drawing.Point(0, 0)
        Me.p_Gzt.Name = "p_Gzt"
        Me.p_Gzt.Size = New System.Drawing.Size(416, 65)
        Me.p_Gzt.TabIndex = 4
        Me.p_Gzt.Visible = False
        '
        'lab_Bfb
        '
        Me.lab_Bfb.AutoSize = True
        Me.lab_Bfb.Font = New System.Drawing.Font("微软雅黑", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Bfb.ForeColor = System.Drawing.Color.White
        Me.lab_Bfb.Location = New System.Drawing.Point(1, 5)
        Me.lab_Bfb.Name = "lab_Bfb"
        Me.lab_Bfb.Size = New System.Drawing.Size(53, 20)
        Me.lab_Bfb.TabIndex = 3
        Me.lab_Bfb.Text = "Label1"
        '
        'Gzt
        '
        Me.Gzt.BackColor = System.Drawing.Color.White
        Me.Gzt.ForeColor = System.Drawing.Color.Blue
        Me.Gzt.Location = New System.Drawing.Point(3, 33)
        Me.Gzt.Name = "Gzt"
        Me.Gzt.Size = New System.Drawing.Size(410, 29)
        Me.Gzt.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.Gzt.TabIndex = 2
        '
        'butt_Yes
        '
        Me.butt_Yes.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butt_Yes.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.butt_Yes.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_Yes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butt_Yes.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_Yes.ForeColor = System.Drawing.Color.White
        Me.butt_Yes.Location = New System.Drawing.Point(422, 3)
        Me.butt_Yes.Name = "butt_Yes"
        Me.butt_Yes.Size = New System.Drawing.Size(105, 57)
        Me.butt_Yes.TabIndex = 1
        Me.butt_Yes.TabStop = False
        Me.butt_Yes.Text = "升级"
        Me.butt_Yes.UseVisualStyleBackColor = False
        '
        'butt_quit
        '
        Me.butt_quit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butt_quit.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.butt_quit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.butt_quit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butt_quit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butt_quit.Font = New System.Drawing.Font("微软雅黑", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.butt_quit.ForeColor = System.Drawing.Color.White
        Me.butt_quit.Location = New System.Drawing.Point(534, 3)
        Me.butt_quit.Name = "butt_quit"
        Me.butt_quit.Size = New System.Drawing.Size(105, 57)
        Me.butt_quit.TabIndex = 0
        Me.butt_quit.TabStop = False
        Me.butt_quit.Text = "退出"
        Me.butt_quit.UseVisualStyleBackColor = False
        '
        'p_Top
        '
        Me.p_Top.BackColor = System.Drawing.Color.WhiteSmoke
        Me.p_Top.Controls.Add(Me.p_Logo)
        Me.p_Top.Controls.Add(Me.lab_Title)
        Me.p_Top.Dock = System.Windows.Forms.DockStyle.Top
        Me.p_Top.Location = New System.Drawing.Point(0, 0)
        Me.p_Top.Name = "p_Top"
        Me.p_Top.Size = New System.Drawing.Size(642, 87)
        Me.p_Top.TabIndex = 4
        '
        'p_Logo
        '
        Me.p_Logo.Dock = System.Windows.Forms.DockStyle.Left
        Me.p_Logo.Image = CType(resources.GetObject("p_Logo.Image"), System.Drawing.Image)
        Me.p_Logo.Location = New System.Drawing.Point(0, 0)
        Me.p_Logo.Name = "p_Logo"
        Me.p_Logo.Size = New System.Drawing.Size(94, 87)
        Me.p_Logo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.p_Logo.TabIndex = 1
        Me.p_Logo.TabStop = False
        '
        'lab_Title
        '
        Me.lab_Title.AutoSize = True
        Me.lab_Title.Font = New System.Drawing.Font("微软雅黑", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lab_Title.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lab_Title.Location = New System.Drawing.Point(99, 12)
        Me.lab_Title.Name = "lab_Title"
        Me.lab_Title.Size = New System.Drawing.Size(220, 64)
        Me.lab_Title.TabIndex = 0
        Me.lab_Title.Text = "系统升级"
        '
        'frm_Update
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Red
        Me.CancelButton = Me.butt_quit
        Me.ClientSize = New System.Drawing.Size(644, 445)
        Me.Controls.Add(Me.p_All)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_Update"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "升级"
        Me.p_All.ResumeLayout(False)
        Me.p_All.PerformLayout()
        Me.p_Title.ResumeLayout(False)
        Me.p_bottom.ResumeLayout(False)
        Me.p_Gzt.ResumeLayout(False)
        Me.p_Gzt.PerformLayout()
        Me.p_Top.ResumeLayout(False)
        Me.p_Top.PerformLayout()
        CType(Me.p_Logo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents p_All As System.Windows.Forms.Panel
    Friend WithEvents p_Top As System.Windows.Forms.Panel
    Friend WithEvents p_Logo As System.Windows.Forms.PictureBox
    Friend WithEvents lab_Title As System.Windows.Forms.Label
    Friend WithEvents p_bottom As System.Windows.Forms.Panel
    Friend WithEvents butt_Yes As System.Windows.Forms.Button
    Friend WithEvents butt_quit As System.Windows.Forms.Button
    Friend WithEvents p_Title As System.Windows.Forms.Panel
    Friend WithEvents lab_Sm As System.Windows.Forms.Label
    Friend WithEvents text_Log As System.Windows.Forms.TextBox
    Friend WithEvents Gzt As System.Windows.Forms.ProgressBar
    Friend WithEvents lab_Bfb As System.Windows.Forms.Label
    Friend WithEvents p_Gzt As System.Windows.Forms.Panel

End Class
