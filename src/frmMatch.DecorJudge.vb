' Compares each warped board photo with a reference image loaded from the calibration profile, and
' uses the result to judge the match. It finds arrows whose slot 0 differs from the reference,
' opens per-photo judge sessions with rejection thresholds per slot and colour, and refreshes the
' reference after each recorded turn. It can also retry alternative readings of the previous move
' when the current photo is not explained, then apply the one that is chosen by temporarily
' swapping the saved previous-state fields. PreparerDecor must run under _verrouDecor before
' _referenceDecor or _qualificationDecor are read. The bar occupancy estimate drives an alert that
' is shown once for each distinct set of missing checkers.
Imports OpenCvSharp
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' PreparerDecor resets this to an empty string each time the reference image is reloaded.
    ''' </summary>
    Private _referenceBarreDepart As String

#Region "Trace-Décor"

    ''' <summary>Fractions du slot 0 mesurées sur la dernière photo traitée, par flèche.
    ''' Remplacées par un dictionnaire entier à chaque photo.</summary>
    Private _fractionsSlot0Decor As Dictionary(Of Integer, Double)

    ''' <summary>
    ''' PreparerDecor zeroes every cell whenever the reference is reloaded, so counts never carry
    ''' over from one reference to the next; ReadOnly fixes the array itself, not its cells.
    ''' </summary>
    Private ReadOnly _ecartsConsecutifsDecor As Integer(,)

#End Region

#Region "Occupation de la barre"

    ''' <summary>Dernière occupation de la barre estimée sur la photo courante, NaN quand
    ''' elle ne peut être estimée.</summary>
    Private _derniereOccupationBarre As Double

    ''' <summary>Dernière alerte « dame seule sur la barre » affichée, pour ne pas
    ''' harceler le joueur avec l'obligation de corriger à chaque tour.</summary>
    Private _derniereAlerteBarre As String

#End Region

    ''' <summary>
    ''' EssayerCoupPrecedentAlternatif clears this before and after its full re-analysis, so a
    ''' pending correction from a trial or rejected analysis does not survive.
    ''' </summary>
    Private _correctionNotationEnAttente As CorrectionNotation

    ''' <summary>
    ''' Only printed, as a percentage, in the below-threshold trace line of
    ''' FlechesSlot0ChangeesSelonDecor.
    ''' </summary>
    Private Const ToleranceCouleurVideauBande As Double = 90.0

    ''' <summary>Copie de sauvegarde de l'état des jeux à la photo précédente (annulation).</summary>
    Private _etatPrecedentSauvegarde As Dictionary(Of Integer, (Clair As Integer, Fonce As Integer))

    ''' <summary>Copie de sauvegarde de l'état de la barre à la photo précédente (annulation).</summary>
    Private _barrePrecedenteSauvegarde As (Clair As Integer, Fonce As Integer)

    ''' <summary>Copie de sauvegarde de l'état des videaux à la photo précédente (annulation).</summary>
    Private _sortiesPrecedentesSauvegarde As (Clair As Integer, Fonce As Integer)

