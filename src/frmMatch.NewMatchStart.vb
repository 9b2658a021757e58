' Runs a match's start-up and corrects a misdetected opening on a board read by camera or entered
' by hand, writes debug traces for cube photos, and handles clock presses. StartNewMatch reads the
' setup dialog, resets the match, board panel and history fields, then hands off to a camera
' check, an XGID restore or the standard starting position. The methods share form-level state
' such as _match, _joueurActif and boardPanel, so each one updates the model before refreshing the
' UI. Option Compare Text makes every string comparison in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Match type chosen in the setup dialog; it is also the only input used to set
    ''' _signalerCoupsIllegaux.
    ''' </summary>
    Private _typeMatch As frmNewMatch.TypeMatch
    Private _signalerCoupsIllegaux As Boolean
    Private _transcriptor As String
    Private _tournamentName As String
    ''' <summary>
    ''' Stored trimmed and never Nothing once MemoriserEmailsJoueurs has run; an absent address
    ''' becomes an empty string.
    ''' </summary>
    Private _emailBlanc As String
    Private _emailNoir As String

    ''' <summary>
    ''' Corrige une ouverture déjà détectée incorrectement : la notation de l'ouverture
    ''' est restaurée, les dames des zones de départ sont recomptées et l'ouverture est
    ''' attribuée au joueur désigné par l'analyse.
    ''' </summary>
    Private Async Function CorrigerOuvertureAsync(warpFileName As String, couleurJoueur As Integer, des As List(Of Integer)) As Task
        'Fini de corriger : cet appel ne se répétera plus.
        _correctionOuvertureDemandee = False
        ' The request flag is cleared before this guard, so a call that exits here is not retried.
        If Not _ouvertureCorrigeable OrElse _ouvNotation Is Nothing Then Exit Function

        'La notation de l'ouverture redevient la notation courante.
        _notationAvantDernierCoup = _ouvNotation
        ' The saved notation must be current before RestaurerNotationAvantCoup runs; the board
        ' state, bar, borne-off counts and live gaps are then put back from the same opening
        ' snapshot.
        RestaurerNotationAvantCoup()
        _etatPrecedent = _ouvEtat
        _barrePrecedente = _ouvBarre
        _sortiesPrecedentes = _ouvSorties
        _ecartsPlateauLive = _ouvEcarts
        ' Clears the refused-move colour and the forced best-play request, so the next analysis
        ' starts without either.
        _coupRefusePourCouleur = 0
        _forcerMeilleurJeuProchaineAnalyse = False

        'Plus d'ouverture déduite à corriger.
        _ouvertureCorrigeable = False
        EffacerAlerteJeu()

        'L'ouvrant est désigné par la couleur interne renvoyée par l'analyse.
        _dernierJoueurTraite = JoueurDepuisCouleurInterne(couleurJoueur)
        _dernierEtaitPremierCoup = True

        ' The opener and the first-move flag are already set when the recount is awaited; the turn
        ' passes only after the recount completes.
        Await CompterDamesZonesDepart(warpFileName, couleurJoueur, des)

        'L'ouverture passe à l'ouvrant, quelle que soit sa couleur (blanc ou noir).
        Dim joueurOuvreur As BackgammonTypes.PlayerColor = _dernierJoueurTraite
        'C'est à l'autre couleur de jouer.
        _joueurActif = If(joueurOuvreur = BackgammonTypes.PlayerColor.White,
            BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)
        boardPanel.ActivePlayer = _joueurActif
        _delayRestant = _delayInitial
        UpdateClockHighlight()

        RefreshMatchUI()
        ' Placeholders {0} and {2} name the same colour, the opponent of the opener, and {1} names
        ' the opener.
        RefreshStatus(Traduction.Tr("frmMatch.etat.CoupOuvertureCorrigeDamesSont",
            "Coup d'ouverture corrigé : les dames de {0} sont revenues à leur position de départ ; l'ouverture est attribuée à {1}. C'est à {2} de jouer.",
            NomJoueurCouleur(If(joueurOuvreur = BackgammonTypes.PlayerColor.White,
            BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)), NomJoueurCouleur(joueurOuvreur), NomJoueurCouleur(_joueurActif)))
    End Function

#Region "Photo du videau : trace du banc noir pour le débogage"

    ''' <summary>
    ''' Returns report lines for one cube photo. The first line is a summary, a second line naming
    ''' the trace file is added when writing succeeds, and a single line is returned when the warp
    ''' file is missing or fails to load.
    ''' </summary>
    Private Async Function TracerPhotoVideauBancAsync(
        dossier As String, photo As PhotoBanc) As Task(Of List(Of String))
        Dim lignesReponse As New List(Of String)()
        Dim cheminWarp = Path.Combine(dossier, photo.Fichier)
        ' Summary columns are short time, file name left-aligned in 28 characters, move number
        ' right-aligned in 4, then the photo status.
        Dim ligneReponse = $"{HeureCourte(photo.Heure)} | {photo.Fichier,-28} | {photo.NumeroCoup,4} | VIDEAU ({photo.Statut})"
        If Not File.Exists(cheminWarp) OrElse Not ChargerWarpPourBanc(cheminWarp) Then
            lignesReponse.Add($"{ligneReponse} — warp introuvable, pas de trace")
            Return lignesReponse
        End If
        Dim dossierTraces = Path.Combine(dossier, "Banc_traces")
        Dim recueil = New RecueilTraceBanc()
        'Le recueil capte la trace Debug de la recherche du videau sur le banc.
        System.Diagnostics.Trace.Listeners.Add(recueil)
        Dim banc As VideauBande
        Try
            Directory.CreateDirectory(dossierTraces)
            Dim cheminImage = Path.Combine(dossierTraces, $"{Path.GetFileNameWithoutExtension(photo.Fichier)}_videau.png")
            ' The search runs off the UI thread. On an exception the summary line gets the error
            ' message, and Finally still removes the listener, so later Trace output is not
            ' collected.
            banc = Await Task.Run(Function() LocaliserVideauBande(cheminWarp, cheminImage))
        Catch ex As Exception
            lignesReponse.Add($"{ligneReponse} — recherche du videau impossible : {ex.Message}")
            Return lignesReponse
        Finally
            System.Diagnostics.Trace.Listeners.Remove(recueil)
        End Try
        ' Place shows as "?" when it is Nothing. Position details are added only when the band was
        ' found: coordinates to whole pixels and the digit fraction as a whole percentage, so 0.25
        ' prints as 25 %.
        Dim resumeBande = $"bande : {If(banc.Place, "?")}" &
            If(banc.Trouve, $" ({banc.X:F0};{banc.Y:F0}), {banc.Surface} px, chiffres {banc.FractionChiffres:P0}", "")
        lignesReponse.Add($"{ligneReponse} — banc : {resumeBande}")
        ' A failure while writing the trace file is swallowed; the band summary has already been
        ' added, so the caller still gets a result.
        Try
            Dim fichierTrace = Path.Combine(dossierTraces, $"{Path.GetFileNameWithoutExtension(photo.Fichier)}.txt")
            Dim lignes As New List(Of String) From {
                $"{photo.Fichier} — photo du videau en match : {photo.Statut} — {resumeBande}",
                "Détail de la bande : " & banc.Detail,
                "(La décision présentation / réponse n'est pas rejouée : elle dépend de l'état du match.)",
                "",
                "=== Trace Debug de la recherche du videau ==="
            }
            lignes.AddRange(recueil.Lignes())
            ' Written in UTF-8 with a byte-order mark.
            File.WriteAllLines(fichierTrace, lignes, New UTF8Encoding(True))
            lignesReponse.Add("         trace : Banc_traces\" & Path.GetFileName(fichierTrace))
        Catch ex As Exception
        End Try
        Return lignesReponse
    End Function

#End Region

    ''' <summary>
    ''' Any exception from the camera check is shown as a status message here, because an exception
    ''' leaving an Async Sub would be rethrown on the UI context.
    ''' </summary>
    Private Async Sub LancerControleDepartNouvelleManche()
        Try
            RefreshStatus(Traduction.Tr("frmMatch.etat.MancheRemettezDamesVideauPosition",
                "Manche {0} — remettez les dames et le videau en position de départ ; vérification par la caméra...",
                _match.CurrentGame.ToString()))
            Await VerifierPositionDepartAsync()
        Catch ex As Exception
            RefreshStatus(Traduction.Tr("frmMatch.etat.VerificationDepartImpossible",
                "Manche {0} — vérification de la position de départ par la caméra impossible : {1}",
                _match.CurrentGame.ToString(), ex.Message))
        End Try
    End Sub

    ' Adresses e-mail de la feuille de match, pour l'envoi du .mat aux joueurs.
    Private Sub MemoriserEmailsJoueurs(emailBlanc As String, emailNoir As String)
        ' Nothing becomes an empty string before trimming, so the field is never Nothing.
        _emailBlanc = If(emailBlanc, "").Trim()
        _emailNoir = If(emailNoir, "").Trim()
    End Sub

    Private Async Sub StartNewMatch(Optional depart As DepartXgid = Nothing)
        ' A board correction still pending from the previous match is cancelled before anything
        ' else.
        AnnulerCorrectionPositionEnCours()
        ' The dialog owner is passed only while this form is visible.
        If Not Licence.AutoriserNouveauMatch(If(Visible, Me, Nothing)) Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.LicenceNonActiveSurCe",
                "Licence non active sur ce PC : création d'un match impossible (menu Aide > Licence…)."))
            Exit Sub
        End If

        Using frm As New frmNewMatch()
            Dim resultat As DialogResult = frm.ShowDialog()
            ' Calibration may have been opened even when the dialog is cancelled, so the profile
            ' is reloaded before the result is checked.
            If frm.EtalonnageOuvert Then
                RechargerProfilApresEtalonnage()
            End If
            If resultat <> DialogResult.OK Then Exit Sub

            ' Both flags come from one enum value, so at most one of them is True.
            _modeAutomatique = (frm.Mode = frmNewMatch.ModeTranscription.Automatique)
            _modeDiagnosticParallele = (frm.Mode = frmNewMatch.ModeTranscription.ManuelDiagnostic)
            _typeMatch = frm.TypeDeMatch
            _signalerCoupsIllegaux = frmNewMatch.SignaleCoupsIllegaux(_typeMatch)
            _blancEstClair = True
            _nomCouleurBlanc = frm.CouleurBlanc
            _nomCouleurNoir = frm.CouleurNoir
            AfficherCouleursEnteteNotation()
            MemoriserEmailsJoueurs(frm.EmailBlanc, frm.EmailNoir)

            _match = New BackgammonTypes.MatchState()
            _match.Player1 = frm.PlayerWhiteName
            _match.Player2 = frm.PlayerBlackName
            _matchDate = DateTime.Now
            _match.Score1 = 0
            _match.Score2 = 0
            _match.CurrentGame = 1
            _match.CubeValue = 1
            _match.CubeOwner = "Center"
            _match.Recorder = frm.Transcriptor
            _match.Tournament = frm.TournamentName
            _match.MatchLength = frm.MatchLength
            _match.Pendule = frm.Pendule
            _match.Delai = frm.Delai

            boardPanel.CubeValue = 1
            boardPanel.CubeOwner = "Center"
            boardPanel.WhiteName = frm.PlayerWhiteName
            boardPanel.BlackName = frm.PlayerBlackName

            _matchLength = frm.MatchLength
            _effectiveMatchLength = frm.MatchLength
            _transcriptor = frm.Transcriptor
            _tournamentName = frm.TournamentName
            _saveFileName = NomFichierMatAvecHeure(frm.SaveFileName, _matchDate)
            _departXgid = depart

            If depart Is Nothing Then
                ' The dialog's cube maximum applies only to a fresh start, not to a start from an
                ' XGID.
                _boardManager.CubeMaximum = frm.VideauMaximum
            End If
            ' XGID scores and length replace the dialog values only when the XGID carries match
            ' info with a positive length.
            If depart IsNot Nothing AndAlso depart.InfosMatch AndAlso depart.Longueur > 0 Then
                _match.Score1 = depart.Score1
                _match.Score2 = depart.Score2
                _match.MatchLength = depart.Longueur
                _matchLength = depart.Longueur
                _effectiveMatchLength = depart.Longueur
            End If
            ' The cube value and owner come from any XGID, even one without match info.
            If depart IsNot Nothing Then
                _match.CubeValue = depart.VideauValeur
                _match.CubeOwner = depart.VideauProprietaire
                boardPanel.CubeValue = depart.VideauValeur
                boardPanel.CubeOwner = depart.VideauProprietaire
            End If

            ' Runs after the XGID overrides, so the panel shows the final length and scores.
            boardPanel.MatchLength = _match.MatchLength
            boardPanel.ScoreWhite = _match.Score1
            boardPanel.ScoreBlack = _match.Score2

            _moveHistory.Clear()
            lvMoves.Items.Clear()
            _gameLines.Clear()
            _lignesXgidCoups.Clear()
            ' Reset runs before the first move of the new match is recorded.
            DemarrerDiffereMatch()
            _matchTermine = False
            _pendingWhiteLine = ""
            _notationAvantDernierCoup = Nothing
            MasquerTableauStatistiques()

            _diceAvailable.Clear()
            _selectedSourcePoint = 0
            boardPanel.HighlightPoint = 0
            boardPanel.Dice1Value = 0
            boardPanel.Dice2Value = 0
            boardPanel.CurrentTurn = Nothing
            _waitingForSecondDice = False
            ' An XGID start skips the opening roll-off, so dice entry for choosing the first
            ' player is expected only on a fresh start.
            _firstRollPending = (depart Is Nothing)
            _firstRollWhite = 0
            _firstRollBlack = 0
            _matchInitialized = True
            _isCrawfordGame = False
            _crawfordGameUsed = False
            If depart IsNot Nothing AndAlso depart.InfosMatch AndAlso depart.Longueur > 0 Then
                _isCrawfordGame = depart.Crawford
                ' The Crawford game counts as used when the XGID marks Crawford or either score is
                ' one below the length: for example, 6 to 3 in a 7-point match.
                _crawfordGameUsed = depart.Crawford OrElse _match.Score1 = _matchLength - 1 OrElse _match.Score2 = _matchLength - 1
            End If
            boardPanel.PartieCrawford = _isCrawfordGame

            InitNewGame()
            InitialiserPendule(_match.Pendule, _match.Delai)
            AfficherNomsSurPendules(frm.PlayerWhiteName, frm.PlayerBlackName)
            ' No player is active until the opener is known or the XGID start sets one.
            boardPanel.ActivePlayer = BackgammonTypes.PlayerColor.Aucun
            boardPanel.DisableDoublingCube()
            If depart IsNot Nothing Then
                ' After an XGID start the cube is enabled again with the argument False.
                boardPanel.EnableDoublingCube(False)
            End If
            RefreshBoardUI()

            If depart Is Nothing Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.SaisissezPuisCeluiPourDesigner",
                    "Saisissez le dé de {0} puis celui de {1} pour désigner qui commence",
                    NomJoueurCouleur(BackgammonTypes.PlayerColor.White), NomJoueurCouleur(BackgammonTypes.PlayerColor.Black)))
            Else
                RefreshStatus(Traduction.Tr("frmMatch.etat.MatchDepuisXgidVerificationPosition",
                    "Match depuis un XGID : vérification de la position..."))
            End If

            ' In automatic and diagnostic modes the camera check takes over, and the XGID position
            ' is not restored in this method.
            If _modeAutomatique OrElse _modeDiagnosticParallele Then
                Await VerifierPositionDepartAsync()
            ElseIf depart IsNot Nothing Then
                ' The snapshot is restored before the manager is reassigned to the panel, so the
                ' panel receives the restored position.
                _boardManager.RestoreSnapshot(depart.Position)
                boardPanel.BoardManager = _boardManager
                DemarrerDepuisXgid(depart)
            Else
                ' Manual fresh start: standard position with a neutral cube on 1 in the center.
                _boardManager.ResetStartingPosition()
                boardPanel.BoardManager = _boardManager
                boardPanel.CubeValue = 1
                boardPanel.CubeOwner = "Center"
                boardPanel.ShowDoublingCubeNeutral()
                RefreshBoardUI()
            End If
        End Using
    End Sub

    Private Async Sub ClockControl_Click(sender As Object, e As EventArgs)
        ' During board re-alignment a press goes only to the re-alignment handler.
        If RecalagePlateauEnCours Then
            AppuiPenduleRecalage(sender)
            Exit Sub
        End If
        If AppuiPenduleJoueurNonActif(sender) Then Exit Sub

        TerminerSaisieDesClavier("appui de pendule")
        ' A press made while a photo retake is being analysed is dropped, and the alert is shown
        ' for 6000 ms.
        If _repriseAnalyseEnCours Then
            AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.AppuiIgnoreRepriseEnCours",
                "Reprise de photo en cours d'analyse : appui de pendule ignoré. Attendez la fin de l'analyse, puis rappuyez si besoin."), 6000, True)
            Exit Sub
        End If

        Dim etat As New EtatAppuiPendule()
        Dim analyseReservee As Boolean = False
        ' Only the press that set the busy flag clears it. A press arriving while another analysis
        ' runs still goes through, but it does not release a flag it never set.
        If Not _appuiAnalyseEnCours Then
            _appuiAnalyseEnCours = True
            analyseReservee = True
        End If
        Try
            Await TraiterAppuiPenduleAsync(sender, e, etat)
        Finally
            If analyseReservee Then
                _appuiAnalyseEnCours = False
            End If
            ' The deferred refresh runs in Finally, so it also happens after an error. The panel
            ' gets the active player only when it is White or Black, so Aucun is never pushed to
            ' it here.
            If etat.Differe Then
                If _joueurActif = BackgammonTypes.PlayerColor.White OrElse _joueurActif = BackgammonTypes.PlayerColor.Black Then
                    boardPanel.ActivePlayer = _joueurActif
                End If
                UpdateClockHighlight()
                RefreshMatchUI()
                boardPanel.Invalidate()
            End If
        End Try
    End Sub

End Class
