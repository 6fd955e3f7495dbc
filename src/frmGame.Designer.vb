<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGame
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGame))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.GameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuNew = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.MenuPause = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuScreenMode = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.MenuDifficulty = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuDifficultyEasy = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuDifficultyNorm = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuDifficultyHard = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuSettingsPlayMusic = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuSettingsPlaySounds = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuSettingsSaveHighScores = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.MenuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuGameInstructions = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.PlayField = New System.Windows.Forms.PictureBox
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PlayField, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GameToolStripMenuItem, Me.MenuHelp})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(506, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'GameToolStripMenuItem
        '
        Me.GameToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuNew, Me.ToolStripSeparator1, Me.MenuPause, Me.MenuScreenMode, Me.ToolStripSeparator2, Me.MenuDifficulty, Me.MenuSettings, Me.ToolStripSeparator3, Me.MenuExit})
        Me.GameToolStripMenuItem.Name = "GameToolStripMenuItem"
        Me.GameToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        Me.GameToolStripMenuItem.Text = "Game"
        '
        'MenuNew
        '
        Me.MenuNew.Name = "MenuNew"
        Me.MenuNew.ShortcutKeys = System.Windows.Forms.Keys.F1
        Me.MenuNew.Size = New System.Drawing.Size(185, 22)
        Me.MenuNew.Text = "Start New ..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(182, 6)
        '
        'MenuPause
        '
        Me.MenuPause.Enabled = False
        Me.MenuPause.Name = "MenuPause"
        Me.MenuPause.ShortcutKeys = System.Windows.Forms.Keys.F2
        Me.MenuPause.Size = New System.Drawing.Size(185, 22)
        Me.MenuPause.Text = "Pause"
        '
        'MenuScreenMode
        '
        Me.MenuScreenMode.Name = "MenuScreenMode"
        Me.MenuScreenMode.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.MenuScreenMode.Size = New System.Drawing.Size(185, 22)
        Me.MenuScreenMode.Text = "Full Screen Mode"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(182, 6)
        '
        'MenuDifficulty
        '
        Me.MenuDifficulty.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuDifficultyEasy, Me.MenuDifficultyNorm, Me.MenuDifficultyHard})
        Me.MenuDifficulty.Name = "MenuDifficulty"
        Me.MenuDifficulty.Size = New System.Drawing.Size(185, 22)
        Me.MenuDifficulty.Text = "Difficulty"
        '
        'MenuDifficultyEasy
        '
        Me.MenuDifficultyEasy.Name = "MenuDifficultyEasy"
        Me.MenuDifficultyEasy.Size = New System.Drawing.Size(123, 22)
        Me.MenuDifficultyEasy.Text = "Easy ..."
        '
        'MenuDifficultyNorm
        '
        Me.MenuDifficultyNorm.Checked = True
        Me.MenuDifficultyNorm.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MenuDifficultyNorm.Name = "MenuDifficultyNorm"
        Me.MenuDifficultyNorm.Size = New System.Drawing.Size(123, 22)
        Me.MenuDifficultyNorm.Text = "Normal"
        '
        'MenuDifficultyHard
        '
        Me.MenuDifficultyHard.Name = "MenuDifficultyHard"
        Me.MenuDifficultyHard.Size = New System.Drawing.Size(123, 22)
        Me.MenuDifficultyHard.Text = "Hard"
        '
        'MenuSettings
        '
        Me.MenuSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuSettingsPlayMusic, Me.MenuSettingsPlaySounds, Me.MenuSettingsSaveHighScores})
        Me.MenuSettings.Name = "MenuSettings"
        Me.MenuSettings.Size = New System.Drawing.Size(185, 22)
        Me.MenuSettings.Text = "Settings"
        '
        'MenuSettingsPlayMusic
        '
        Me.MenuSettingsPlayMusic.Checked = True
        Me.MenuSettingsPlayMusic.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MenuSettingsPlayMusic.Name = "MenuSettingsPlayMusic"
        Me.MenuSettingsPlayMusic.Size = New System.Drawing.Size(168, 22)
        Me.MenuSettingsPlayMusic.Text = "Play Music ..."
        '
        'MenuSettingsPlaySounds
        '
        Me.MenuSettingsPlaySounds.Checked = True
        Me.MenuSettingsPlaySounds.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MenuSettingsPlaySounds.Name = "MenuSettingsPlaySounds"
        Me.MenuSettingsPlaySounds.Size = New System.Drawing.Size(168, 22)
        Me.MenuSettingsPlaySounds.Text = "Play Sounds"
        '
        'MenuSettingsSaveHighScores
        '
        Me.MenuSettingsSaveHighScores.Checked = True
        Me.MenuSettingsSaveHighScores.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MenuSettingsSaveHighScores.Name = "MenuSettingsSaveHighScores"
        Me.MenuSettingsSaveHighScores.Size = New System.Drawing.Size(168, 22)
        Me.MenuSettingsSaveHighScores.Text = "Save High Scores"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(182, 6)
        '
        'MenuExit
        '
        Me.MenuExit.Name = "MenuExit"
        Me.MenuExit.Size = New System.Drawing.Size(185, 22)
        Me.MenuExit.Text = "Exit ..."
        '
        'MenuHelp
        '
        Me.MenuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuGameInstructions, Me.MenuAbout})
        Me.MenuHelp.Name = "MenuHelp"
        Me.MenuHelp.Size = New System.Drawing.Size(40, 20)
        Me.MenuHelp.Text = "Help"
        '
        'MenuGameInstructions
        '
        Me.MenuGameInstructions.Name = "MenuGameInstructions"
        Me.MenuGameInstructions.Size = New System.Drawing.Size(172, 22)
        Me.MenuGameInstructions.Text = "Game Instructions"
        '
        'MenuAbout
        '
        Me.MenuAbout.Name = "MenuAbout"
        Me.MenuAbout.Size = New System.Drawing.Size(172, 22)
        Me.MenuAbout.Text = "About ..."
        '
        'PlayField
        '
        Me.PlayField.Location = New System.Drawing.Point(1, 24)
        Me.PlayField.Name = "PlayField"
        Me.PlayField.Size = New System.Drawing.Size(505, 505)
        Me.PlayField.TabIndex = 1
        Me.PlayField.TabStop = False
        '
        'frmGame
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Navy
        Me.ClientSize = New System.Drawing.Size(506, 528)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.PlayField)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(2000, 2000)
        Me.Name = "frmGame"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tetris "
        Me.TransparencyKey = System.Drawing.Color.Blue
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PlayField, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents GameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuPause As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuDifficulty As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuDifficultyEasy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuDifficultyNorm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuDifficultyHard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSettingsPlayMusic As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSettingsPlaySounds As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSettingsSaveHighScores As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuGameInstructions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PlayField As System.Windows.Forms.PictureBox
    Friend WithEvents MenuScreenMode As System.Windows.Forms.ToolStripMenuItem

End Class
