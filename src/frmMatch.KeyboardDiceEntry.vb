Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

#Region "Saisie des dés au clavier"

    ''' <summary>Nom du fichier warp associé au coup dont on attend les dés.</summary>
    Private _saisieDesWarp As String
    Private _saisieDesLus As String

    ''' <summary>Premier dé tapé au clavier. En attente du second.</summary>
    Private _saisieDesPremier As Integer

    ''' <summary>Dés saisis au clavier, prêts à être pris en compte (valeurs plus grande/plus petite).</summary>
    Private _saisieDesJet As (Integer, Integer)

    ''' <summary>Instant à partir duquel la saisie au clavier a commencé (délai de garde-fou).</summary>
    Private _saisieDesDebut As DateTime

    ''' <summary>Minuterie qui surveille l'attente de saisie des dés (délai de garde-fou, pendule).</summary>
    Private _minuterieSaisieDes As Timer

    ''' <summary>
    ''' Dés ("plus grand", "plus petit") saisis au clavier pour analyser un coup, 0 s'il n'y a pas d'analyse.
    ''' </summary>
    Private _analyseDesSaisis As (Integer, Integer)

    ''' <summary>Texte qui invite à la saisie au clavier.</summary>
    Private _texteAlerteSaisieDes As String

    Private _penduleEnPause As Boolean
    Private _dernierJoueurTraite As BackgammonTypes.PlayerColor
    Private _dernierEtaitPremierCoup As Boolean
    Private _repriseAnalyseEnCours As Boolean
    Private _appuiAnalyseEnCours As Boolean

    ''' <summary>
    ''' Vérifie si la saisie des dés au clavier peut être proposée pour le coup qui vient d'être inscrit.
    ''' </summary>
    ''' <param name="warpFileName">Fichier warp du coup qui vient d'être inscrit.</param>
    ''' <param name="couleurJoueur">Code interne du joueur qui vient de jouer (0 = aucun).</param>
    ''' <param name="desAffiches">Dés affichés pour le coup.</param>
    ''' <param name="resultat">Résultat de l'étape applicative en cours.</param>
    Private Sub ProposerSaisieDesClavier(warpFileName As String, couleurJoueur As Integer, desAffiches As List(Of Integer), resultat As ResultatEtatApplicatif)
        If _bancEssaiActif Then Return
        If Not _modeAutomatique Then Return
        If _dernierEtaitPremierCoup Then Return
        ' Only the player codes 1 and 2 are accepted.
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return
        ' Nothing is proposed while an analysis with typed dice is running.
        If _analyseDesSaisis.Item1 >= 1 Then Return
        If String.IsNullOrEmpty(warpFileName) Then Return
        ' Only a move left in deferral because of its dice is offered for typed dice.
        Dim texteJet As String = ""
        If Not EstDecrochageLieAuxDes(resultat, couleurJoueur, desAffiches, texteJet) Then Return

        _saisieDesCouleur = couleurJoueur
        _saisieDesWarp = warpFileName
        _saisieDesPremier = 0
        _saisieDesJet = (0, 0)
        _saisieDesDebut = DateTime.Now
        _texteAlerteSaisieDes = Traduction.Tr("desClavier.alerte.Proposition", "Coup de {0} laissé en différé ({1}) : tapez les deux dés réels au clavier pour le réanalyser.", NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur)), texteJet)
        AfficherAlerteJeu(_texteAlerteSaisieDes, DelaiSaisieDesClavierMs, True)
        If _minuterieSaisieDes Is Nothing Then
            _minuterieSaisieDes = New Timer With {.Interval = 500}
            AddHandler _minuterieSaisieDes.Tick, AddressOf MinuterieSaisieDes_Tick
        End If
        _minuterieSaisieDes.Start()
    End Sub

    ''' <summary>
    ''' Compare les dés lus sur le warp avec les dés inscrits pour le nouveau tour.
    ''' </summary>
    ''' <param name="warpFileName">Fichier warp du nouveau coup.</param>
    ''' <param name="couleurJoueur">Code interne du joueur qui vient de jouer (0 = aucun).</param>
    ''' <param name="desLus">Dés lus sur le warp.</param>
    ''' <param name="desInscrits">Dés inscrits pour le nouveau tour.</param>
    Private Sub SignalerDesChanges(warpFileName As String, couleurJoueur As Integer, desLus As List(Of Integer), desInscrits As List(Of Integer))
        If _bancEssaiActif Then Return
        If Not _modeAutomatique Then Return
        If _dernierEtaitPremierCoup Then Return
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return
        If _analyseDesSaisis.Item1 >= 1 Then Return
        If String.IsNullOrEmpty(warpFileName) OrElse desLus Is Nothing OrElse desInscrits Is Nothing Then Return

        ' Read dice are not deduplicated; only the first two valid ones are compared.
        Dim desLusValides As List(Of Integer) = desLus.Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
        Dim desInscritsValides As List(Of Integer) = desInscrits.Where(Function(d) d >= 1 AndAlso d <= 6).Distinct().ToList()

        ' Two read dice and at least one written die are needed to compare.
        If desLusValides.Count < 2 OrElse desInscritsValides.Count = 0 Then Return

        Dim plusGrand As Integer = desInscritsValides.Max()
        ' Distinct collapses a double, so 5,5,5,5 gives 5-5.
        Dim plusPetit As Integer = If(desInscritsValides.Count >= 2, desInscritsValides.Min(), desInscritsValides(0))
        If MemeJet(desLusValides(0), desLusValides(1), plusGrand, plusPetit) Then Return ' rien de changé, rien à signaler.

        Dim nomProchainJoueur As String = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur))
        ' Larger die first, so 2,5 shows as 5-2, matching the written dice.
        Dim desLusTexte As String = $"{Math.Max(desLusValides(0), desLusValides(1))}-{Math.Min(desLusValides(0), desLusValides(1))}"
        Dim desInscritsTexte As String = $"{plusGrand}-{plusPetit}"
        JournaliserEvenement($"Dés de {nomProchainJoueur} : {desLusTexte} lus sur la photo, {desInscritsTexte} inscrits.")
        AfficherAlerteJeu(Traduction.Tr("desClavier.alerte.DesChanges", "Dés de {0} : {1} lus sur la photo, {2} inscrits — vérifiez le coup.", nomProchainJoueur, desLusTexte, desInscritsTexte), 10000, True)
    End Sub

    ''' <summary>Termine (s'il y a lieu) la saisie des dés au clavier et remet à zéro l'attente de saisie.</summary>
    ''' <param name="raison">Raison de la terminaison.</param>
    Private Sub TerminerSaisieDesClavier(raison As String)
        If Not SaisieDesClavierActive Then Return
        _saisieDesCouleur = 0
        _saisieDesWarp = ""
        _saisieDesPremier = 0
        _saisieDesJet = Nothing
        _minuterieSaisieDes?.Stop()
    End Sub

    ''' <summary>
    ''' Traite une touche de dé (0 à 6) tapée sur le clavier pendant l'attente d'une saisie.
    ''' Le premier dé tapé est gardé en attente du second. 0 efface la première saisie.
    ''' Dès que les deux dés sont saisis, on tente de lancer la reprise de l'analyse.
    ''' </summary>
    ''' <param name="valeur">Valeur du dé tapé (0 à 6).</param>
    Private Sub TaperToucheDe(valeur As Integer)
        If Not SaisieDesClavierActive Then Return ' Pas attendu, donc rien ne se passe
        ' Once a pair is complete, further keys are ignored until it is taken up or the wait ends.
        If _saisieDesJet.Item1 > 0 Then
            ' Déjà décidé
            Return
        End If

        Dim nomJoueur As String = NomJoueurCouleur(JoueurDepuisCouleurInterne(_saisieDesCouleur))

        If valeur = 0 Then
            ' Only the first die is cleared; a complete pair has already returned above.
            _saisieDesPremier = 0 ' retour arrière
            AfficherTexteAlerteJeu(_texteAlerteSaisieDes)
        ElseIf _saisieDesPremier = 0 Then
            ' Premier dé.
            _saisieDesPremier = valeur
            AfficherTexteAlerteJeu(Traduction.Tr("desClavier.alerte.PremierDe", "Dés de {0} : {1} – tapez le second dé (Retour arrière : effacer).", nomJoueur, valeur.ToString()))
        Else
            ' Stored as (larger, smaller), so 3 then 6 gives (6, 3); a nonzero Item1 then marks
            ' the pair as complete.
            Dim plusGrand As Integer = Math.Max(_saisieDesPremier, valeur)
            Dim plusPetit As Integer = Math.Min(_saisieDesPremier, valeur)
            ' Je marque que les dés sont saisis.
            _saisieDesJet = (plusGrand, plusPetit)
            ' This may refuse to start while another move is being processed; the timer retries
            ' it.
            LancerRepriseDesSaisisSiPossible()
        End If
    End Sub

    ''' <summary>
    ''' Alors qu'on est en attente d'une saisie des dés au clavier, vérifie régulièrement si le jet est prêt
    ''' ou si le délai de garde-fou est écoulé.
    ''' </summary>
    ''' <param name="sender">Le minuteur lui-même</param>
    ''' <param name="e">Paramètre vide d'événement.</param>
    Private Sub MinuterieSaisieDes_Tick(sender As Object, e As EventArgs)
        ' A complete pair is checked before the pause and the time limit, so dice typed in time
        ' are never lost to the twenty-second limit.
        If Not SaisieDesClavierActive Then
            ' La saisie a pris fin, on ne devrait pas avoir ce message
            _minuterieSaisieDes?.Stop()
        ElseIf _saisieDesJet.Item1 > 0 Then
            ' Le jet n'a pas été pris en compte pour une raison ou une autre, on tente de repartir.
            LancerRepriseDesSaisisSiPossible()
        ElseIf _penduleEnPause Then
            ' La pendule est en pause, on reporte le délai de garde-fou.
            _saisieDesDebut = DateTime.Now
        ElseIf (DateTime.Now - _saisieDesDebut).TotalMilliseconds >= 20000 Then
            ' Le garde-fou et l'attente ne sont pas faits pour durer trop longtemps.
            TerminerSaisieDesClavier("délai écoulé")
            ' The prompt no longer applies once the wait has ended.
            EffacerAlerteJeu()
        End If
    End Sub

    ''' <summary>
    ''' Si la saisie des dés au clavier est active *et* qu'elle a donné un jet valide, tente de reprendre
    ''' l'analyse associée au coup.
    ''' </summary>
    Private Sub LancerRepriseDesSaisisSiPossible()
        If Not SaisieDesClavierActive Then Return
        If _saisieDesJet.Item1 = 0 Then Return
        ' Each of these early returns keeps the wait and the typed pair, so the next timer tick
        ' tries again.
        If _visionOperationInProgress Then Return
        If _appuiAnalyseEnCours OrElse _repriseAnalyseEnCours Then Return ' une autre reprise est déjà en cours.
        If CorrectionCoupEnCours Then Return ' deux traitements de coup simultanés sont inadmissibles.

        ' On se prépare à éventuellement lancer la reprise
        Dim couleur As Integer = _saisieDesCouleur
        Dim warp As String = _saisieDesWarp
        Dim jet As (Int32, Int32) = _saisieDesJet
        TerminerSaisieDesClavier("dés saisis")

        ' The wait is already over here, so a pair for a player other than the last one processed,
        ' or for a first move, is dropped and never retried.
        If _dernierJoueurTraite = BackgammonTypes.PlayerColor.Aucun OrElse CouleurInterne(_dernierJoueurTraite) <> couleur OrElse _dernierEtaitPremierCoup Then Return

        RepriseAvecDesSaisisAsync(warp, couleur, jet)
    End Sub

    ''' <summary>
    ''' Suffixe du journal à ajouter aux lignes d'analyse.
    ''' </summary>
    ''' <returns>Chaîne vide s'il n'y a pas d'analyse avec des dés saisis en cours.</returns>
    Private Function SuffixeJournalDesSaisis() As String
        If _analyseDesSaisis.Item1 = 0 Then Return ""
        ' Both dice are written without a separator, so 6-3 gives "63".
        Return $" (dés saisis au clavier {_analyseDesSaisis.Item1}{_analyseDesSaisis.Item2})"
    End Function

#End Region

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' In Finally so the base form is disposed even if the components throw.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

End Class
