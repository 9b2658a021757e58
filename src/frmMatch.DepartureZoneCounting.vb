' Reads a move from a straightened board photo and records it in the match, and can re-run that
' reading with dice the user typed. CompterDamesZonesDepart copies the detection data of the last
' capture, runs the analysis on a worker thread, then applies the results on the form: it hands
' the opening move to the other colour, refuses an incoherent opening, shows the dice, corrects
' the board and records the moves as a turn. RepriseAvecDesSaisisAsync sets three fields before
' awaiting a fresh photo and analysis, and clears them in Finally. Permuter is a recursive, lazy
' permutation generator.
Imports Femto.BackgammonTypes
Imports Femto.DiceRecognition
Imports System.Drawing.Drawing2D
Imports JaltaLin
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Brush = System.Drawing.Brush
Imports Color = System.Drawing.Color
Imports Font = System.Drawing.Font
Imports FontStyle = System.Drawing.FontStyle
Imports Point = OpenCvSharp.Point
Imports Rectangle = System.Drawing.Rectangle
Imports Size = System.Drawing.Size
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Security.Policy
Imports Microsoft.Web.WebView2.Core
Imports System.Diagnostics.Eventing.Reader
Imports JaltaLin.Maths
Imports JaltaLin.Networks
Imports Femto.frmEmail
Imports Microsoft.Win32
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports System.Drawing
Imports System.Text.Json

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Async Sub, so callers cannot await it or catch its errors. The three fields it sets are the
    ''' only outside sign that a re-analysis is running. Try/Finally returns them to (0, 0) and
    ''' False on every exit path, including an exception.
    ''' </summary>
    Private Async Sub RepriseAvecDesSaisisAsync(warpFileName As String, couleurJoueur As Integer, jet As (Integer, Integer))
        Dim nomJoueur As String = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur))
        ' On signale que cette reprise réévalue le coup qu'on vient de
        ' corriger avec les dés saisis.
        _repriseAnalyseEnCours = True
        ' Set before the first Await so the typed dice stay in place for the whole re-analysis.
        ' They are cleared only in Finally.
        _analyseDesSaisis = jet
        Try
            RefreshStatus(Tr("desClavier.etat.Analyse", "Dés saisis {0}-{1} : nouvelle photo et nouvelle analyse du coup de {2}…",
                             jet.Item1.ToString(), jet.Item2.ToString(), nomJoueur))
            ' On impose les dés que l'utilisateur vient de corriger dès cette
            ' première tentative, pour que la reprise ne réutilise pas la même
            ' saisie erronée.
            _desImposesProchaineReprise = jet
            Await ReprendrePhotoAnalyseAsync()
            ' Checked after the new photo has been analysed. If the move is still deferred, an
            ' alert names the typed dice. Otherwise any earlier alert is cleared and the status
            ' reports the move as recorded.
            If DiffereEnCours() Then
                AfficherAlerteJeu(Tr("desClavier.alerte.Differe", "Dés saisis {0}-{1} : la nouvelle photo ne s'explique toujours pas — coup de {2} laissé en différé.",
                                     jet.Item1.ToString(), jet.Item2.ToString(), nomJoueur), 8000, True)
            Else
                EffacerAlerteJeu()
                RefreshStatus(Tr("desClavier.etat.Inscrit", "Dés saisis {0}-{1} : coup de {2} inscrit en direct, plus de différé.",
                                 jet.Item1.ToString(), jet.Item2.ToString(), nomJoueur))
            End If
        Catch ex As Exception
            ' Toute erreur inattendue est signalée, sans toucher au différé.
            RefreshStatus(Tr("desClavier.etat.Erreur", "Dés saisis : erreur pendant la reprise de l'analyse : {0}", ex.Message))
        Finally
            ' Resetting here, rather than after the Await in Try, keeps typed dice from being
            ' imposed on a later, unrelated retake if this one throws.
            _desImposesProchaineReprise = (0, 0)
            _analyseDesSaisis = (0, 0)
            _repriseAnalyseEnCours = False
        End Try
    End Sub


    ''' <summary>
    ''' Énumère, de façon paresseuse, toutes les permutations d'une liste.
    ''' </summary>
    Private Iterator Function Permuter(elements As List(Of Integer)) As IEnumerable(Of List(Of Integer))
        ' A list of zero or one element yields a single copy of itself, so an empty list gives
        ' exactly one empty permutation.
        If elements.Count <= 1 Then
            Yield New List(Of Integer)(elements)
        Else
            ' Each element in turn becomes the head of every permutation of the rest. For {1,2,3},
            ' i=0 gives {1,2,3} and {1,3,2}, i=1 gives {2,1,3} and {2,3,1}, and so on, for 6 in
            ' all. Equal values are not merged: {5,5} yields {5,5} twice.
            For i As Integer = 0 To elements.Count - 1
                ' Works on a copy so the caller's list is never modified, and each yielded list is
                ' a fresh one the caller may change.
                Dim reste = New List(Of Integer)(elements)
                reste.RemoveAt(i)
                For Each p In Permuter(reste)
                    Dim perm = New List(Of Integer) From {elements(i)}
                    perm.AddRange(p)
                    Yield perm
                Next
            Next
        End If
    End Function


    ''' <summary>
    ''' Compte les dames sur les zones de P-1 à partir d'une photo redressée (warp)
    ''' déjà présente sur le disque, puis applique le résultat au plateau et au match.
    ''' </summary>
    Private Async Function CompterDamesZonesDepart(warpFileName As String,
                                                   Optional couleurPendule As Integer = 0,
                                                   Optional desConnus As List(Of Integer) = Nothing) As Task
        Dim ouvertureAttribueeParPhoto As Boolean = False
        ' Runs before the Try, so it happens even when the analysis fails.
        MemoriserNotationAvantCoup()

        Try
            Dim journal As New List(Of String)
            ' The last-capture lists are copied so the worker-thread analysis has lists of its
            ' own. Face-on-edge alternatives are passed as Nothing when there are none.
            Dim desLocalises As New List(Of DiceDetectionResult)(_desLocalisesDerniereCapture)
            Dim desSuspects As New List(Of Point)(_desSuspectsDerniereCapture)
            Dim unsDouteux = _unsDouteuxDerniereCapture
            Dim alternativesFaceDeCote As List(Of (Integer, Integer)) =
                If(_alternativesFaceDeCoteDerniereCapture.Count > 0, New List(Of (Integer, Integer))(_alternativesFaceDeCoteDerniereCapture), Nothing)
            Dim alternativesRetenues As List(Of (Integer, Integer)) = Nothing
            journal.Add(String.Format("Comptage des dames sur les zones de P-1 — {0:yyyy-MM-dd HH:mm:ss}", DateTime.Now))
            journal.Add(String.Format("Photo : {0}", warpFileName))
            journal.Add("")
            Dim desLus As List(Of Integer) = Nothing
            Dim mouvementsLus As List(Of (Integer, Integer, Integer)) = Nothing
            Dim etatCorrige As EtatJeu = Nothing
            Dim coupsApplicatifs As List(Of CoupApplicatif) = Nothing
            Dim detailsComptage As List(Of String) = Nothing
            Dim caracterisation As String = ""
            Dim coupRefuse As Boolean

            ' --- Analyse directe sur les zones du plateau ---
            Dim analyse As New ko(Nothing) With {
                .cth = journal, .cti = desLocalises, .ctj = desSuspects,
                .ctm = alternativesFaceDeCote, .ctn = New List(Of Integer)(_desDouteuxDerniereCapture), .cto = unsDouteux,
                .ctt = New kn(Nothing) With {.csu = warpFileName, .csv = couleurPendule, .csw = desConnus, .csy = Me}}
            ' The analysis runs off the UI thread. After the Await, execution resumes on the
            ' form's context, so the UI updates below run on the UI thread.
            Await Task.Run(Sub() analyse.AnalyserPremierCoup())
            desLus = analyse.ctk
            mouvementsLus = analyse.ctl
            coupsApplicatifs = analyse.ctp
            caracterisation = analyse.ctr
            etatCorrige = analyse.cts
            ' The analysis sets csx when the photo shows that the other colour played.
            ouvertureAttribueeParPhoto = analyse.ctt.csx
            ' The colour is taken back from the analysis. From here on, every check uses that
            ' value rather than the argument passed in.
            couleurPendule = analyse.ctt.csv
            ' --- Fin analyse des zones ---

            ' Coup d'ouverture : la photo montre que c'est l'autre couleur que
            ' celle de la pendule pressée qui a joué.
            If ouvertureAttribueeParPhoto AndAlso (couleurPendule = 1 OrElse couleurPendule = 2) Then
                Dim joueurQuiAJoue As PlayerColor = JoueurDepuisCouleurInterne(couleurPendule)
                ' Internal colours are 1 and 2, so 3 minus a colour gives the other one: 1 gives
                ' 2, and 2 gives 1.
                Dim joueurPendule As PlayerColor = JoueurDepuisCouleurInterne(3 - couleurPendule)
                ' The player who pressed the clock still has the next turn. Only the move itself
                ' is credited to the opponent.
                Dim joueurSuivant As PlayerColor = joueurPendule
                _dernierJoueurTraite = joueurQuiAJoue
                boardPanel.ActivePlayer = joueurSuivant
                _joueurActif = joueurSuivant
                boardPanel.DiceOwner = joueurQuiAJoue
                UpdateClockHighlight()
                RefreshMatchUI()
                RefreshStatus(Tr("frmMatch.etat.CoupOuverturePhotoMontreQue",
                    "Coup d'ouverture : la photo montre que ce sont les dames de {0} qui ont joué, pas celles de la pendule pressée ({1}). Coup attribué à {2} ; c'est à {3} de jouer.",
                    NomJoueurCouleur(joueurQuiAJoue), NomJoueurCouleur(joueurPendule), NomJoueurCouleur(joueurQuiAJoue), NomJoueurCouleur(joueurSuivant)))
            End If

            ' Un coup d'ouverture incohérent a été refusé : rien n'est inscrit,
            ' le joueur fautif doit rejouer.
            coupRefuse = caracterisation = "CoupRefuse" AndAlso (couleurPendule = 1 OrElse couleurPendule = 2)
            ' Reset to 0 on each call that is not refused, so an earlier refusal does not outlive
            ' a successful reading.
            _ouvertureRefuseePour = If(coupRefuse, couleurPendule, 0)
            If coupRefuse Then
                Dim nomFautif As PlayerColor = JoueurDepuisCouleurInterne(couleurPendule)
                _coupRefusePourCouleur = couleurPendule
                ' True only when a detail about the dice played exists. It records whether the
                ' refusal came from the dice.
                _refusLieAuxDes = Not String.IsNullOrEmpty(_detailRefusDesJoues)
                ' The turn stays with the player at fault so that player replays. The moves are
                ' not recorded because both blocks below test coupRefuse.
                boardPanel.ActivePlayer = nomFautif
                _joueurActif = nomFautif
                UpdateClockHighlight()
                RefreshMatchUI()
                ' Raison du refus : le détail le plus précis disponible, sinon un libellé neutre.
                Dim raisonRefus As String = If(_detailRefusDesJouesAffiche <> "", _detailRefusDesJouesAffiche,
                    If(_detailRefusDesJoues <> "", _detailRefusDesJoues,
                    Tr("frmMatch.detailRefus.OuvertureIncoherente", "coup d'ouverture incohérent")))
                JournaliserEvenement(String.Format("Coup d'ouverture de {0} refusé : {1} — rien d'inscrit, à rejouer.",
                    NomJoueurCouleur(nomFautif), raisonRefus))
                AfficherAlerteJeu(Tr("frmMatch.alerte.CoupNonEnregistreRemettezDames",
                    "Coup de {0} NON enregistré : {1}. Remettez les dames comme sur le plateau affiché, rejouez avec les dés tirés, puis {2} rappuie sur sa pendule. Si ce sont les dés qui ont été mal lus, « Reprendre photo » (Espace) retiendra le coup tel qu'il est joué.",
                    NomJoueurCouleur(nomFautif), raisonRefus, NomJoueurCouleur(nomFautif)), 0, True)
            End If

            ' Dés lus : affichés sur le plateau.
            If desLus IsNot Nothing AndAlso desLus.Count > 0 Then
                ' A single value is shown as a double: {4} displays 4-4. With more than two
                ' values, only the first two are shown.
                If desLus.Count = 1 Then
                    boardPanel.Dice1Value = desLus(0)
                    boardPanel.Dice2Value = desLus(0)
                Else
                    boardPanel.Dice1Value = desLus(0)
                    boardPanel.Dice2Value = desLus(1)
                End If
                If couleurPendule = 1 OrElse couleurPendule = 2 Then
                    ' Runs after the opening hand-over, so it overwrites the owner set there with
                    ' the colour returned by the analysis.
                    boardPanel.DiceOwner = JoueurDepuisCouleurInterne(couleurPendule)
                End If
                RefreshBoardUI()
            End If

            If etatCorrige IsNot Nothing Then
                ' The corrected position is applied even when the move is refused. This lets the
                ' board show where the checkers should go back to.
                AppliquerEtatAuPlateau(etatCorrige)
            End If

            ' Mouvements lus sur la photo : inscrits comme tour joué.
            If Not coupRefuse AndAlso mouvementsLus IsNot Nothing AndAlso mouvementsLus.Count > 0 Then
                If couleurPendule = 1 OrElse couleurPendule = 2 Then
                    Dim joueur As PlayerColor = JoueurDepuisCouleurInterne(couleurPendule)
                    _moveManager.SetCurrentPlayer(joueur)
                    ' Dice are joined highest first, so {3,5} becomes "53" and {4} becomes "4".
                    ' The string is empty when no dice were read.
                    _currentTurnDice = If(desLus IsNot Nothing, String.Join("", desLus.OrderByDescending(Function(d) d)), "")
                    For Each mouvement In mouvementsLus
                        ' Moves read from the photo are always added with the capture flag off.
                        ' Only the applicative moves below carry a capture.
                        AddMoveToList(NumeroPourMoveManager(mouvement.Item1), NumeroPourMoveManager(mouvement.Item2), False)
                    Next
                    ' The turn is saved before the move manager ends it, with the player and dice
                    ' set just above.
                    SaveTurn()
                    _moveManager.EndTurn()
                End If
            End If

            ' Coups applicatifs (avec prises) : inscrits si le coup n'est pas refusé.
            If Not coupRefuse AndAlso coupsApplicatifs IsNot Nothing AndAlso coupsApplicatifs.Count > 0 Then
                ' Handled independently of the block above. If both lists are non-empty, each is
                ' saved as its own turn.
                If couleurPendule = 1 OrElse couleurPendule = 2 Then
                    _moveManager.SetCurrentPlayer(JoueurDepuisCouleurInterne(couleurPendule))
                    _currentTurnDice = If(desLus IsNot Nothing, String.Join("", desLus.OrderByDescending(Function(d) d)), "")
                    For Each coup In coupsApplicatifs
                        AddMoveToList(NumeroPourMoveManager(coup.Source), NumeroPourMoveManager(coup.Destination), coup.Prise)
                    Next
                    SaveTurn()
                    _moveManager.EndTurn()
                End If
            End If

            RefreshStatus(Tr("frmMatch.etat.ComptageDamesZonesTermine", "Comptage des dames (zones de P-1) terminé."))
            ' The photo is archived under the characterisation, or "premier coup" when none was
            ' set.
            JournaliserPhotoArchive(warpFileName, If(caracterisation = "", "premier coup", caracterisation))
        Catch ex As Exception
            ' Only the status line reports the failure. Board and UI changes made before the
            ' exception are not undone.
            RefreshStatus(Tr("frmMatch.etat.ErreurPendantComptageDames", "Erreur pendant le comptage des dames : {0}", ex.Message))
        End Try
    End Function
End Class
