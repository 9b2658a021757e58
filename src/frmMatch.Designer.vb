Partial Class frmMatch
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmMatch))
        pnlTopDice = New Panel()
        PbAbandon = New PictureBox()
        Label2 = New Label()
        pbRetakePhoto = New PictureBox()
        pbResetDelay = New PictureBox()
        lblRetakePhotoState = New Label()
        lblResetDelayState = New Label()
        pbPause = New PictureBox()
        lblPauseState = New Label()
        pnlClockBlack = New Panel()
        Label1 = New Label()
        lblBlackTitle = New Label()
        lblBlackMain = New Label()
        lblBlackDelay = New Label()
        pnlClockWhite = New Panel()
        lblWhiteClock = New Label()
        lblWhiteTitle = New Label()
        lblWhiteMain = New Label()
        lblWhiteDelay = New Label()
        pbTopDie1 = New PictureBox()
        pbTopDie2 = New PictureBox()
        pbTopDie3 = New PictureBox()
        pbTopDie4 = New PictureBox()
        pbTopDie5 = New PictureBox()
        pbTopDie6 = New PictureBox()
        lblJoueur1 = New Label()
        tlpMain = New TableLayoutPanel()
        pnlLeftInfo = New Panel()
        txtXGID = New TextBox()
        boardPanel = New BoardPanel()
        TableLayoutPanel1 = New TableLayoutPanel()
        lvMoves = New ListView()
        colMoveNo = New ColumnHeader()
        colGameNo = New ColumnHeader()
        ColBlanc = New ColumnHeader()
        ColNoir = New ColumnHeader()
        colSpecial = New ColumnHeader()
        colState = New ColumnHeader()
        pnStatus = New Panel()
        lblStatusMessage = New Label()
        lblCurrentPlayer = New Label()
        lblAutosave = New Label()
        lblPhotoStatus = New Label()
        statusStripMain = New StatusStrip()
        tslblStatusMessage = New ToolStripStatusLabel()
        tslblCurrentPlayer = New ToolStripStatusLabel()
        tslblAutosave = New ToolStripStatusLabel()
        tslblError = New ToolStripStatusLabel()
        tmrClock = New Timer(components)
        Menu = New MenuStrip()
        FichierToolStripMenuItem = New ToolStripMenuItem()
        NouveauMatchToolStripMenuItem = New ToolStripMenuItem()
        QuitterToolStripMenuItem = New ToolStripMenuItem()
        EtalonnageToolStripMenuItem = New ToolStripMenuItem()
        AideToolStripMenuItem = New ToolStripMenuItem()
        ChargerXGIDToolStripMenuItem = New ToolStripMenuItem()
        GenererXGIDToolStripMenuItem = New ToolStripMenuItem()
        AideToolStripMenuItem1 = New ToolStripMenuItem()
        AideÀUtilisationToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        AProposDeTranscriptionToolStripMenuItem = New ToolStripMenuItem()
        EtalonagePlateauToolStripMenuItem = New ToolStripMenuItem()
        pnlTopDice.SuspendLayout()
        CType(PbAbandon, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbRetakePhoto, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbResetDelay, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbPause, ComponentModel.ISupportInitialize).BeginInit()
        pnlClockBlack.SuspendLayout()
        pnlClockWhite.SuspendLayout()
        CType(pbTopDie1, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbTopDie2, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbTopDie3, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbTopDie4, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbTopDie5, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbTopDie6, ComponentModel.ISupportInitialize).BeginInit()
        tlpMain.SuspendLayout()
        pnlLeftInfo.SuspendLayout()
        boardPanel.SuspendLayout()
        TableLayoutPanel1.SuspendLayout()
        pnStatus.SuspendLayout()
        statusStripMain.SuspendLayout()
        Menu.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlTopDice
        ' 
        pnlTopDice.Controls.Add(PbAbandon)
        pnlTopDice.Controls.Add(Label2)
        pnlTopDice.Controls.Add(pbRetakePhoto)
        pnlTopDice.Controls.Add(pbResetDelay)
        pnlTopDice.Controls.Add(lblRetakePhotoState)
        pnlTopDice.Controls.Add(lblResetDelayState)
        pnlTopDice.Controls.Add(pbPause)
        pnlTopDice.Controls.Add(lblPauseState)
        pnlTopDice.Controls.Add(pnlClockBlack)
        pnlTopDice.Controls.Add(pnlClockWhite)
        pnlTopDice.Controls.Add(pbTopDie1)
        pnlTopDice.Controls.Add(pbTopDie2)
        pnlTopDice.Controls.Add(pbTopDie3)
        pnlTopDice.Controls.Add(pbTopDie4)
        pnlTopDice.Controls.Add(pbTopDie5)
        pnlTopDice.Controls.Add(pbTopDie6)
        pnlTopDice.Dock = DockStyle.Top
        pnlTopDice.Location = New Point(0, 24)
        pnlTopDice.Name = "pnlTopDice"
        pnlTopDice.Padding = New Padding(4)
        pnlTopDice.Size = New Size(1400, 108)
        pnlTopDice.TabIndex = 0
        ' 
        ' PbAbandon
        ' 
        PbAbandon.Cursor = Cursors.Hand
        PbAbandon.Image = CType(resources.GetObject("PbAbandon.Image"), Image)
        PbAbandon.Location = New Point(561, 56)
        PbAbandon.Name = "PbAbandon"
        PbAbandon.Size = New Size(40, 40)
        PbAbandon.SizeMode = PictureBoxSizeMode.Zoom
        PbAbandon.TabIndex = 27
        PbAbandon.TabStop = False
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Cursor = Cursors.Hand
        Label2.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        Label2.Location = New Point(603, 72)
        Label2.Name = "Label2"
        Label2.Size = New Size(78, DilatationDifferenceReferenceLogo)
        Label2.TabIndex = LongueurPositionXgid
        Label2.Text = "  Abandon"
        ' 
        ' pbRetakePhoto
        ' 
        pbRetakePhoto.Cursor = Cursors.Hand
        pbRetakePhoto.Image = My.Resources.Resources.App_Photo
        pbRetakePhoto.Location = New Point(972, 57)
        pbRetakePhoto.Name = "pbRetakePhoto"
        pbRetakePhoto.Size = New Size(40, 40)
        pbRetakePhoto.SizeMode = PictureBoxSizeMode.Zoom
        pbRetakePhoto.TabIndex = 24
        pbRetakePhoto.TabStop = False
        ' 
        ' pbResetDelay
        ' 
        pbResetDelay.Cursor = Cursors.Hand
        pbResetDelay.Image = CType(resources.GetObject("pbResetDelay.Image"), Image)
        pbResetDelay.Location = New Point(821, 57)
        pbResetDelay.Name = "pbResetDelay"
        pbResetDelay.Size = New Size(40, 40)
        pbResetDelay.SizeMode = PictureBoxSizeMode.Zoom
        pbResetDelay.TabIndex = TailleFenetreDesMinimale
        pbResetDelay.TabStop = False
        ' 
        ' lblRetakePhotoState
        ' 
        lblRetakePhotoState.AutoSize = True
        lblRetakePhotoState.Cursor = Cursors.Hand
        lblRetakePhotoState.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        lblRetakePhotoState.Location = New Point(1014, 72)
        lblRetakePhotoState.Name = "lblRetakePhotoState"
        lblRetakePhotoState.Size = New Size(57, DilatationDifferenceReferenceLogo)
        lblRetakePhotoState.TabIndex = 25
        lblRetakePhotoState.Text = "  Photo"
        ' 
        ' lblResetDelayState
        ' 
        lblResetDelayState.AutoSize = True
        lblResetDelayState.Cursor = Cursors.Hand
        lblResetDelayState.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        lblResetDelayState.Location = New Point(863, 72)
        lblResetDelayState.Name = "lblResetDelayState"
        lblResetDelayState.Size = New Size(93, DilatationDifferenceReferenceLogo)
        lblResetDelayState.TabIndex = 23
        lblResetDelayState.Text = "  RéInit Délai"
        ' 
        ' pbPause
        ' 
        pbPause.Cursor = Cursors.Hand
        pbPause.Image = My.Resources.Resources.icnPause
        pbPause.Location = New Point(694, 57)
        pbPause.Name = "pbPause"
        pbPause.Size = New Size(40, 40)
        pbPause.SizeMode = PictureBoxSizeMode.Zoom
        pbPause.TabIndex = 20
        pbPause.TabStop = False
        ' 
        ' lblPauseState
        ' 
        lblPauseState.AutoSize = True
        lblPauseState.Cursor = Cursors.Hand
        lblPauseState.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        lblPauseState.Location = New Point(737, 72)
        lblPauseState.Name = "lblPauseState"
        lblPauseState.Size = New Size(56, DilatationDifferenceReferenceLogo)
        lblPauseState.TabIndex = 22
        lblPauseState.Text = "  Pause"
        ' 
        ' pnlClockBlack
        ' 
        pnlClockBlack.BackColor = Color.FromArgb(CByte(58), CByte(58), CByte(58))
        pnlClockBlack.Controls.Add(Label1)
        pnlClockBlack.Controls.Add(lblBlackTitle)
        pnlClockBlack.Controls.Add(lblBlackMain)
        pnlClockBlack.Controls.Add(lblBlackDelay)
        pnlClockBlack.Location = New Point(1107, 4)
        pnlClockBlack.Name = "pnlClockBlack"
        pnlClockBlack.Size = New Size(WM_SYSKEYDOWN_LL, MinimumPixelsCouleurUniqueDepart)
        pnlClockBlack.TabIndex = 6
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("Segoe UI", 32F, FontStyle.Bold)
        Label1.ForeColor = Color.Bisque
        Label1.Location = New Point(VK_MENU, 28)
        Label1.Name = "Label1"
        Label1.Size = New Size(0, 59)
        Label1.TabIndex = 1
        ' 
        ' lblBlackTitle
        ' 
        lblBlackTitle.AutoSize = True
        lblBlackTitle.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        lblBlackTitle.ForeColor = Color.Wheat
        lblBlackTitle.Location = New Point(12, 4)
        lblBlackTitle.Name = "lblBlackTitle"
        lblBlackTitle.Size = New Size(44, DilatationDifferenceReferenceLogo)
        lblBlackTitle.TabIndex = 0
        lblBlackTitle.Text = "NOIR"
        ' 
        ' lblBlackMain
        ' 
        lblBlackMain.Font = New Font("Segoe UI", 34F, FontStyle.Bold)
        lblBlackMain.ForeColor = Color.Bisque
        lblBlackMain.Location = New Point(VK_MENU, 16)
        lblBlackMain.Name = "lblBlackMain"
        lblBlackMain.Size = New Size(160, SeuilMargeContrasteDames)
        lblBlackMain.TabIndex = 3
        lblBlackMain.Text = "18"
        ' 
        ' lblBlackDelay
        ' 
        lblBlackDelay.AutoSize = True
        lblBlackDelay.Font = New Font("Segoe UI", 24F, FontStyle.Bold)
        lblBlackDelay.ForeColor = Color.Goldenrod
        lblBlackDelay.Location = New Point(201, 52)
        lblBlackDelay.Name = "lblBlackDelay"
        lblBlackDelay.Size = New Size(56, 45)
        lblBlackDelay.TabIndex = 2
        lblBlackDelay.Text = "10"
        ' 
        ' pnlClockWhite
        ' 
        pnlClockWhite.BackColor = Color.FromArgb(CByte(96), CByte(66), CByte(45))
        pnlClockWhite.Controls.Add(lblWhiteClock)
        pnlClockWhite.Controls.Add(lblWhiteTitle)
        pnlClockWhite.Controls.Add(lblWhiteMain)
        pnlClockWhite.Controls.Add(lblWhiteDelay)
        pnlClockWhite.Location = New Point(263, 4)
        pnlClockWhite.Name = "pnlClockWhite"
        pnlClockWhite.Size = New Size(WM_SYSKEYDOWN_LL, MinimumPixelsCouleurUniqueDepart)
        pnlClockWhite.TabIndex = 0
        ' 
        ' lblWhiteClock
        ' 
        lblWhiteClock.AutoSize = True
        lblWhiteClock.Font = New Font("Segoe UI", 32F, FontStyle.Bold)
        lblWhiteClock.ForeColor = Color.Bisque
        lblWhiteClock.Location = New Point(VK_MENU, 28)
        lblWhiteClock.Name = "lblWhiteClock"
        lblWhiteClock.Size = New Size(0, 59)
        lblWhiteClock.TabIndex = 1
        ' 
        ' lblWhiteTitle
        ' 
        lblWhiteTitle.AutoSize = True
        lblWhiteTitle.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        lblWhiteTitle.ForeColor = Color.Wheat
        lblWhiteTitle.Location = New Point(12, 4)
        lblWhiteTitle.Name = "lblWhiteTitle"
        lblWhiteTitle.Size = New Size(55, DilatationDifferenceReferenceLogo)
        lblWhiteTitle.TabIndex = 0
        lblWhiteTitle.Text = "BLANC"
        ' 
        ' lblWhiteMain
        ' 
        lblWhiteMain.Font = New Font("Segoe UI", 34F, FontStyle.Bold)
        lblWhiteMain.ForeColor = Color.Bisque
        lblWhiteMain.Location = New Point(VK_MENU, 16)
        lblWhiteMain.Name = "lblWhiteMain"
        lblWhiteMain.Size = New Size(160, SeuilMargeContrasteDames)
        lblWhiteMain.TabIndex = 3
        lblWhiteMain.Text = "18"
        ' 
        ' lblWhiteDelay
        ' 
        lblWhiteDelay.AutoSize = True
        lblWhiteDelay.Font = New Font("Segoe UI", 24F, FontStyle.Bold)
        lblWhiteDelay.ForeColor = Color.Goldenrod
        lblWhiteDelay.Location = New Point(201, 52)
        lblWhiteDelay.Name = "lblWhiteDelay"
        lblWhiteDelay.Size = New Size(56, 45)
        lblWhiteDelay.TabIndex = 2
        lblWhiteDelay.Text = "10"
        ' 
        ' pbTopDie1
        ' 
        pbTopDie1.Image = My.Resources.Resources._1Rouge
        pbTopDie1.Location = New Point(661, 3)
        pbTopDie1.Name = "pbTopDie1"
        pbTopDie1.Size = New Size(48, 48)
        pbTopDie1.SizeMode = PictureBoxSizeMode.StretchImage
        pbTopDie1.TabIndex = 0
        pbTopDie1.TabStop = False
        ' 
        ' pbTopDie2
        ' 
        pbTopDie2.Image = My.Resources.Resources._2Rouge
        pbTopDie2.Location = New Point(715, 4)
        pbTopDie2.Name = "pbTopDie2"
        pbTopDie2.Size = New Size(48, 48)
        pbTopDie2.SizeMode = PictureBoxSizeMode.StretchImage
        pbTopDie2.TabIndex = 1
        pbTopDie2.TabStop = False
        ' 
        ' pbTopDie3
        ' 
        pbTopDie3.Image = My.Resources.Resources._3Rouge
        pbTopDie3.Location = New Point(769, 4)
        pbTopDie3.Name = "pbTopDie3"
        pbTopDie3.Size = New Size(48, 48)
        pbTopDie3.SizeMode = PictureBoxSizeMode.StretchImage
        pbTopDie3.TabIndex = 2
        pbTopDie3.TabStop = False
        ' 
        ' pbTopDie4
        ' 
        pbTopDie4.Image = My.Resources.Resources._4Rouge
        pbTopDie4.Location = New Point(823, 4)
        pbTopDie4.Name = "pbTopDie4"
        pbTopDie4.Size = New Size(48, 48)
        pbTopDie4.SizeMode = PictureBoxSizeMode.StretchImage
        pbTopDie4.TabIndex = 3
        pbTopDie4.TabStop = False
        ' 
        ' pbTopDie5
        ' 
        pbTopDie5.Image = My.Resources.Resources._5Rouge
        pbTopDie5.Location = New Point(877, 4)
        pbTopDie5.Name = "pbTopDie5"
        pbTopDie5.Size = New Size(48, 48)
        pbTopDie5.SizeMode = PictureBoxSizeMode.StretchImage
        pbTopDie5.TabIndex = 4
        pbTopDie5.TabStop = False
        ' 
        ' pbTopDie6
        ' 
        pbTopDie6.Image = My.Resources.Resources._6Rouge
        pbTopDie6.Location = New Point(933, 3)
        pbTopDie6.Name = "pbTopDie6"
        pbTopDie6.Size = New Size(48, 48)
        pbTopDie6.SizeMode = PictureBoxSizeMode.StretchImage
        pbTopDie6.TabIndex = 5
        pbTopDie6.TabStop = False
        ' 
        ' lblJoueur1
        ' 
        lblJoueur1.AutoSize = True
        lblJoueur1.Location = New Point(533, 0)
        lblJoueur1.Name = "lblJoueur1"
        lblJoueur1.Size = New Size(0, PasAngleModeleVideau)
        lblJoueur1.TabIndex = 8
        lblJoueur1.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' tlpMain
        ' 
        tlpMain.ColumnCount = 3
        tlpMain.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, LargeurZoneNotificationMin))
        tlpMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        tlpMain.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 430F))
        tlpMain.Controls.Add(pnlLeftInfo, 0, 0)
        tlpMain.Controls.Add(boardPanel, 1, 0)
        tlpMain.Controls.Add(TableLayoutPanel1, 2, 0)
        tlpMain.Dock = DockStyle.Fill
        tlpMain.Location = New Point(0, 132)
        tlpMain.Name = "tlpMain"
        tlpMain.RowCount = 1
        tlpMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        tlpMain.Size = New Size(1400, 686)
        tlpMain.TabIndex = 1
        ' 
        ' pnlLeftInfo
        ' 
        pnlLeftInfo.Controls.Add(txtXGID)
        pnlLeftInfo.Dock = DockStyle.Fill
        pnlLeftInfo.Location = New Point(3, 3)
        pnlLeftInfo.Name = "pnlLeftInfo"
        pnlLeftInfo.Padding = New Padding(6)
        pnlLeftInfo.Size = New Size(254, 680)
        pnlLeftInfo.TabIndex = 0
        ' 
        ' txtXGID
        ' 
        txtXGID.Dock = DockStyle.Top
        txtXGID.Location = New Point(6, 6)
        txtXGID.Name = "txtXGID"
        txtXGID.Size = New Size(242, 23)
        txtXGID.TabIndex = 0
        txtXGID.TabStop = False
        txtXGID.Text = "XGID=aCBCBB--------a-----cbbdb-:1:-1:-1:65:0:0:3:0:10"
        ' 
        ' boardPanel
        ' 
        boardPanel.ActivePlayer = BackgammonTypes.PlayerColor.White
        boardPanel.AffichageInverse = False
        boardPanel.AfficherBoutonsReponseVideau = True
        boardPanel.AlerteJeu = Nothing
        boardPanel.BackColor = Color.SaddleBrown
        boardPanel.BandeauCorrectionCoup = Nothing
        boardPanel.BlackName = "Noir"
        boardPanel.BoardManager = Nothing
        boardPanel.Calibration = Nothing
        boardPanel.CanDouble = False
        boardPanel.Controls.Add(lblJoueur1)
        boardPanel.CouleurEdition = BackgammonTypes.PlayerColor.White
        boardPanel.CubeOwner = "center"
        boardPanel.CubeValue = 1
        boardPanel.CurrentTurn = Nothing
        boardPanel.DesDepart = Nothing
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        boardPanel.DiceOwner = BackgammonTypes.PlayerColor.Aucun
        boardPanel.Dock = DockStyle.Fill
        boardPanel.HighlightPoint = 0
        boardPanel.InspectionMode = False
        boardPanel.Location = New Point(263, 3)
        boardPanel.MatchLength = 0
        boardPanel.ModeAutomatique = False
        boardPanel.ModeEdition = False
        boardPanel.Name = "boardPanel"
        boardPanel.NomEditionBlanc = "Blanc"
        boardPanel.NomEditionNoir = "Noir"
        boardPanel.OffBlack = 0
        boardPanel.OffWhite = 0
        boardPanel.OpeningRoll = True
        boardPanel.PartieCrawford = False
        boardPanel.PhotoPlateau = Nothing
        boardPanel.PointsErreurDepart = Nothing
        boardPanel.RevalidationSurClic = False
        boardPanel.ScoreBlack = 0
        boardPanel.ScoreWhite = 0
        boardPanel.Size = New Size(704, 680)
        boardPanel.TabIndex = 1
        boardPanel.TabStop = True
        boardPanel.VideauErreurDepart = Nothing
        boardPanel.WarningMessage = Nothing
        boardPanel.WhiteName = "Blanc"
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 1
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.Controls.Add(lvMoves, 0, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(973, 3)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(424, 680)
        TableLayoutPanel1.TabIndex = 2
        ' 
        ' lvMoves
        ' 
        lvMoves.Columns.AddRange(New ColumnHeader() {colMoveNo, colGameNo, ColBlanc, ColNoir, colSpecial, colState})
        lvMoves.Dock = DockStyle.Fill
        lvMoves.FullRowSelect = True
        lvMoves.GridLines = True
        lvMoves.Location = New Point(3, 3)
        lvMoves.Name = "lvMoves"
        lvMoves.Size = New Size(418, 674)
        lvMoves.TabIndex = 2
        lvMoves.UseCompatibleStateImageBehavior = False
        lvMoves.View = View.Details
        ' 
        ' colMoveNo
        ' 
        colMoveNo.Text = "#"
        colMoveNo.Width = 25
        ' 
        ' colGameNo
        ' 
        colGameNo.Text = "M."
        colGameNo.Width = 25
        ' 
        ' ColBlanc
        ' 
        ColBlanc.Text = "Blanc"
        ColBlanc.Width = TailleFaisceau
        ' 
        ' ColNoir
        ' 
        ColNoir.Text = "Noir"
        ColNoir.Width = TailleFaisceau
        ' 
        ' colSpecial
        ' 
        colSpecial.Text = "Sp"
        colSpecial.Width = 0
        ' 
        ' colState
        ' 
        colState.Text = "Et"
        colState.Width = EcartGrisChiffresRelatifs
        ' 
        ' pnStatus
        ' 
        pnStatus.Controls.Add(lblStatusMessage)
        pnStatus.Controls.Add(lblCurrentPlayer)
        pnStatus.Controls.Add(lblAutosave)
        pnStatus.Controls.Add(lblPhotoStatus)
        pnStatus.Dock = DockStyle.Fill
        pnStatus.Location = New Point(0, 0)
        pnStatus.Name = "pnStatus"
        pnStatus.Size = New Size(1400, 840)
        pnStatus.TabIndex = 3
        ' 
        ' lblStatusMessage
        ' 
        lblStatusMessage.AutoSize = True
        lblStatusMessage.Location = New Point(8, 8)
        lblStatusMessage.Name = "lblStatusMessage"
        lblStatusMessage.Size = New Size(28, PasAngleModeleVideau)
        lblStatusMessage.TabIndex = 0
        lblStatusMessage.Text = "Prêt"
        ' 
        ' lblCurrentPlayer
        ' 
        lblCurrentPlayer.AutoSize = True
        lblCurrentPlayer.Location = New Point(180, 8)
        lblCurrentPlayer.Name = "lblCurrentPlayer"
        lblCurrentPlayer.Size = New Size(56, PasAngleModeleVideau)
        lblCurrentPlayer.TabIndex = 1
        lblCurrentPlayer.Text = "Joueur : -"
        ' 
        ' lblAutosave
        ' 
        lblAutosave.AutoSize = True
        lblAutosave.Location = New Point(340, 8)
        lblAutosave.Name = "lblAutosave"
        lblAutosave.Size = New Size(QualiteJpegControleDecor, PasAngleModeleVideau)
        lblAutosave.TabIndex = 2
        lblAutosave.Text = "Autosave : off"
        ' 
        ' lblPhotoStatus
        ' 
        lblPhotoStatus.AutoSize = True
        lblPhotoStatus.Location = New Point(500, 8)
        lblPhotoStatus.Name = "lblPhotoStatus"
        lblPhotoStatus.Size = New Size(63, PasAngleModeleVideau)
        lblPhotoStatus.TabIndex = 3
        lblPhotoStatus.Text = "Photo : off"
        ' 
        ' statusStripMain
        ' 
        statusStripMain.Items.AddRange(New ToolStripItem() {tslblStatusMessage, tslblCurrentPlayer, tslblAutosave, tslblError})
        statusStripMain.Location = New Point(0, 818)
        statusStripMain.Name = "statusStripMain"
        statusStripMain.Size = New Size(1400, 22)
        statusStripMain.TabIndex = 2
        ' 
        ' tslblStatusMessage
        ' 
        tslblStatusMessage.Name = "tslblStatusMessage"
        tslblStatusMessage.Size = New Size(28, VK_CONTROL)
        tslblStatusMessage.Text = "Prêt"
        ' 
        ' tslblCurrentPlayer
        ' 
        tslblCurrentPlayer.Name = "tslblCurrentPlayer"
        tslblCurrentPlayer.Size = New Size(56, VK_CONTROL)
        tslblCurrentPlayer.Text = "Joueur : -"
        ' 
        ' tslblAutosave
        ' 
        tslblAutosave.Name = "tslblAutosave"
        tslblAutosave.Size = New Size(QualiteJpegControleDecor, VK_CONTROL)
        tslblAutosave.Text = "Autosave : off"
        ' 
        ' tslblError
        ' 
        tslblError.Name = "tslblError"
        tslblError.Size = New Size(0, VK_CONTROL)
        ' 
        ' tmrClock
        ' 
        tmrClock.Interval = SurfaceMinimaleVideauALaPlace
        ' 
        ' Menu
        ' 
        Menu.Items.AddRange(New ToolStripItem() {FichierToolStripMenuItem, EtalonnageToolStripMenuItem, AideToolStripMenuItem, AideToolStripMenuItem1})
        Menu.Location = New Point(0, 0)
        Menu.Name = "Menu"
        Menu.Size = New Size(1400, 24)
        Menu.TabIndex = 4
        Menu.Text = "MenuStrip1"
        ' 
        ' FichierToolStripMenuItem
        ' 
        FichierToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {NouveauMatchToolStripMenuItem, QuitterToolStripMenuItem})
        FichierToolStripMenuItem.Name = "FichierToolStripMenuItem"
        FichierToolStripMenuItem.Size = New Size(54, 20)
        FichierToolStripMenuItem.Text = "Fichier"
        ' 
        ' NouveauMatchToolStripMenuItem
        ' 
        NouveauMatchToolStripMenuItem.Name = "NouveauMatchToolStripMenuItem"
        NouveauMatchToolStripMenuItem.Size = New Size(159, 22)
        NouveauMatchToolStripMenuItem.Text = "Nouveau Match"
        ' 
        ' QuitterToolStripMenuItem
        ' 
        QuitterToolStripMenuItem.Name = "QuitterToolStripMenuItem"
        QuitterToolStripMenuItem.Size = New Size(159, 22)
        QuitterToolStripMenuItem.Text = "Quitter"
        ' 
        ' EtalonnageToolStripMenuItem
        ' 
        EtalonnageToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {EtalonagePlateauToolStripMenuItem})
        EtalonnageToolStripMenuItem.Name = "EtalonnageToolStripMenuItem"
        EtalonnageToolStripMenuItem.Size = New Size(69, 20)
        EtalonnageToolStripMenuItem.Text = "Calibrage"
        ' 
        ' AideToolStripMenuItem
        ' 
        AideToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ChargerXGIDToolStripMenuItem, GenererXGIDToolStripMenuItem})
        AideToolStripMenuItem.Name = "AideToolStripMenuItem"
        AideToolStripMenuItem.Size = New Size(SeuilMargeContrasteDames, 20)
        AideToolStripMenuItem.Text = "Outils"
        ' 
        ' ChargerXGIDToolStripMenuItem
        ' 
        ChargerXGIDToolStripMenuItem.Name = "ChargerXGIDToolStripMenuItem"
        ChargerXGIDToolStripMenuItem.Size = New Size(145, 22)
        ChargerXGIDToolStripMenuItem.Text = "Charger XGID"
        ' 
        ' GenererXGIDToolStripMenuItem
        ' 
        GenererXGIDToolStripMenuItem.Name = "GenererXGIDToolStripMenuItem"
        GenererXGIDToolStripMenuItem.Size = New Size(145, 22)
        GenererXGIDToolStripMenuItem.Text = "Générer XGID"
        ' 
        ' AideToolStripMenuItem1
        ' 
        AideToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {AideÀUtilisationToolStripMenuItem, ToolStripMenuItem1, ToolStripSeparator1, AProposDeTranscriptionToolStripMenuItem})
        AideToolStripMenuItem1.Name = "AideToolStripMenuItem1"
        AideToolStripMenuItem1.Size = New Size(43, 20)
        AideToolStripMenuItem1.Text = "Aide"
        ' 
        ' AideÀUtilisationToolStripMenuItem
        ' 
        AideÀUtilisationToolStripMenuItem.Name = "AideÀUtilisationToolStripMenuItem"
        AideÀUtilisationToolStripMenuItem.Size = New Size(175, 22)
        AideÀUtilisationToolStripMenuItem.Text = "Aide à Utilisation"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(175, 22)
        ToolStripMenuItem1.Text = "Licence"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(172, 6)
        ' 
        ' AProposDeTranscriptionToolStripMenuItem
        ' 
        AProposDeTranscriptionToolStripMenuItem.Name = "AProposDeTranscriptionToolStripMenuItem"
        AProposDeTranscriptionToolStripMenuItem.Size = New Size(175, 22)
        AProposDeTranscriptionToolStripMenuItem.Text = "A propos de Femto"
        ' 
        ' EtalonagePlateauToolStripMenuItem
        ' 
        EtalonagePlateauToolStripMenuItem.Name = "EtalonagePlateauToolStripMenuItem"
        EtalonagePlateauToolStripMenuItem.Size = New Size(180, 22)
        EtalonagePlateauToolStripMenuItem.Text = "Etalonnage Plateau"
        ' 
        ' frmMatch
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1400, 840)
        Controls.Add(tlpMain)
        Controls.Add(pnlTopDice)
        Controls.Add(statusStripMain)
        Controls.Add(Menu)
        Controls.Add(pnStatus)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = Menu
        Name = "frmMatch"
        Text = "Femto  "
        WindowState = FormWindowState.Maximized
        pnlTopDice.ResumeLayout(False)
        pnlTopDice.PerformLayout()
        CType(PbAbandon, ComponentModel.ISupportInitialize).EndInit()
        CType(pbRetakePhoto, ComponentModel.ISupportInitialize).EndInit()
        CType(pbResetDelay, ComponentModel.ISupportInitialize).EndInit()
        CType(pbPause, ComponentModel.ISupportInitialize).EndInit()
        pnlClockBlack.ResumeLayout(False)
        pnlClockBlack.PerformLayout()
        pnlClockWhite.ResumeLayout(False)
        pnlClockWhite.PerformLayout()
        CType(pbTopDie1, ComponentModel.ISupportInitialize).EndInit()
        CType(pbTopDie2, ComponentModel.ISupportInitialize).EndInit()
        CType(pbTopDie3, ComponentModel.ISupportInitialize).EndInit()
        CType(pbTopDie4, ComponentModel.ISupportInitialize).EndInit()
        CType(pbTopDie5, ComponentModel.ISupportInitialize).EndInit()
        CType(pbTopDie6, ComponentModel.ISupportInitialize).EndInit()
        tlpMain.ResumeLayout(False)
        pnlLeftInfo.ResumeLayout(False)
        pnlLeftInfo.PerformLayout()
        boardPanel.ResumeLayout(False)
        boardPanel.PerformLayout()
        TableLayoutPanel1.ResumeLayout(False)
        pnStatus.ResumeLayout(False)
        pnStatus.PerformLayout()
        statusStripMain.ResumeLayout(False)
        statusStripMain.PerformLayout()
        Menu.ResumeLayout(False)
        Menu.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
