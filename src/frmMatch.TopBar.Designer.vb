Imports System.Windows.Forms

Partial Class frmMatch
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlTopDice As Panel
    Friend WithEvents pbTopDie1 As PictureBox
    Friend WithEvents pbPause As PictureBox
    Friend WithEvents lblPauseState As Label
    Friend WithEvents pbResetDelay As PictureBox
    Friend WithEvents lblResetDelayState As Label
    Friend WithEvents pbRetakePhoto As PictureBox
    Friend WithEvents lblRetakePhotoState As Label
    Friend WithEvents pbTopDie2 As PictureBox
    Friend WithEvents pbTopDie3 As PictureBox
    Friend WithEvents pbTopDie4 As PictureBox
    Friend WithEvents pbTopDie5 As PictureBox
    Friend WithEvents pbTopDie6 As PictureBox
    Friend WithEvents tlpMain As TableLayoutPanel
    Friend WithEvents pnlLeftInfo As Panel
    Friend WithEvents boardPanel As BoardPanel
    Friend WithEvents lvMoves As ListView
    Friend WithEvents colMoveNo As ColumnHeader
    Friend WithEvents colGameNo As ColumnHeader
    Friend WithEvents ColBlanc As ColumnHeader
    Friend WithEvents ColNoir As ColumnHeader
    Friend WithEvents colSpecial As ColumnHeader
    Friend WithEvents colState As ColumnHeader
    Friend WithEvents pnStatus As Panel
    Friend WithEvents lblStatusMessage As Label
    Friend WithEvents lblCurrentPlayer As Label
    Friend WithEvents lblAutosave As Label
    Friend WithEvents lblPhotoStatus As Label
    Friend WithEvents statusStripMain As StatusStrip
    Friend WithEvents tslblStatusMessage As ToolStripStatusLabel
    Friend WithEvents tslblCurrentPlayer As ToolStripStatusLabel
    Friend WithEvents tslblAutosave As ToolStripStatusLabel
    Friend WithEvents tslblError As ToolStripStatusLabel
    Friend WithEvents lblJoueur1 As Label
    Friend WithEvents txtXGID As TextBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents pnlClockWhite As Panel
    Friend WithEvents lblWhiteClock As Label
    Friend WithEvents lblWhiteDelay As Label
    Friend WithEvents lblWhiteTitle As Label
    Friend WithEvents lblWhiteMain As Label
    Friend WithEvents lblWhiteDelayTitle As Label
    Friend WithEvents pnlClockBlack As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents lblBlackTitle As Label
    Friend WithEvents lblBlackMain As Label
    Friend WithEvents lblBlackDelay As Label
    Friend WithEvents tmrClock As Timer
    Friend WithEvents Menu As MenuStrip
    Friend WithEvents FichierToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EtalonnageToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AideToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NouveauMatchToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents QuitterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChargerXGIDToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GenererXGIDToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AideToolStripMenuItem1 As ToolStripMenuItem
End Class
