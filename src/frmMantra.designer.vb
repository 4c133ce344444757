<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMantra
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMantra))
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.cbVoice = New System.Windows.Forms.ComboBox()
        Me.tbRepeat = New System.Windows.Forms.TextBox()
        Me.btnChant = New Mantra.frmMantra.MyButton()
        Me.btnStop = New Mantra.frmMantra.MyButton()
        Me.tmrPause = New System.Windows.Forms.Timer(Me.components)
        Me.picFrame = New Mantra.frmMantra.MyPictureBox()
        Me.picDeity = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New Mantra.frmMantra.MyPanel()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.MyPanel1 = New Mantra.frmMantra.MyPanel()
        Me.utbVolume = New Infragistics.Win.UltraWinEditors.UltraTrackBar()
        Me.UltraToolTipManager1 = New Infragistics.Win.UltraWinToolTip.UltraToolTipManager(Me.components)
        Me.utbChantingSpeed = New Infragistics.Win.UltraWinEditors.UltraTrackBar()
        Me.lblMantra = New Infragistics.Win.Misc.UltraLabel()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFrame, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDeity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.utbVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.utbChantingSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(1180, 708)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'cbVoice
        '
        Me.cbVoice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbVoice.FormattingEnabled = True
        Me.cbVoice.Items.AddRange(New Object() {"Anna", "David", "Hazel", "Mei-Ling", "Sam", "Samantha", "Sin-Ji", "Tian-Tian", "Zira"})
        Me.cbVoice.Location = New System.Drawing.Point(12, 675)
        Me.cbVoice.Name = "cbVoice"
        Me.cbVoice.Size = New System.Drawing.Size(121, 21)
        Me.cbVoice.TabIndex = 1
        '
        'tbRepeat
        '
        Me.tbRepeat.Location = New System.Drawing.Point(140, 675)
        Me.tbRepeat.Name = "tbRepeat"
        Me.tbRepeat.Size = New System.Drawing.Size(47, 20)
        Me.tbRepeat.TabIndex = 2
        Me.tbRepeat.Text = "1"
        Me.tbRepeat.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnChant
        '
        Me.btnChant.BackColor = System.Drawing.Color.Transparent
        Me.btnChant.Location = New System.Drawing.Point(410, 673)
        Me.btnChant.Name = "btnChant"
        Me.btnChant.Size = New System.Drawing.Size(75, 23)
        Me.btnChant.TabIndex = 6
        Me.btnChant.Text = "Chant"
        Me.btnChant.UseVisualStyleBackColor = False
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Location = New System.Drawing.Point(490, 673)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 7
        Me.btnStop.Text = "Stop"
        '
        'picFrame
        '
        Me.picFrame.BackColor = System.Drawing.Color.Transparent
        Me.picFrame.Image = CType(resources.GetObject("picFrame.Image"), System.Drawing.Image)
        Me.picFrame.Location = New System.Drawing.Point(442, 12)
        Me.picFrame.Name = "picFrame"
        Me.picFrame.Size = New System.Drawing.Size(300, 400)
        Me.picFrame.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picFrame.TabIndex = 8
        Me.picFrame.TabStop = False
        '
        'picDeity
        '
        Me.picDeity.Location = New System.Drawing.Point(491, 54)
        Me.picDeity.Name = "picDeity"
        Me.picDeity.Size = New System.Drawing.Size(200, 312)
        Me.picDeity.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picDeity.TabIndex = 9
        Me.picDeity.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Location = New System.Drawing.Point(12, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(422, 400)
        Me.Panel1.TabIndex = 10
        '
        'lblCount
        '
        Me.lblCount.AutoSize = True
        Me.lblCount.BackColor = System.Drawing.Color.Transparent
        Me.lblCount.Location = New System.Drawing.Point(1133, 678)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(0, 13)
        Me.lblCount.TabIndex = 12
        Me.lblCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MyPanel1
        '
        Me.MyPanel1.AutoScroll = True
        Me.MyPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MyPanel1.Location = New System.Drawing.Point(748, 12)
        Me.MyPanel1.Name = "MyPanel1"
        Me.MyPanel1.Size = New System.Drawing.Size(420, 400)
        Me.MyPanel1.TabIndex = 14
        '
        'utbVolume
        '
        Appearance2.BackColor = System.Drawing.Color.Transparent
        Appearance2.BackColor2 = System.Drawing.Color.Transparent
        Appearance2.BackColorAlpha = Infragistics.Win.Alpha.Transparent
        Me.utbVolume.Appearance = Appearance2
        Me.utbVolume.AutoSize = False
        Me.utbVolume.BackColor = System.Drawing.Color.Transparent
        Me.utbVolume.BackColorInternal = System.Drawing.Color.Transparent
        Me.utbVolume.Location = New System.Drawing.Point(193, 673)
        Me.utbVolume.Name = "utbVolume"
        Me.utbVolume.Size = New System.Drawing.Size(108, 22)
        Me.utbVolume.TabIndex = 16
        '
        'UltraToolTipManager1
        '
        Me.UltraToolTipManager1.ContainingControl = Me
        '
        'utbChantingSpeed
        '
        Appearance1.BackColor = System.Drawing.Color.Transparent
        Appearance1.BackColor2 = System.Drawing.Color.Transparent
        Appearance1.BackColorAlpha = Infragistics.Win.Alpha.Transparent
        Me.utbChantingSpeed.Appearance = Appearance1
        Me.utbChantingSpeed.AutoSize = False
        Me.utbChantingSpeed.BackColor = System.Drawing.Color.Transparent
        Me.utbChantingSpeed.BackColorInternal = System.Drawing.Color.Transparent
        Me.utbChantingSpeed.Location = New System.Drawing.Point(296, 673)
        Me.utbChantingSpeed.MinValue = -10
        Me.utbChantingSpeed.Name = "utbChantingSpeed"
        Me.utbChantingSpeed.Size = New System.Drawing.Size(108, 22)
        Me.utbChantingSpeed.TabIndex = 17
        '
        'lblMantra
        '
        Appearance3.AlphaLevel = CType(128, Short)
        Appearance3.BackColor = System.Drawing.Color.Black
        Appearance3.BackColor2 = System.Drawing.Color.Black
        Appearance3.BackColorAlpha = Infragistics.Win.Alpha.Transparent
        Appearance3.ForeColor = System.Drawing.Color.Cyan
        Appearance3.ForegroundAlpha = Infragistics.Win.Alpha.UseAlphaLevel
        Appearance3.TextHAlignAsString = "Center"
        Appearance3.TextVAlignAsString = "Middle"
        Me.lblMantra.Appearance = Appearance3
        Me.lblMantra.BorderStyleInner = Infragistics.Win.UIElementBorderStyle.None
        Me.lblMantra.BorderStyleOuter = Infragistics.Win.UIElementBorderStyle.Rounded4Thick
        Me.lblMantra.Font = New System.Drawing.Font("Arial", 28.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMantra.Location = New System.Drawing.Point(12, 418)
        Me.lblMantra.Name = "lblMantra"
        Me.lblMantra.Size = New System.Drawing.Size(1156, 251)
        Me.lblMantra.TabIndex = 19
        '
        'frmMantra
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1180, 708)
        Me.Controls.Add(Me.lblMantra)
        Me.Controls.Add(Me.utbChantingSpeed)
        Me.Controls.Add(Me.utbVolume)
        Me.Controls.Add(Me.MyPanel1)
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.picDeity)
        Me.Controls.Add(Me.picFrame)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnChant)
        Me.Controls.Add(Me.tbRepeat)
        Me.Controls.Add(Me.cbVoice)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMantra"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Mantra"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFrame, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDeity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.utbVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.utbChantingSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cbVoice As System.Windows.Forms.ComboBox
    Friend WithEvents tbRepeat As System.Windows.Forms.TextBox
    Friend WithEvents btnChant As New Mantra.frmMantra.MyButton
    Friend WithEvents btnStop As New Mantra.frmMantra.MyButton
    Friend WithEvents tmrPause As System.Windows.Forms.Timer
    Friend WithEvents picFrame As Mantra.frmMantra.MyPictureBox
    Friend WithEvents picDeity As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As Mantra.frmMantra.MyPanel
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents MyPanel1 As Mantra.frmMantra.MyPanel
    Friend WithEvents utbVolume As Infragistics.Win.UltraWinEditors.UltraTrackBar
    Friend WithEvents UltraToolTipManager1 As Infragistics.Win.UltraWinToolTip.UltraToolTipManager
    Friend WithEvents utbChantingSpeed As Infragistics.Win.UltraWinEditors.UltraTrackBar
    Friend WithEvents lblMantra As Infragistics.Win.Misc.UltraLabel

End Class