#Region "Correction du coup précédent"

    ''' <summary>
    ''' Returns Nothing unless exactly one alternative previous move makes the current photo fully
    ''' explained. For each candidate, the reference position is cloned, the candidate's difference
    ''' is applied and coherence is checked, then a silent analysis runs. A candidate "explains" the
    ''' photo when that analysis is Conforme, has zero visible gaps and yields at least one move.
    ''' With reanalyser False the trial result is returned; with True a logged full analysis must
    ''' also be Conforme.
    ''' </summary>
    Private Function EssayerCoupPrecedentAlternatif(resultatInitial As ResultatEtatApplicatif, alternatives As List(Of JeuCandidat), etatInscrit As EtatJeu, referenceEtat As Dictionary(Of Integer, (Clair As Integer, Fonce As Integer)), barreReference As (Clair As Integer, Fonce As Integer), sortiesReference As (Clair As Integer, Fonce As Integer), zones As List(Of CheckerDetector.ZoneDetectionResult), couleurJoueur As Integer, desConnus As List(Of Integer), lignes As List(Of String), slotsMasquesParDes As HashSet(Of String), alternativesDes As List(Of (Integer, Integer)), desDouteux As List(Of Integer), unsDouteux As Integer, arriveesVuesParDecor As HashSet(Of Integer), refuserCoupIncoherent As Boolean, forcerMeilleurJeu As Boolean, reanalyser As Boolean) As EssaiCoupPrecedent
        ' Missing alternatives, inscribed state or zones leave nothing to test.
        If alternatives Is Nothing OrElse alternatives.Count = 0 OrElse etatInscrit Is Nothing OrElse zones Is Nothing Then Return Nothing
        ' A current result that is already acceptable needs no correction, so no alternative is
        ' tried.
        If ResultatAcceptablePourCorrectionAuto(resultatInitial) Then Return Nothing

        ' Colours are numbered 1 and 2, so 3 - 1 = 2 and 3 - 2 = 1; the previous move is labelled
        ' with the opponent's colour in the trace.
        Dim couleurAdversaire As Integer = 3 - couleurJoueur
        Dim etatReference As EtatJeu = EtatJeuDepuisReference(referenceEtat, barreReference, sortiesReference)
        lignes.Add("")
        lignes.Add(String.Format("=== Correction automatique du coup précédent : {0} autre(s) jeu(x) essayé(s) ", alternatives.Count) &
                   String.Format("(coup courant : {0}) ===", If(resultatInitial Is Nothing, "aucun résultat", resultatInitial.Statut & ", " & CStr(resultatInitial.EcartVisible) & " écart(s)")))

        Dim expliquants As New List(Of (Jeu As JeuCandidat, Reference As EtatJeu, Resultat As ResultatEtatApplicatif))()
        For Each candidat As JeuCandidat In alternatives
            If candidat Is Nothing OrElse candidat.Etat Is Nothing Then Continue For
            ' Each candidate works on its own clone, so the reference stays unchanged for the next
            ' candidate and for the final reference in the tuple.
            Dim etatEssai As EtatJeu = etatReference.Cloner()
            AjouterDifference(etatEssai, candidat.Etat, etatInscrit)
            Dim texteJeu As String = TexteJeuTrace(candidat, couleurAdversaire)
            Dim raison As String = ""
            ' Incoherent positions are logged with their reason and never analysed.
            If Not EtatCoherent(etatEssai, raison) Then
                lignes.Add(String.Format("  {0} : position incohérente ({1}), écarté.", texteJeu, raison))
                Continue For
            End If

            Dim resultatEssai As ResultatEtatApplicatif = Nothing
            Dim explique As Boolean
            Try
                ' The trial writes its trace to a throwaway list so only the one-line summary
                ' reaches lignes; an exception skips just this candidate.
                resultatEssai = AnalyserTourParEtatApplicatif(zones, etatEssai.VersDictionnaire(), (etatEssai.BarreClair, etatEssai.BarreFoncee), (etatEssai.SortiesClair, etatEssai.SortiesFoncee), couleurJoueur, desConnus, New List(Of String)(), False, True, refuserCoupIncoherent, False, slotsMasquesParDes, alternativesDes, desDouteux, unsDouteux, arriveesVuesParDecor)
            Catch ex As Exception
                lignes.Add(String.Format("  {0} : essai impossible ({1}).", texteJeu, ex.Message))
                Continue For
            End Try
            ' All four conditions are required: for example, Conforme with 1 visible gap, or
            ' Conforme with no moves, does not count.
            explique = resultatEssai IsNot Nothing AndAlso resultatEssai.Statut = "Conforme" AndAlso resultatEssai.EcartVisible = 0 AndAlso resultatEssai.Coups IsNot Nothing AndAlso resultatEssai.Coups.Count > 0
            lignes.Add(String.Format("  {0} ({1} écart(s) sur la photo de son coup) -> coup courant : ", texteJeu, candidat.Ecart) &
                       If(resultatEssai Is Nothing, "aucun résultat", String.Format("{0}, {1} écart(s)", resultatEssai.Statut, resultatEssai.EcartVisible)) &
                       If(explique, " — EXPLIQUE LA PHOTO", ""))
            If explique Then
                expliquants.Add((candidat, etatEssai, resultatEssai))
            End If
        Next

        ' No explaining candidate means the previous move is kept as recorded.
        If expliquants.Count = 0 Then
            lignes.Add("  Aucun autre jeu n'explique cette photo : coup précédent gardé.")
            Return Nothing
        End If
        ' Two or more explaining candidates are treated as ambiguous, and none of them is chosen.
        If expliquants.Count > 1 Then
            lignes.Add(String.Format("  {0} jeux expliquent cette photo : ambigu, coup précédent gardé.", expliquants.Count))
            Return Nothing
        End If

        Dim retenu = expliquants(0)
        ' The caller gets the quick trial result without any shared state being touched.
        If Not reanalyser Then
            Return New EssaiCoupPrecedent With {.Jeu = retenu.Jeu, .Reference = retenu.Reference, .Resultat = retenu.Resultat}
        End If

        ' Trial analyses may have changed the live board gaps and pending notation correction, so
        ' both are restored or cleared before the logged analysis.
        _ecartsPlateauLive = _ecartsPlateauLiveSauvegarde
        _correctionNotationEnAttente = Nothing
        lignes.Add("")
        lignes.Add(String.Format("=== Coup courant analysé depuis la position corrigée (coup précédent : {0}) ===", TexteJeuTrace(retenu.Jeu, couleurAdversaire)))
        Dim etatCorrige As EtatJeu = retenu.Reference
        ' Unlike the trials, this run logs into lignes and passes forcerMeilleurJeu through.
        Dim resultatCorrige As ResultatEtatApplicatif = AnalyserTourParEtatApplicatif(zones, etatCorrige.VersDictionnaire(), (etatCorrige.BarreClair, etatCorrige.BarreFoncee), (etatCorrige.SortiesClair, etatCorrige.SortiesFoncee), couleurJoueur, desConnus, lignes, False, False, refuserCoupIncoherent, forcerMeilleurJeu, slotsMasquesParDes, alternativesDes, desDouteux, unsDouteux, arriveesVuesParDecor)
        ' On refusal, state is restored again and the original reference is re-analysed with a
        ' discarded trace, so shared state reflects the kept previous move.
        If resultatCorrige Is Nothing OrElse resultatCorrige.Statut <> "Conforme" Then
            lignes.Add(String.Format("  Refusé par l'analyse complète ({0}) : coup précédent gardé.", If(resultatCorrige Is Nothing, "aucun résultat", resultatCorrige.Statut)))
            _ecartsPlateauLive = _ecartsPlateauLiveSauvegarde
            _correctionNotationEnAttente = Nothing
            AnalyserTourParEtatApplicatif(zones, referenceEtat, barreReference, sortiesReference, couleurJoueur, desConnus, New List(Of String)(), False, False, refuserCoupIncoherent, forcerMeilleurJeu, slotsMasquesParDes, alternativesDes, desDouteux, unsDouteux, arriveesVuesParDecor)
            Return Nothing
        End If

        ' Marks the result so later code can see which previous move replaced the recorded one.
        resultatCorrige.CoupPrecedentCorrige = retenu.Jeu
        lignes.Add(String.Format("CORRECTION AUTOMATIQUE : coup précédent corrigé en {0} — coup courant Conforme.", TexteJeuTrace(retenu.Jeu, couleurAdversaire)))
        Return New EssaiCoupPrecedent With {.Jeu = retenu.Jeu, .Reference = retenu.Reference, .Resultat = resultatCorrige}
    End Function

    ''' <summary>
    ''' The correction is applied against the saved position from the earlier photo. The current
    ''' previous-state fields are stashed, replaced by the saved copies for the call, and restored
    ''' in Finally even if AppliquerCorrectionCoup throws.
    ''' </summary>
    Private Sub AppliquerCorrectionCoupPrecedentAuto(coup As CoupMemorise, essai As EssaiCoupPrecedent)
        If coup Is Nothing OrElse coup.Analyse Is Nothing OrElse essai Is Nothing OrElse essai.Jeu Is Nothing Then Return

        Dim nomJoueur As String = NomJoueurCouleur(coup.Joueur)
        Dim texteAvant As String = coup.Texte
        Dim etatCourant As Dictionary(Of Integer, (Clair As Integer, Fonce As Integer)) = _etatPrecedent
        Dim barreCourante As (Clair As Integer, Fonce As Integer) = _barrePrecedente
        Dim sortiesCourantes As (Clair As Integer, Fonce As Integer) = _sortiesPrecedentes
        _etatPrecedent = _etatPrecedentSauvegarde
        _barrePrecedente = _barrePrecedenteSauvegarde
        _sortiesPrecedentes = _sortiesPrecedentesSauvegarde
        Dim corrige As Boolean = False
        Try
            corrige = AppliquerCorrectionCoup(coup, essai.Jeu)
        Catch ex As Exception
        Finally
            If corrige Then
                ' On success, whatever AppliquerCorrectionCoup left in the previous-state fields
                ' becomes the new saved copy, so a later undo starts from the corrected position.
                _etatPrecedentSauvegarde = _etatPrecedent
                _barrePrecedenteSauvegarde = _barrePrecedente
                _sortiesPrecedentesSauvegarde = _sortiesPrecedentes
            End If
            ' The current position always comes back, whether or not the correction succeeded.
            _etatPrecedent = etatCourant
            _barrePrecedente = barreCourante
            _sortiesPrecedentes = sortiesCourantes
        End Try

        ' Alternatives are dropped in both outcomes.
        coup.Analyse.Alternatives = Nothing
        If corrige Then
            AfficherAlerteJeu(Traduction.Tr("coupPrecedentAuto.alerte", "Coup précédent de {0} corrigé automatiquement : « {1} » → « {2} » (la photo de ce coup le confirme).", New Object() {nomJoueur, texteAvant, coup.Texte}), 10000, True)
        End If
    End Sub

#End Region

#Region "Juge-décor"

    ''' <summary>
    ''' A bench profile path, when set, takes priority over the current calibration profile.
    ''' </summary>
    Private Function CheminProfilDecor() As String
        If Not String.IsNullOrEmpty(_cheminProfilDecorBanc) Then
            Return _cheminProfilDecorBanc
        End If
        Return CalibrationProfileStore.GetCurrentProfilePath()
    End Function

    ''' <summary>
    ''' Returns the arrows whose slot 0 covers at least 90 % of the FractionDisque difference from
    ''' the reference, keyed through ZoneJeuCamera. Fractions from 0.2 up to 0.9 are only logged,
    ''' and lower ones are only stored. Example: 0.95 goes into the set, 0.5 is logged as "50 %",
    ''' 0.1 is kept silently in the fractions.
    ''' </summary>
    Private Function FlechesSlot0ChangeesSelonDecor(warp As Mat, slotsOccupesParDes As HashSet(Of String), lignes As List(Of String)) As HashSet(Of Integer)
        Dim fleches As New HashSet(Of Integer)()
        Dim fractions As New Dictionary(Of Integer, Double)()
        ' The field gets the new dictionary before any early return, so callers see an empty one
        ' for this photo rather than the previous photo's values.
        _fractionsSlot0Decor = fractions
        If warp Is Nothing OrElse warp.Empty() OrElse warp.Channels() <> 3 OrElse _warpCalibration Is Nothing Then Return fleches

        Dim retenues As New List(Of String)()
        Dim sousSeuil As New List(Of String)()
        Try
            SyncLock _verrouDecor
                PreparerDecor(CheminProfilDecor())
                If _referenceDecor Is Nothing Then Return fleches
                ' The reference must match the current calibration signature and warp size;
                ' otherwise no arrow is reported.
                If _referenceDecor.Signature <> ReferenceDecor.CalculerSignature(_warpCalibration) Then Return fleches
                If warp.Width <> _referenceDecor.Largeur OrElse warp.Height <> _referenceDecor.Hauteur Then Return fleches

                Using ecart As EcartPhotoDecor = _referenceDecor.CalculerEcart(warp)
                    If ecart Is Nothing Then Return fleches
                    For zone As Integer = 1 To 24
                        ' Slots masked by dice are skipped, since their difference would come from
                        ' the dice.
                        If slotsOccupesParDes Is Nothing OrElse Not slotsOccupesParDes.Contains(CheckerDetector.CleSlot(zone, 0)) Then
                            Dim rectangle As Rect = ReferenceDecor.RectangleSlot(_warpCalibration, zone, 0)
                            If rectangle.Width > 0 AndAlso rectangle.Height > 0 Then
                                Dim fraction As Double = ReferenceDecor.FractionDisque(ecart, rectangle)
                                If Not Double.IsNaN(fraction) Then
                                    ' NaN fractions are neither stored nor judged.
                                    fractions(ZoneJeuCamera(zone)) = fraction
                                    If fraction < 0.9 Then
                                        If fraction >= 0.2 Then
                                            sousSeuil.Add(String.Format("zone {0} = flèche {1} ({2:F0} %)", zone, ZoneJeuCamera(zone), fraction * 100.0))
                                        End If
                                    Else
                                        fleches.Add(ZoneJeuCamera(zone))
                                        retenues.Add(String.Format("zone {0} = flèche {1} ({2:F0} %)", zone, ZoneJeuCamera(zone), fraction * 100.0))
                                    End If
                                End If
                            End If
                        End If
                    Next
                End Using
            End SyncLock
        Catch ex As Exception
            ' On error, everything is cleared, including the dictionary already published in
            ' _fractionsSlot0Decor, so no partial result is used.
            fleches.Clear()
            fractions.Clear()
            retenues.Clear()
            sousSeuil.Clear()
        End Try

        ' Trace lines are only written when a list is supplied.
        If retenues.Count > 0 AndAlso lignes IsNot Nothing Then
            lignes.Add("[Arrivée vue par le décor] Slot 0 changé par rapport au décor : " & String.Join(", ", retenues) & " — une arrivée sur ces flèches n'est pas pénalisée comme invisible.")
        End If
        If sousSeuil.Count > 0 AndAlso lignes IsNot Nothing Then
            lignes.Add(String.Format("[Arrivée vue par le décor] Sous le seuil ({0:F0} %, non retenues) : ", ToleranceCouleurVideauBande) & String.Join(", ", sousSeuil) & ".")
        End If
        Return fleches
    End Function

    Private Sub ActiverJugeDecor()
        ' The judge installed on CheckerDetector holds this form, and DesactiverJugeDecor removes
        ' it by setting Nothing.
        CheckerDetector.JugeDecor = New JugeDecorMatch(Me)
    End Sub

    Private Sub DesactiverJugeDecor()
        CheckerDetector.JugeDecor = Nothing
    End Sub

    ''' <summary>
    ''' Ouvre la session de traitement d'une photo : verrou décor acquis, préparation
    ''' du décor du jeu, copie de la photo de référence et seuils de rejet par slot et couleur.
    ''' </summary>
    Private Function OuvrirSessionJugeDecor(warpCalibration As WarpCalibration, warp As Mat) As SessionJugeDecor
        ' Without calibration or a non-empty photo, no session is opened, and callers get Nothing.
        If warpCalibration Is Nothing OrElse warp Is Nothing OrElse warp.Empty() Then Return Nothing

        Dim copieReference As Mat
        ' Indices 0 to 3 for slots and 0 to 11 for colours, filled under the lock from the
        ' qualification.
        Dim seuils(3, 11) As Double
        Dim seuilPresent As Boolean = False
        SyncLock _verrouDecor
            PreparerDecor(CheminProfilDecor())

            If _referenceDecor Is Nothing OrElse _qualificationDecor Is Nothing Then Return Nothing

            Dim warpCourantSig As String = ReferenceDecor.CalculerSignature(warpCalibration)
            If _referenceDecor.Signature <> warpCourantSig Then Return Nothing
            If warp.Width <> _referenceDecor.Largeur OrElse warp.Height <> _referenceDecor.Hauteur Then Return Nothing

            ' La copie de la photo de référence est refaite si la référence
            ' du jeu a changé depuis la session mise en cache.
            If _copieReferenceJuge Is Nothing OrElse _versionCopieReferenceJuge <> _referenceDecor.Version Then
                ' The reference copy is cached across sessions and only remade when the reference
                ' Version changes; PreparerDecor sets the version to -1 to force a new copy.
                _copieReferenceJuge = _referenceDecor.CopieImage()
                _versionCopieReferenceJuge = _referenceDecor.Version
            End If
            copieReference = _copieReferenceJuge

            ' Slot 0 always gets NaN, and a session is only opened if at least one other cell
            ' holds a threshold.
            For numeroSlot As Integer = 0 To 3
                For numeroCouleur As Integer = 0 To 11
                    ' Slot 0 : non surveillé.
                    seuils(numeroSlot, numeroCouleur) =
                        If(numeroSlot = 0, Double.NaN,
                            _qualificationDecor.SeuilRejetStrict(numeroSlot, numeroCouleur))
                    If Not Double.IsNaN(seuils(numeroSlot, numeroCouleur)) Then seuilPresent = True
                Next
            Next
        End SyncLock

        ' Sans seuil, le juge-décor ne lit rien de la photo.
        If Not seuilPresent Then Return Nothing

        ' The lighting gain is computed outside the lock, from the photo and the cached reference
        ' copy.
        Return New SessionJugeMatch With {
            .Fenetre = Me,
            .Calibration = warpCalibration,
            .Reference = copieReference,
            .Gain = ReferenceDecor.GainEclairage(warp, copieReference),
            .Seuils = seuils}
    End Function

    Private Sub NoterRejetReel(numeroZone As Integer, numeroSlot As Integer, decor As Integer, couleur As Integer, fraction As Double, seuil As Double)
    End Sub

    ''' <summary>
    ''' Builds expected light and dark counts per zone from the start position, then passes them
    ''' with camera detections to TraiterPhotoDecor under the label "départ".
    ''' </summary>
    Private Sub InitialiserReferenceDecorDepart(warpFileName As String, depart As DepartXgid, zonesCamera As List(Of CheckerDetector.ZoneDetectionResult))
        Try
            Dim attendu As New Dictionary(Of Integer, (Clair As Integer, Fonce As Integer))()
            For zone As Integer = 1 To 24
                attendu(zone) = AttenduDepartZone(depart, zone)
            Next
            Dim barreClair As Integer = 0
            Dim barreFoncee As Integer = 0
            If depart IsNot Nothing AndAlso depart.Position IsNot Nothing Then
                ' When white is the light side, BarWhite counts as the light bar; otherwise the
                ' two counts swap.
                barreClair = If(_blancEstClair, depart.Position.BarWhite, depart.Position.BarBlack)
                barreFoncee = If(_blancEstClair, depart.Position.BarBlack, depart.Position.BarWhite)
            End If
            Dim attenduParZone As Func(Of Integer, Integer, Integer) =
                Function(zone As Integer, couleur As Integer) If(couleur = 1, attendu(zone).Clair, attendu(zone).Fonce)
            Dim slotDetecte As Func(Of Integer, Integer, CheckerDetector.SlotDetectionResult) =
                Function(zone As Integer, slot As Integer) As CheckerDetector.SlotDetectionResult
                    If zonesCamera Is Nothing Then Return Nothing
                    For Each zoneDetectee As CheckerDetector.ZoneDetectionResult In zonesCamera
                        If zoneDetectee IsNot Nothing AndAlso zoneDetectee.NumeroZone = zone AndAlso zoneDetectee.Slots IsNot Nothing Then
                            Return zoneDetectee.Slots.ElementAtOrDefault(slot)
                        End If
                    Next
                    Return Nothing
                End Function
            TraiterPhotoDecor(warpFileName, "départ", attenduParZone, slotDetecte, Nothing, barreClair, barreFoncee, True, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Alerts only when the bar looks occupied (estimate at least 0.4) while the game state holds
    ''' no bar checker and a lone checker is missing. Every early exit clears the last alert, so the
    ''' same situation will alert again once it returns.
    ''' </summary>
    Private Sub SignalerBarreOccupee(resultat As ResultatEtatApplicatif)
        If _bancEssaiActif OrElse Double.IsNaN(_derniereOccupationBarre) Then
            _derniereAlerteBarre = ""
            Return
        End If
        ' Example: 0.3 exits here, while 0.5 goes on to the state checks.
        If _derniereOccupationBarre < 0.4 Then
            _derniereAlerteBarre = ""
            Return
        End If

        ' The final state is preferred, and the start state is used when there is no final state.
        Dim etat As EtatJeu = If(resultat IsNot Nothing, If(resultat.EtatFinal, resultat.EtatDepart), Nothing)
        ' Checkers on the bar in the game state explain the occupancy, so there is nothing to
        ' report.
        If etat Is Nothing OrElse etat.BarreClair + etat.BarreFoncee > 0 Then
            _derniereAlerteBarre = ""
            Return
        End If

        Dim raison As String = ""
        Dim victimes As List(Of String) = VictimesPriseNonVue(resultat, raison)
        If victimes.Count = 0 Then
            _derniereAlerteBarre = ""
            Return
        End If

        Dim texteVictimes As String = String.Join(", ", victimes)
        ' The same victim text as the last alert is not shown twice in a row.
        If texteVictimes = "" OrElse Not String.Equals(texteVictimes, _derniereAlerteBarre, StringComparison.Ordinal) Then
            _derniereAlerteBarre = texteVictimes
            Dim message As String = Traduction.Tr("frmMatch.alerte.BarreOccupee", "Une dame semble posée sur la barre, alors que la partie n'en tient aucune.{0}{1}{0}Vérifiez le dernier coup : une prise a-t-elle eu lieu ? Si oui, Ctrl, remettez les dames comme avant le coup, rejouez-le, puis appuyez sur la pendule.",
                New Object() {vbCrLf, If(victimes.Count > 0, Traduction.Tr("frmMatch.alerte.BarreOccupeeManquantes", "Dame(s) attendue(s) mais non vue(s) (numérotation de {0}) : {1}.", New Object() {NomJoueurCouleur(PlayerColor.White), texteVictimes}), "")})
            Try
                ' The alert is posted to the UI thread, and only while the form has a live handle.
                If IsDisposed OrElse Not IsHandleCreated Then Return
                BeginInvoke(New Action(Sub() AfficherAlerteJeu(message, 10000, True)))
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only checks when exactly one colour moved; the other colour is the possible victim of an
    ''' unseen hit. A point counts when the victim had exactly one checker there before and after,
    ''' but fewer than one is detected. Example: dark moved, light has 1 on point 8 in both states,
    ''' detection sees 0, so the point-8 entry is listed.
    ''' </summary>
    Private Function VictimesPriseNonVue(resultat As ResultatEtatApplicatif, ByRef raison As String) As List(Of String)
        Dim victimes As New List(Of String)()
        Dim etatDepart As EtatJeu = resultat.EtatDepart
        Dim etatFinal As EtatJeu = resultat.EtatFinal
        If etatDepart Is Nothing OrElse etatFinal Is Nothing Then
            raison = "coup non retenu, une prise ne peut pas être vérifiée"
            Return victimes
        End If
        If resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then
            raison = "détection des dames absente"
            Return victimes
        End If

        Dim clairABouge As Boolean = False
        Dim fonceABouge As Boolean = False
        For point As Integer = 1 To 24
            If etatDepart.Clair(point) <> etatFinal.Clair(point) Then clairABouge = True
            If etatDepart.Fonce(point) <> etatFinal.Fonce(point) Then fonceABouge = True
        Next
        ' If both colours moved, or neither did, a hit cannot be attributed, so only the reason is
        ' set.
        If clairABouge = fonceABouge Then
            raison = If(clairABouge, "les deux couleurs ont bougé selon la partie", "aucune dame n'a bougé selon la partie (joueur bloqué)")
            Return victimes
        End If

        ' A dark move makes light the victim, and a light move makes dark the victim.
        Dim victimeClaire As Boolean = fonceABouge
        For point As Integer = 1 To 24
            If victimeClaire Then
                If etatDepart.Clair(point) = 1 AndAlso etatFinal.Clair(point) = 1 AndAlso resultat.DetecteClair(point) < 1 Then
                    victimes.Add(String.Format("{0} sur le point {1}", NomJoueurCouleur(PlayerColor.White), point))
                End If
            ElseIf etatDepart.Fonce(point) = 1 AndAlso etatFinal.Fonce(point) = 1 AndAlso resultat.DetecteFonce(point) < 1 Then
                victimes.Add(String.Format("{0} sur le point {1}", NomJoueurCouleur(PlayerColor.Black), point))
            End If
        Next
        If victimes.Count = 0 Then
            raison = String.Format("aucune dame isolée de {0} (adversaire du joueur qui a joué) ne manque sur la photo", NomJoueurCouleur(If(victimeClaire, PlayerColor.White, PlayerColor.Black)))
        End If
        Return victimes
    End Function

    ''' <summary>
    ''' Only recorded statuses without a recalage feed TraiterPhotoDecor; other turns just clear the
    ''' bar estimate and re-run the alert check.
    ''' </summary>
    Private Sub MettreAJourReferenceDecorTour(warpFileName As String, zonesJeu As List(Of CheckerDetector.ZoneDetectionResult), resultat As ResultatEtatApplicatif, slotsMasquesCamera As HashSet(Of String))
        If resultat Is Nothing Then Return
        Try
            If resultat.EtatFinal Is Nothing OrElse Not StatutsCoupEnregistre.Contains(resultat.Statut) Then
                _derniereOccupationBarre = Double.NaN
                DiagnosticBarreSeule(warpFileName, String.Format("tour ({0}, non exploité)", resultat.Statut), resultat.EtatFinal)
                ' With the estimate just set to NaN, this call only clears the last alert.
                SignalerBarreOccupee(resultat)
                Return
            End If
            If Not String.IsNullOrEmpty(resultat.Recalage) Then
                _derniereOccupationBarre = Double.NaN
                DiagnosticBarreSeule(warpFileName, "tour (recalé, non exploité)", resultat.EtatFinal)
                SignalerBarreOccupee(resultat)
                Return
            End If

            ' The lambdas read this clone rather than resultat.EtatFinal.
            Dim etatFinal As EtatJeu = resultat.EtatFinal.Cloner()
            Dim attenduParZone As Func(Of Integer, Integer, Integer) =
                Function(zone As Integer, couleur As Integer) If(couleur = 1, etatFinal.Clair(zone), etatFinal.Fonce(zone))
            Dim slotDetecte As Func(Of Integer, Integer, CheckerDetector.SlotDetectionResult) =
                Function(zone As Integer, slot As Integer) As CheckerDetector.SlotDetectionResult
                    If zonesJeu Is Nothing Then Return Nothing
                    For Each zoneDetectee As CheckerDetector.ZoneDetectionResult In zonesJeu
                        If zoneDetectee IsNot Nothing AndAlso zoneDetectee.NumeroZone = zone AndAlso zoneDetectee.Slots IsNot Nothing Then
                            Return zoneDetectee.Slots.ElementAtOrDefault(slot)
                        End If
                    Next
                    Return Nothing
                End Function
            ' Cleared before processing, so SignalerBarreOccupee never acts on an estimate left
            ' over from an earlier photo.
            _derniereOccupationBarre = Double.NaN
            ' The last argument is True only for a Conforme turn; dice-masked slots are passed
            ' through.
            TraiterPhotoDecor(warpFileName, String.Format("tour ({0})", resultat.Statut), attenduParZone, slotDetecte, slotsMasquesCamera, etatFinal.BarreClair, etatFinal.BarreFoncee, False, String.Equals(resultat.Statut, "Conforme", StringComparison.Ordinal))
            SignalerBarreOccupee(resultat)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the reference when it is missing, or its signature, size or frames no longer fit the
    ''' calibration. A reload resets the consecutive-gap counts, the bar reference and the judge's
    ''' cached copy. Compatible frames whose text differs are adopted in place. The qualification
    ''' follows the same rule. Both callers hold _verrouDecor.
    ''' </summary>
    Private Sub PreparerDecor(cheminProfil As String)
        Dim signature As String = ReferenceDecor.CalculerSignature(_warpCalibration)
        Dim cadres As String = ReferenceDecor.TexteCadres(_warpCalibration)
        Dim ecartCadres As Double = 0.0
        If _referenceDecor Is Nothing OrElse _referenceDecor.Signature <> signature OrElse _referenceDecor.Largeur <> _warpCalibration.WarpWidth OrElse _referenceDecor.Hauteur <> _warpCalibration.WarpHeight OrElse Not ReferenceDecor.CadresCompatibles(_referenceDecor.Cadres, _warpCalibration, ecartCadres) Then
            ' The old reference is disposed before it is replaced.
            _referenceDecor?.Dispose()
            Dim erreur As String = ""
            _referenceDecor = ReferenceDecor.Charger(cheminProfil, _warpCalibration, erreur)
            Array.Clear(_ecartsConsecutifsDecor, 0, _ecartsConsecutifsDecor.Length)
            _referenceBarreDepart = ""
            _copieReferenceJuge = Nothing
            ' -1 never equals a loaded Version, so the next session copies the image again.
            _versionCopieReferenceJuge = -1
        ElseIf _referenceDecor.Cadres <> cadres Then
            _referenceDecor.AdopterCadres(_warpCalibration)
        End If

        If _qualificationDecor Is Nothing OrElse _qualificationDecor.Signature <> signature OrElse Not ReferenceDecor.CadresCompatibles(_qualificationDecor.Cadres, _warpCalibration, ecartCadres) Then
            Dim erreurStatistiques As String = ""
            _qualificationDecor = QualificationDecor.Charger(ReferenceDecor.CheminStatistiques(cheminProfil), signature, erreurStatistiques, _warpCalibration)
            ' A freshly loaded qualification is returned without the frame-text update below.
            Return
        End If
        If _qualificationDecor.Cadres <> cadres Then
            _qualificationDecor.Cadres = cadres
        End If
    End Sub

#End Region

End Class
