Partial Friend Class TrialForm
    Inherits System.Windows.Forms.Form


#Region " Controls "

    'warning: do not remove the following line, or the form designer will stop working!
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
        Friend WithEvents TrialLabel As System.Windows.Forms.Label
    Friend WithEvents TrialProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBlinkTimer As System.Windows.Forms.Timer
        Friend WithEvents ContinueTrialButton As System.Windows.Forms.Button
        Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox

#End Region

#Region " Dispose "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Component Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(TrialForm))
            Me.PictureBox1 = New System.Windows.Forms.PictureBox()
            Me.PictureBox2 = New System.Windows.Forms.PictureBox()
            Me.PictureBox3 = New System.Windows.Forms.PictureBox()
            Me.TrialProgress = New System.Windows.Forms.ProgressBar()
            Me.VersionLabel = New System.Windows.Forms.Label()
            Me.TrialLabel = New System.Windows.Forms.Label()
            Me.ProgressBlinkTimer = New System.Windows.Forms.Timer()
            Me.ContinueTrialButton = New System.Windows.Forms.Button()
            '
            'PictureBox1
            '
            Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
            Me.PictureBox1.Size = New System.Drawing.Size(553, 111)
            '
            'PictureBox2
            '
            Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
            Me.PictureBox2.Location = New System.Drawing.Point(0, 110)
            Me.PictureBox2.Size = New System.Drawing.Size(459, 192)
            '
            'PictureBox3
            '
            Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
            Me.PictureBox3.Location = New System.Drawing.Point(456, 110)
            Me.PictureBox3.Size = New System.Drawing.Size(99, 192)
            '
            'TrialProgress
            '
            Me.TrialProgress.Location = New System.Drawing.Point(12, 246)
            Me.TrialProgress.Maximum = 720
            Me.TrialProgress.Size = New System.Drawing.Size(291, 15)
            '
            'VersionLabel
            '
            Me.VersionLabel.ForeColor = System.Drawing.Color.Teal
            Me.VersionLabel.Location = New System.Drawing.Point(6, 96)
            Me.VersionLabel.Size = New System.Drawing.Size(120, 18)
            Me.VersionLabel.Text = "Version 1.4.5000.3"
            '
            'TrialLabel
            '
            Me.TrialLabel.ForeColor = System.Drawing.Color.Lime
            Me.TrialLabel.Location = New System.Drawing.Point(9, 267)
            Me.TrialLabel.Size = New System.Drawing.Size(210, 30)
            Me.TrialLabel.Text = "Your free, 30-day trial starts today.  Contact us if you need any assistance."
            Me.TrialLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
            '
            'ContinueTrialButton
            '
            Me.ContinueTrialButton.Location = New System.Drawing.Point(222, 270)
            Me.ContinueTrialButton.Size = New System.Drawing.Size(84, 24)
            Me.ContinueTrialButton.Text = "Continue"
            '
            'TrialForm
            '
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
            Me.BackColor = System.Drawing.Color.Black
            Me.ClientSize = New System.Drawing.Size(312, 302)
            Me.Controls.Add(Me.ContinueTrialButton)
            Me.Controls.Add(Me.VersionLabel)
            Me.Controls.Add(Me.TrialLabel)
            Me.Controls.Add(Me.TrialProgress)
            Me.Controls.Add(Me.PictureBox3)
            Me.Controls.Add(Me.PictureBox2)
            Me.Controls.Add(Me.PictureBox1)
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Text = "Free 30-Day Trial of GPS.NET"

        End Sub

#End Region

End Class
