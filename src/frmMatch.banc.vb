' Replays the archived photos of one match folder offline, one by one, and writes a text report
' comparing the bench's reading of each photo with the move recorded in the .xgid, the move the
' engine proposed during the match and what the match kept (inscribed, refused, cancelled or
' deferred). The folder's journal, .xgid entries, optional .mat and side lists are read first. The
' form's live state is then saved and the archived profile and decor are swapped in. Each photo
' goes through RejouerPhotoBancAsync with a trace listener attached, and its verdict is counted
' and written as a report row, with a trace file when it differs. In chained mode the bench
' carries its own position and deferral context from photo to photo and resets them at each new
' game. A Finally block always restores the saved state before the report is written.
Imports System.IO
Imports System.Text
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These verdict texts are compared for exact equality when deciding whether a row is a
    ''' discrepancy and when flagging a regression before an automatic correction. Changing a
    ''' wording here changes both tests and also the summary counts, which are keyed by the verdict
    ''' text.
    ''' </summary>
    Private Const VerdictJetCorrigeBanc As String = "OK (jet corrigé après le coup en match)"
    Private Const VerdictJetAConfirmerBanc As String = "JET À CONFIRMER (vrai jet proposé)"
    Private Const VerdictCoupCorrigeEnMatchBanc As String = "CORRIGÉ EN MATCH (chaîne recalée sur le .xgid)"
    Private Const VerdictRegressionRecaleeBanc As String = "DIFFÉRENT (RÉGRESSION, chaîne recalée sur le .xgid)"
    Private Const VerdictCoupIllegalSignaleBanc As String = "inscrit puis annulé en match — banc : coup illégal signalé"
    Private Const VerdictCoupMalJoueAnnuleBanc As String = "inscrit puis annulé en match — banc : coup mal joué, annulé comme en match"
    Private Const VerdictDeBougeApresCoupBanc As String = "inscrit puis annulé en match — banc : dé bougé après le coup"
    Private Const VerdictDiffereCommeEnMatchBanc As String = "OK (différé comme en match)"

    ''' <summary>
    ''' Lines from the last replayed turn, read after each photo. In chained mode only lines
    ''' starting with the deferral keywords are copied into the report; all of them go into the
    ''' trace file.
    ''' </summary>
    Private _lignesDernierTourBanc As List(Of String)
    ''' <summary>
    ''' When not empty after a replay, this line is added under that photo's row in the report.
    ''' </summary>
    Private _lignePhotoDepartBanc As String
    ''' <summary>
    ''' Path of the last inscribed photo of the previous game. It is set each time the game number
    ''' changes and cleared at the start of a run.
    ''' </summary>
    Private _dernierePhotoAutreMancheBanc As String
    ''' <summary>
    ''' Reset to False in the Finally block, whatever happened during the run.
    ''' </summary>
    Private _guidageSuspenduBanc As Boolean

#Region "Mode banc d'essai (non interactif)"

    ''' <summary>
    ''' Rejoue, photo par photo, les photos archivées d'un dossier de match (Photos.txt, fichier
    ''' .xgid et éventuel .mat), confronte chaque lecture du banc au coup attendu et à ce qu'a
    ''' retenu le match, puis écrit un rapport texte dans le dossier. Renvoie le chemin du rapport
    ''' (vide si le dossier est incomplet).
    ''' </summary>
    Private Async Function ExecuterBancEssaiAsync(ByVal dossier As String, Optional ByVal toutesLesTraces As Boolean = False, Optional ByVal enchaine As Boolean = False) As Task(Of String)
        ' The journal and a .xgid file are both required; the .mat is optional.
        Dim cheminJournal As String = Path.Combine(dossier, NomJournalArchive)
        ' When several files match the pattern, the first one returned by GetFiles is used, and
        ' that order is not guaranteed by the file system.
        Dim fichierXgid As String = Directory.GetFiles(dossier, MotifFichierXgidArchive).FirstOrDefault()
        Dim fichierMat As String = Directory.GetFiles(dossier, MotifFichierMatArchive).FirstOrDefault()
        ' An incomplete folder shows a warning and returns an empty path, so callers must treat ""
        ' as "no report".
        If Not File.Exists(cheminJournal) OrElse fichierXgid Is Nothing Then
            MessageBox.Show(String.Format("Il faut {0} et le fichier {1} dans le dossier.", NomJournalArchive, SuffixeFichierXgidCoups), "Banc d'essai", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return ""
        End If
        ' Traces from an earlier run are removed so the folder only holds this run's traces. A
        ' failure to delete is ignored and the run goes on.
        Try
            Dim dossierTraces As String = Path.Combine(dossier, "Banc_traces")
            If Directory.Exists(dossierTraces) Then
                Directory.Delete(dossierTraces, True)
            End If
        Catch ex As Exception
        End Try
        Dim photos As List(Of PhotoBanc) = LirePhotosBanc(cheminJournal)
        Dim entrees As List(Of EntreeXgidBanc) = LireXgidBanc(fichierXgid)
        ' Returns how many photos were reattached to the previous move; a non-zero count is
        ' reported in the header further down.
        Dim nbRattachees As Integer = CorrigerNumerosAnciensPhotos(photos, entrees)
        ' Produces header lines about the positions before each move, found from the journal; they
        ' are added to the report after the mode lines.
        Dim lignesAvantCoup As List(Of String) = RepererAvantCoupParJournalBanc(dossier, photos, entrees)
        Dim annulationsAcceptees As List(Of (String, String)) = LireAnnulationsAccepteesBanc(dossier)
        Dim desBouges As List(Of (String, (Integer, Integer), String)) = LireDesBougesBanc(dossier)
        ' Without a .mat the dictionary is empty and the header states that the .xgid notation is
        ' the reference.
        Dim mat As Dictionary(Of String, String) = If(fichierMat Is Nothing, New Dictionary(Of String, String)(), LireMatBanc(fichierMat))
        Dim lignes As New List(Of String)
        lignes.Add(String.Format("Banc d'essai — {0} — {1:yyyy-MM-dd HH:mm:ss}", Path.GetFileName(dossier), DateTime.Now))
        lignes.Add(String.Format("Version : {0}", My.Application.Info.Version))
        lignes.Add(String.Format("{0} photo(s) dans {1}, {2} coup(s) dans le .xgid", photos.Count, NomJournalArchive, entrees.Count) & If(fichierMat Is Nothing, " ; pas de .mat (référence : notation du .xgid)", "") & ".")
        lignes.Add(If(toutesLesTraces, "Traces : TOUTES les photos dans Banc_traces\", "Traces : photos en écart seulement (Banc_traces\)") & ", avec la trace Debug complète de chaque photo.")
        ' Chained mode only adds two fixed description lines to the header; the replay differences
        ' are driven by the enchaine flag further down.
        If enchaine Then
            lignes.Add("Différé : version 2026-11-16 z9 (claires de la barre comptées aussi en direct ; marge de la barre aussi pour une concurrente qui diffère par les sorties ; claires de la barre, entre les charnières, dans l'écart du faisceau ; lecture des claires sur la barre, trace seule ; fin de manche par l'hypothèse confirmée par la photo ; pas de sorties déduites par l'ancre pendant le suivi ; dernier coup incertain par transposition, hors chemin depuis la photo ; faisceau gardé après « aucun déplacement vu » ; « 1 » lu pour un 2 sans refus (frmMatch.vb) ; fin de manche vue sur une photo « aucun déplacement vu » pendant le différé ; fin de manche retrouvée au retraitement : coups « ???? » joués après la fin retirés, issue recalculée ; lecture de la barre coupée ; FAISCEAU de positions pendant le différé, rattrapage automatique ; réancrage sur la photo pendant le suivi ; échec de mémorisation signalé ; suivi par hypothèse sans jeu vide illégal, recalage par la barre ; fin de manche par la photo avec question ; retraitement contrôlé par la photo, périodes chaînées ; recalage en cours de match ; hypothèse aux dés lus sur photo incohérente ; hypothèse aux dés lus pendant le différé, sauf photo expliquée à zéro écart ; coup bloqué compté pour le retour au live ; bloqué avec dé douteux inscrit)")
            lignes.Add("Mode : ENCHAÎNÉ (traitement du différé) — photos inscrites en match seulement, une par coup ; position tenue par le banc (pas celle du .xgid) ; décrochage, rattrapage, réancrage et fin de manche comme en match.")
        End If
        lignes.AddRange(lignesAvantCoup)
        If nbRattachees > 0 Then
            lignes.Add(String.Format("{0} photo(s) rattachée(s) au coup précédent (Photos.txt d'avant le 21/10 au soir : photo comptée après ", nbRattachees) & "le « Cannot Move » automatique de l'adversaire).")
        End If
        ' Stays Nothing only if the reader returns no dictionary; at the end, If(referenceCauses,
        ' mat) then falls back to the .mat notation for the proposals.
        Dim referenceCauses As Dictionary(Of String, String) = Nothing
        Dim differesProvoques As New List(Of String)
        Dim bilan As New BilanCausesBanc()
        ' Returns the reference causes together with a header line describing them.
        Dim reference As (Dictionary(Of String, String), String) = LireMatReferenceCauses(dossier)
        referenceCauses = reference.Item1
        lignes.Add(reference.Item2)
        differesProvoques = LireDifferesProvoques(dossier)
        lignes.Add(If(differesProvoques.Count = 0, String.Format("Différés provoqués : aucun ({0} absent ou vide) — un décrochage provoqué est classé d'après sa photo.", NomFichierDifferesProvoques), String.Format("Différés provoqués : {0} photo(s) listée(s) dans {1} (cause « {2} »).", differesProvoques.Count, NomFichierDifferesProvoques, CauseProvoque)))
        ' Must be captured before the profile and decor are switched so that
        ' RestaurerEtatApresBanc can put the form back exactly, even if the loop throws.
        Dim etatSauvegarde As Object() = SauvegarderEtatPourBanc()
        lignes.Add(UtiliserProfilArchivePourBanc(dossier))
        ' Successive profiles are loaded only when an archived profile path was set by the
        ' previous call.
        If Not String.IsNullOrEmpty(_cheminProfilBanc) Then
            Dim ligneProfils As String = ChargerProfilsSuccessifsBanc(_cheminProfilBanc)
            If ligneProfils <> "" Then
                lignes.Add(ligneProfils)
            End If
        End If
        lignes.Add(LigneReferenceLogoBanc())
        ' True when the folder carries its own decor reference; otherwise the current decor is
        ' used and the header warns that readings may differ.
        Dim decorArchive As Boolean = UtiliserDecorArchivePourBanc(dossier)
        lignes.Add(If(decorArchive, "Référence du décor : celle du début du match (Profil\ du dossier).", "Référence du décor : ACTUELLE (pas de Profil\ dans ce dossier, match archivé avant le 21/10 au soir) — elle a pu évoluer depuis le match, les lectures peuvent différer."))
        Dim compteurs As New Dictionary(Of String, Integer)
        ' Counts rows per label, usually the verdict text. For example, three photos with verdict
        ' "OK" and one ignored video photo give "OK : 3" and "ignorée (videau) : 1" in the
        ' summary.
        Dim compter As Action(Of String) = Sub(libelle As String)
                                               If compteurs.ContainsKey(libelle) Then
                                                   compteurs(libelle) += 1
                                               Else
                                                   compteurs(libelle) = 1
                                               End If
                                           End Sub
        ' Move proposals keyed by CleEntreeBanc. They are filled from the position bundle while
        ' deferring, cleared for the replayed moves on a catch-up and printed at the end in
        ' chained mode.
        Dim propositions As New Dictionary(Of String, PropositionSuiviBanc)
        ' The bench flag and the forgotten dice side are set before the Try so that the Finally
        ' block can reset both symmetrically.
        _bancEssaiActif = True
        OublierCoteDuJet("début du banc d'essai")
        Try
            ' Orientation is worked out inside the Try so that a failure here still restores the
            ' form's state.
            lignes.Add(DeterminerOrientationBanc(dossier, photos, entrees))
            lignes.Add("")
            lignes.Add("Heure    | Photo                        | Coup | En match                    | Banc                                     | Verdict")
            lignes.Add(New String("-"c, 140))
            ' Path of the photo used as "before the move" image. It is updated after each
            ' inscribed photo, redirected by a board realignment photo, and cleared at a new game.
            Dim photoAvant As String = ""
            Dim photoAvantRecalage As Boolean = False
            Dim dernierePhotoInscrite As String = ""
            _dernierePhotoAutreMancheBanc = ""
            ' Move numbers that have at least one photo cancelled during the match, whatever the
            ' other photos of that move were.
            Dim coupsAnnules As New HashSet(Of Integer)(photos.Where(Function(ph As PhotoBanc) ph.Annulee).Select(Function(ph As PhotoBanc) ph.NumeroCoup))
            Dim mancheCourante As Integer = 0
            ' Position held by the bench in chained mode; Nothing at the start of each game, and
            ' passed to the replay only in chained mode.
            Dim etatTenu As EtatJeu = Nothing
            ' Deferral state of the bench. It is replaced by a fresh instance at each new game, at
            ' each realignment and after a catch-up, re-anchor or resync.
            Dim contexte As New ContexteDiffere()
            ' .xgid entries of the moves deferred since the bench went into deferral. Step i of a
            ' catch-up is paired with entry i, and the list is cleared whenever the bench leaves
            ' deferral.
            Dim entreesDifferees As New List(Of EntreeXgidBanc)
            Dim mancheEnchainee As Integer = 0
            Dim finDeManche As Boolean = False
            Dim inscriteEnDecrochage As Boolean = False
            ' Correction built from a photo's close alternatives. It may be used only by the very
            ' next photo and is cleared on every iteration.
            Dim correctionEnAttente As ContexteCorrectionAutoBanc = Nothing
            ' Move numbers with at least one photo that was inscribed and not cancelled.
            Dim coupsInscrits As New HashSet(Of Integer)(photos.Where(Function(ph As PhotoBanc) ph.Inscrite AndAlso Not ph.Annulee).Select(Function(ph As PhotoBanc) ph.NumeroCoup))
            ' GroupBy keeps journal order, so g.Last() is the last photo logged for each move
            ' number. Chained mode replays only that photo for an uninscribed "????" move.
            Dim dernierePhotoParCoup As Dictionary(Of Integer, String) = photos.GroupBy(Function(ph As PhotoBanc) ph.NumeroCoup).ToDictionary(Function(g) g.Key, Function(g) g.Last().Fichier)
            Dim numero As Integer = 0
            ' numero is the 1-based position of the photo in the journal, so numero - 1 is its
            ' index in photos.
            For Each photo As PhotoBanc In photos
                numero += 1
                RefreshStatus(String.Format("Banc d'essai : photo {0}/{1} ({2})…", numero, photos.Count, photo.Fichier))
                ' Video-cube photos are only traced and never replayed, so they do not change
                ' photoAvant or the chained state.
                If EstPhotoVideauBanc(photo) Then
                    compter("ignorée (videau)")
                    lignes.AddRange(Await TracerPhotoVideauBancAsync(dossier, photo))
                    Continue For
                End If
                ' A board realignment photo becomes the "before" image of the next move when its
                ' file exists. It is counted as ignored even when the file is missing.
                If photo.Statut.StartsWith("recalage", StringComparison.OrdinalIgnoreCase) Then
                    Dim cheminRecalage As String = Path.Combine(dossier, photo.Fichier)
                    If File.Exists(cheminRecalage) Then
                        photoAvant = cheminRecalage
                        photoAvantRecalage = True
                        lignes.Add(String.Format("{0} | {1,-28} | {2,4} | RECALAGE DU PLATEAU EN MATCH : photo d'avant le coup suivant", HeureCourte(photo.Heure), photo.Fichier, photo.NumeroCoup))
                    End If
                    compter("ignorée (recalage du plateau)")
                    Continue For
                End If
                Dim rejoueeNonInscrite As Boolean = False
                ' In chained mode only photos inscribed in the match are replayed, one per move.
                ' The exception is an uninscribed, uncancelled photo that is the last one logged
                ' for a move with no inscribed photo and whose .xgid notation contains "????".
                If enchaine Then
                    If Not photo.Inscrite OrElse photo.Annulee Then
                        Dim derniere As String = Nothing
                        ' For example, if move 12 is "????" in the .xgid and its photos a and b
                        ' were both refused, only b is replayed. If a had been inscribed, neither
                        ' would be.
                        rejoueeNonInscrite = Not photo.Annulee AndAlso Not coupsInscrits.Contains(photo.NumeroCoup) AndAlso photo.NumeroCoup >= 1 AndAlso photo.NumeroCoup <= entrees.Count AndAlso dernierePhotoParCoup.TryGetValue(photo.NumeroCoup, derniere) AndAlso String.Equals(derniere, photo.Fichier, StringComparison.OrdinalIgnoreCase) AndAlso entrees(photo.NumeroCoup - 1).Notation.Contains("????")
                        If Not rejoueeNonInscrite Then
                            If photo.Annulee Then
                                lignes.Add(String.Format("{0} | {1,-28} | {2,4} | ", HeureCourte(photo.Heure), photo.Fichier, photo.NumeroCoup) & String.Format("PHOTO ANNULÉE EN MATCH (reprise) — moteur en match : « {0} » ({1})", If(photo.Moteur = "", "?", photo.Moteur), photo.Statut))
                                compter("ignorée (mode enchaîné : annulée en match, reprise de photo — à rejouer en mode non enchaîné)")
                                Continue For
                            End If
                            compter("ignorée (mode enchaîné : non inscrite)")
                            Continue For
                        End If
                        compter("rejouée (mode enchaîné : coup « ???? » journalisé non inscrit)")
                    End If
                End If
                Dim cheminPhoto As String = Path.Combine(dossier, photo.Fichier)
                ' NumeroCoup is a 1-based index into entrees; zero, negative or too large values,
                ' and missing files, are skipped without touching the chained state.
                If Not File.Exists(cheminPhoto) OrElse photo.NumeroCoup < 1 OrElse photo.NumeroCoup > entrees.Count Then
                    lignes.Add(String.Format("{0} | {1,-28} | {2,4} | (warp ou coup introuvable)", HeureCourte(photo.Heure), photo.Fichier, photo.NumeroCoup))
                    compter("ignorée (introuvable)")
                    Continue For
                End If
                ' Switches to the profile in force for this photo, if any, and logs the change.
                Dim ligneProfil As String = ChangerProfilBancPourPhoto(photo.Fichier)
                If ligneProfil <> "" Then
                    lignes.Add(ligneProfil)
                End If
                Dim entree As EntreeXgidBanc = entrees(photo.NumeroCoup - 1)
                Dim avantRepris As Boolean = False
                ' Outside chained mode, a move that had a photo cancelled is replayed from the
                ' previous move's "after" position of the same game, not from its own "before".
                ' For example, for move 7 the start becomes entrees(5).Apres, the entry of move 6.
                If Not enchaine AndAlso coupsAnnules.Contains(photo.NumeroCoup) AndAlso photo.NumeroCoup >= 2 AndAlso Not entree.PremierDeManche Then
                    Dim precedente As EntreeXgidBanc = entrees(photo.NumeroCoup - 2)
                    If precedente.Manche = entree.Manche AndAlso Not String.IsNullOrEmpty(precedente.Apres) Then
                        entree = New EntreeXgidBanc With {
                            .Numero = entree.Numero,
                            .Blanc = entree.Blanc,
                            .Manche = entree.Manche,
                            .Notation = entree.Notation,
                            .Avant = precedente.Apres,
                            .Apres = entree.Apres,
                            .PremierDeManche = entree.PremierDeManche}
                        avantRepris = True
                    End If
                End If
                Dim attendu As String = TexteAttenduBanc(entree, mat)
                Dim differeEnMatch As Boolean = Not enchaine AndAlso PhotoMiseEnDiffereEnMatchBanc(photo)
                ' Text of the "En match" column: cancelled, deferred with the expected move, the
                ' expected move when inscribed, or the refusal status.
                Dim enMatch As String = If(photo.Annulee, "inscrit puis annulé", If(differeEnMatch, "différé : " & attendu, If(photo.Inscrite, attendu, "refusé (" & photo.Statut & ")")))
                ' A new game drops the "before" photo so the first move is not compared with a
                ' photo from another game.
                If entree.Manche <> mancheCourante Then
                    photoAvant = ""
                    _dernierePhotoAutreMancheBanc = dernierePhotoInscrite
                End If
                mancheCourante = entree.Manche
                Dim lignePhotoAvant As String = ""
                ' When the previous move's "after" differs from this move's "before" in the same
                ' game, the position was corrected by hand in the match. The "before" photo then
                ' becomes the photo of the tracking loss found before the realignment, or none.
                If Not photoAvantRecalage AndAlso Not avantRepris AndAlso Not entree.PremierDeManche AndAlso photo.NumeroCoup >= 2 AndAlso Not String.IsNullOrEmpty(entree.Avant) AndAlso Not coupsAnnules.Contains(photo.NumeroCoup) Then
                    Dim precedente As EntreeXgidBanc = entrees(photo.NumeroCoup - 2)
                    If precedente.Manche = entree.Manche AndAlso Not String.IsNullOrEmpty(precedente.Apres) AndAlso PositionXgidBanc(precedente.Apres) <> PositionXgidBanc(entree.Avant) AndAlso photoAvant <> "" Then
                        Dim photoDecrochage As String = PhotoDecrochageAvantRecalageBanc(dossier, photos, numero - 1, entrees, entree.Manche)
                        If photoDecrochage <> "" Then
                            photoAvant = photoDecrochage
                            lignePhotoAvant = String.Format("         photo d'avant le coup : {0} (photo du décrochage : position recalée en match avant ce coup, sans photo du recalage journalisée)", Path.GetFileName(photoDecrochage))
                        Else
                            photoAvant = ""
                            lignePhotoAvant = "         photo d'avant le coup : aucune (position recalée en match avant ce coup, sans photo du recalage journalisée)"
                        End If
                    End If
                End If
                Dim recueil As RecueilTraceBanc = Nothing
                ' The listener gathers all Trace/Debug output of this replay only. It is removed
                ' in the Finally block so photos do not mix their traces.
                recueil = New RecueilTraceBanc()
                Trace.Listeners.Add(recueil)
                If enchaine Then
                    ' A new game, or the first move of one, resets all chained state. A period
                    ' still open is closed as ending the game in deferral.
                    If entree.Manche <> mancheEnchainee OrElse entree.PremierDeManche Then
                        If mancheEnchainee <> 0 AndAlso contexte.EnDiffere Then
                            lignes.Add(String.Format("         (manche {0} terminée en différé : {1} coup(s) à retraiter", mancheEnchainee, contexte.CoupsDifferes.Count) & If(finDeManche, ", fin de manche reconnue par le banc", ", fin de manche NON reconnue par le banc") & ")")
                        End If
                        If mancheEnchainee <> 0 Then
                            bilan.FermerPeriode("fin de manche, toujours en différé")
                        End If
                        mancheEnchainee = entree.Manche
                        finDeManche = False
                        etatTenu = Nothing
                        contexte = New ContexteDiffere()
                        entreesDifferees.Clear()
                        correctionEnAttente = Nothing
                        inscriteEnDecrochage = False
                    End If
                End If
                Dim ligneRecalage As String = ""
                If enchaine Then
                    ' The match decision recorded in the status tells whether the match lost
                    ' tracking, re-anchored or caught up on this photo.
                    Dim statutPhoto As String = If(photo.Statut, "").Trim()
                    Dim decrocher As Boolean = statutPhoto.StartsWith(DecisionDiffereDecrocher, StringComparison.OrdinalIgnoreCase)
                    Dim reancrer As Boolean = statutPhoto.StartsWith(DecisionDiffereReancrage, StringComparison.OrdinalIgnoreCase) OrElse statutPhoto.StartsWith(DecisionDiffereRattrapage, StringComparison.OrdinalIgnoreCase)
                    Dim motif As String = ""
                    ' The hand-correction test only applies when the bench already holds a
                    ' position; at the start of a game there is nothing to realign.
                    If etatTenu IsNot Nothing AndAlso Not entree.PremierDeManche AndAlso Not String.IsNullOrEmpty(entree.Avant) Then
                        If photo.NumeroCoup >= 2 Then
                            Dim precedente As EntreeXgidBanc = entrees(photo.NumeroCoup - 2)
                            If precedente.Manche = entree.Manche AndAlso Not String.IsNullOrEmpty(precedente.Apres) AndAlso PositionXgidBanc(precedente.Apres) <> PositionXgidBanc(entree.Avant) Then
                                If Not coupsAnnules.Contains(photo.NumeroCoup) Then
                                    motif = "position corrigée à la main en match avant ce coup (l'« avant le coup » du .xgid ne suit pas l'« après » du coup précédent)"
                                ElseIf Not AvantRepriseAncienArtefactBanc(precedente.Apres, entree.Avant, entree.Blanc) Then
                                    motif = "position corrigée à la main en match avant ce coup repris (photo reprise ; l'« avant le coup » du .xgid ne suit pas l'« après » du coup précédent et n'est pas un coup joué depuis)"
                                End If
                            End If
                        End If
                        ' This catches a match that came back to live play through a board
                        ' realignment rather than through its own catch-up or re-anchor.
                        If motif = "" AndAlso inscriteEnDecrochage AndAlso Not decrocher AndAlso Not reancrer AndAlso photo.Inscrite AndAlso contexte.EnDiffere Then
                            motif = "le match a quitté le différé sans réancrage ni rattrapage (recalage en cours de match)"
                        End If
                    End If
                    ' Realigning restarts the bench chain from the .xgid "before" position and
                    ' drops the deferred moves, any pending correction and any open deferral
                    ' period. An unreadable position leaves the chain as it was and only notes it.
                    If motif <> "" Then
                        Dim etatXgid As EtatJeu = EtatJeuDepuisXgidBanc(entree.Avant)
                        If etatXgid IsNot Nothing Then
                            Dim etaitEnDiffere As Boolean = contexte.EnDiffere
                            If etaitEnDiffere Then
                                bilan.FermerPeriode("recalage comme en match")
                            End If
                            etatTenu = etatXgid
                            contexte = New ContexteDiffere()
                            entreesDifferees.Clear()
                            correctionEnAttente = Nothing
                            ligneRecalage = String.Format("         RECALAGE COMME EN MATCH : {0} — la chaîne du banc repart de la position du .xgid avant ce coup", motif) & If(etaitEnDiffere, " (différé du banc fermé)", "") & "."
                        Else
                            ligneRecalage = String.Format("         RECALAGE COMME EN MATCH : {0} — position du .xgid illisible, chaîne non recalée.", motif)
                        End If
                    End If
                    ' The flag is updated only on photos that count for the chain. It is True when
                    ' this photo lost tracking in the match or is a replayed "????" photo.
                    If photo.Inscrite OrElse rejoueeNonInscrite Then
                        inscriteEnDecrochage = decrocher OrElse rejoueeNonInscrite
                    End If
                End If
                If enchaine Then
                    ' Catch-up is allowed only with one to three deferred moves; with four or more
                    ' the bench has to re-anchor or keep deferring.
                    contexte.RattrapageAutorise = contexte.EnDiffere AndAlso contexte.CoupsDifferes.Count >= 1 AndAlso contexte.CoupsDifferes.Count <= 3
                End If
                ' Taken before the replay, because the replay result can change the deferral
                ' state; the cause analysis needs the state as it was before this photo.
                Dim enDiffereAvant As Boolean = enchaine AndAlso contexte.EnDiffere
                Dim correction As ContexteCorrectionAutoBanc = Nothing
                If enchaine AndAlso correctionEnAttente IsNot Nothing AndAlso correctionEnAttente.Manche = entree.Manche Then
                    ' The pending correction is used only for the next mover, whose internal
                    ' colour is 3 minus the correction's, in the same game, while not deferred and
                    ' not on a first move.
                    If correctionEnAttente.Couleur = 3 - CouleurInterne(If(entree.Blanc, PlayerColor.White, PlayerColor.Black)) AndAlso Not contexte.EnDiffere AndAlso Not entree.PremierDeManche Then
                        correction = correctionEnAttente
                    End If
                End If
                correctionEnAttente = Nothing
                ' Fields as used below: Item1 status, Item2 bench notation, Item3 dice read, Item4
                ' engine message, Item5 control text, Item6 deferral decision ("" when none),
                ' Item7 state result.
                Dim resultat As (String, String, String, String, String, String, ResultatEtatApplicatif)
                Try
                    ' Only the chained mode hands the held position and deferral context to the
                    ' replay; otherwise the replay gets Nothing for both.
                    resultat = Await RejouerPhotoBancAsync(cheminPhoto, entree, photoAvant, If(enchaine, etatTenu, Nothing), If(enchaine, contexte, Nothing), DesSaisisDuStatutBanc(photo.Statut), correction)
                Finally
                    If recueil IsNot Nothing Then
                        Trace.Listeners.Remove(recueil)
                    End If
                End Try
                Dim enregistre As Boolean = StatutsCoupEnregistre.Contains(resultat.Item1)
                ' A recorded move with two played dice teaches which side of the dice is which,
                ' larger die first. For example, played dice 2 and 5 are learnt as (5, 2).
                If enregistre AndAlso resultat.Item7 IsNot Nothing AndAlso resultat.Item7.DesJoues IsNot Nothing AndAlso resultat.Item7.DesJoues.Count >= 2 Then
                    ApprendreCoteDuJet(CouleurInterne(If(entree.Blanc, PlayerColor.White, PlayerColor.Black)), _desLusDerniereCapture, (Math.Max(resultat.Item7.DesJoues(0), resultat.Item7.DesJoues(1)), Math.Min(resultat.Item7.DesJoues(0), resultat.Item7.DesJoues(1))), "banc d'essai")
                End If
                Dim jetBouge As (Integer, Integer) = (0, 0)
                Dim espaceBouge As String = ""
                Dim ligneDeBouge As String = ""
                Dim moteurConnu As Boolean = Not String.IsNullOrEmpty(photo.Moteur)
                ' True when the engine's move in the match matches the expected move; a later
                ' mismatch on the bench then marks a regression.
                Dim memeQuEnMatch As Boolean = moteurConnu AndAlso MemeCoupBanc(attendu, photo.Moteur)
                Dim attenduInconnu As Boolean = attendu.Contains("????")
                Dim etapes As List(Of EtapeRattrapage) = Nothing
                Dim verdict As String
                ' Chained verdicts depend first on the deferral decision; without one the Case
                ' Else tests run in order and the first match wins.
                If enchaine Then
                    Dim resultatEtat As ResultatEtatApplicatif = resultat.Item7
                    Dim finAvant As Boolean = finDeManche
                    Dim juste As Boolean = enregistre AndAlso Not attenduInconnu AndAlso MemeCoupBanc(attendu, resultat.Item2)
                    Dim recaler As Boolean = False
                    Select Case resultat.Item6
                        Case DecisionDiffereDecrocher
                            verdict = If(contexte.EnDiffere, "DIFFÉRÉ (suite)", "DIFFÉRÉ (décrochage)") & If(attenduInconnu, "", " — inscrit en match")
                        Case DecisionDiffereFinManche
                            verdict = "FIN DE MANCHE (différé)"
                        Case DecisionDiffereResynchro
                            verdict = "RETOUR AU LIVE" & If(attenduInconnu, " — coup « ???? » en match", If(juste, " — OK", " — DIFFÉRENT"))
                        Case DecisionDiffereRattrapage, DecisionDiffereReancrage
                            verdict = If(resultat.Item6 = DecisionDiffereRattrapage, "RATTRAPAGE", "RÉANCRAGE") & If(attenduInconnu, " — coup « ???? » en match", If(juste, " — OK", " — DIFFÉRENT"))
                            ' Catch-up and re-anchor steps are kept to list the moves found, after
                            ' the row.
                            etapes = resultatEtat?.EtapesRattrapage
                        Case Else
                            If Not enregistre Then
                                verdict = "REFUS (le banc ne sait pas le différer)"
                            ElseIf attenduInconnu Then
                                verdict = "LIVE (« ???? » en match)"
                            ElseIf juste Then
                                verdict = "OK"
                            ElseIf JetCorrigeApresCoupBanc(attendu, resultat.Item2, photo.Moteur) Then
                                verdict = VerdictJetCorrigeBanc
                            ElseIf JetAttenduAConfirmerBanc(attendu, resultat.Item2, resultatEtat) Then
                                verdict = VerdictJetAConfirmerBanc
                            ElseIf CoupCorrigeEnMatchBanc(attendu, resultat.Item2, photo.Moteur, entree) Then
                                verdict = VerdictCoupCorrigeEnMatchBanc
                                recaler = True
                            ElseIf memeQuEnMatch AndAlso Not String.IsNullOrEmpty(entree.Apres) Then
                                verdict = VerdictRegressionRecaleeBanc
                                recaler = True
                            Else
                                verdict = "DIFFÉRENT"
                            End If
                    End Select
                    ' Taken before the deferral flag is set, so the consecutive counters only grow
                    ' when the bench was already deferring before this photo.
                    Dim enDiffere As Boolean = contexte.EnDiffere
                    Dim couleur As Integer = CouleurInterne(If(entree.Blanc, PlayerColor.White, PlayerColor.Black))
                    Select Case resultat.Item6
                        Case DecisionDiffereDecrocher, DecisionDiffereFinManche
                            If resultatEtat IsNot Nothing Then
                                ' Only dice from 1 to 6 are kept; fewer than two valid dice store
                                ' 0-0. For example, played dice (3, 0, 5) store 3 and 5.
                                Dim desValides As List(Of Integer) = If(resultatEtat.DesJoues, New List(Of Integer)()).Where(Function(d As Integer) d >= 1 AndAlso d <= 6).ToList()
                                contexte.EnDiffere = True
                                contexte.CoupsDifferes.Add(New CoupDifferePourRattrapage With {
                                    .Couleur = couleur,
                                    .De1 = If(desValides.Count >= 2, desValides(0), 0),
                                    .De2 = If(desValides.Count >= 2, desValides(1), 0)})
                                entreesDifferees.Add(entree)
                                ' The entry is appended before proposing, so the proposals cover
                                ' every deferred move so far.
                                ProposerCoupsBanc(resultatEtat.FaisceauSuivant, entreesDifferees, True, propositions)
                                contexte.Ancre = resultatEtat.AncreCandidate
                                contexte.MaisonClair = resultatEtat.MaisonClair
                                contexte.MaisonFoncee = resultatEtat.MaisonFoncee
                                contexte.PrecedenteClair = resultatEtat.DetecteClair
                                contexte.PrecedenteFonce = resultatEtat.DetecteFonce
                                ' Both counters go back to 0 on the photo that starts the deferral
                                ' and whenever the tracking is not conforming or acceptable.
                                contexte.ConformesConsecutifs = If(enDiffere AndAlso resultatEtat.SuiviConforme, contexte.ConformesConsecutifs + 1, 0)
                                contexte.AcceptablesConsecutifs = If(enDiffere AndAlso resultatEtat.SuiviAcceptable, contexte.AcceptablesConsecutifs + 1, 0)
                                etatTenu = resultatEtat.EtatFinal
                                If resultat.Item6 = DecisionDiffereFinManche Then
                                    finDeManche = True
                                End If
                            End If
                        ' Leaving deferral rebuilds a fresh context and keeps the bench's final
                        ' position. The game counts as over when either side's borne-off count
                        ' reaches PasAngleModeleVideau.
                        Case DecisionDiffereRattrapage, DecisionDiffereReancrage, DecisionDiffereResynchro
                            etatTenu = resultatEtat?.EtatFinal
                            contexte = New ContexteDiffere()
                            If resultatEtat IsNot Nothing AndAlso resultatEtat.EtatFinal IsNot Nothing AndAlso (resultatEtat.EtatFinal.SortiesClair >= PasAngleModeleVideau OrElse resultatEtat.EtatFinal.SortiesFoncee >= PasAngleModeleVideau) Then
                                finDeManche = True
                            End If
                        Case Else
                            ' A recorded live move moves the chain forward; a refusal leaves the
                            ' held position unchanged.
                            If enregistre AndAlso resultatEtat IsNot Nothing Then
                                etatTenu = resultatEtat.EtatFinal
                                If resultatEtat.EtatFinal IsNot Nothing Then
                                    If resultatEtat.EtatFinal.SortiesClair >= PasAngleModeleVideau OrElse resultatEtat.EtatFinal.SortiesFoncee >= PasAngleModeleVideau Then
                                        finDeManche = True
                                    End If
                                End If
                            End If
                            If recaler Then
                                Dim etatXgid As EtatJeu = EtatJeuDepuisXgidBanc(entree.Apres)
                                If etatXgid IsNot Nothing Then
                                    etatTenu = etatXgid
                                Else
                                    verdict &= " (position du .xgid illisible : chaîne non recalée)"
                                End If
                            End If
                    End Select
                    ' A correction is only prepared for a recorded live move with close
                    ' alternatives before the game ends; it is consumed by the next photo, if that
                    ' photo qualifies.
                    If resultat.Item6 = "" Then
                        If enregistre AndAlso resultatEtat IsNot Nothing AndAlso resultatEtat.AlternativesProches IsNot Nothing AndAlso resultatEtat.AlternativesProches.Count > 0 AndAlso resultatEtat.EtatJeuInscrit IsNot Nothing AndAlso resultatEtat.EtatFinal IsNot Nothing AndAlso Not finDeManche Then
                            correctionEnAttente = New ContexteCorrectionAutoBanc With {
                                .Alternatives = resultatEtat.AlternativesProches,
                                .EtatInscrit = resultatEtat.EtatJeuInscrit,
                                .EtatTenu = resultatEtat.EtatFinal,
                                .EssaiSeulement = recaler,
                                .ApresRegression = (verdict = VerdictRegressionRecaleeBanc),
                                .Couleur = couleur,
                                .Manche = entree.Manche,
                                .Attendu = attendu,
                                .TexteBanc = resultat.Item2}
                        End If
                    End If
                    ' A photo after the game already ended gets a prefix; the photo that ends it
                    ' gets a suffix.
                    If finAvant Then
                        verdict = "APRÈS LA FIN DE MANCHE — " & verdict
                    ElseIf finDeManche Then
                        verdict &= " — FIN DE MANCHE"
                    End If
                ElseIf photo.Annulee Then
                    If Not enregistre Then
                        verdict = "inscrit puis annulé en match — banc : refusé"
                    ElseIf MemeCoupBanc(attendu, resultat.Item2) Then
                        verdict = "inscrit puis annulé en match — banc : JUSTE"
                    ElseIf JetAttenduAConfirmerBanc(attendu, resultat.Item2, resultat.Item7) Then
                        verdict = "inscrit puis annulé en match — banc : jet à confirmer (vrai jet proposé)"
                    ElseIf CoupIllegalSignaleBanc(attendu, resultat.Item7) Then
                        verdict = VerdictCoupIllegalSignaleBanc
                    ElseIf CoupMalJoueAnnuleBanc(photo, attendu, resultat.Item2, annulationsAcceptees) Then
                        verdict = VerdictCoupMalJoueAnnuleBanc
                    ElseIf moteurConnu AndAlso MemeCoupBanc(photo.Moteur, resultat.Item2) AndAlso DeBougeApresCoupBanc(photo, resultat.Item2, desBouges, espaceBouge).Item1 > 0 Then
                        jetBouge = JetDeNotationBanc(resultat.Item2)
                        verdict = VerdictDeBougeApresCoupBanc
                        ligneDeBouge = String.Format("         dé bougé après le coup : photo lue {0}-{1} (lecture du coup inscrit), ", jetBouge.Item1, jetBouge.Item2) & String.Format("Espace {0} ensuite, coup rejoué « {1} » — vérifiez sur la vignette que la photo montrait ", espaceBouge, attendu) & String.Format("bien {0}-{1}", jetBouge.Item1, jetBouge.Item2)
                    ElseIf moteurConnu AndAlso MemeCoupBanc(photo.Moteur, resultat.Item2) Then
                        verdict = "inscrit puis annulé en match — banc : FAUX (même erreur qu'en match)"
                    Else
                        verdict = "inscrit puis annulé en match — banc : FAUX"
                    End If
                ElseIf differeEnMatch Then
                    If Not enregistre Then
                        verdict = VerdictDiffereCommeEnMatchBanc
                    ElseIf MemeCoupBanc(attendu, resultat.Item2) Then
                        verdict = "OK (différé en match, juste au banc)"
                    ElseIf JetAttenduAConfirmerBanc(attendu, resultat.Item2, resultat.Item7) Then
                        verdict = VerdictJetAConfirmerBanc
                    Else
                        verdict = "DIFFÉRENT (différé en match)"
                    End If
                ElseIf photo.Inscrite AndAlso enregistre Then
                    If MemeCoupBanc(attendu, resultat.Item2) Then
                        ' When the engine's move differed from the expected move in the match, a
                        ' correct bench reading is reported as a repair.
                        verdict = If(moteurConnu AndAlso Not memeQuEnMatch, "OK (erreur du match réparée)", "OK")
                    ElseIf JetCorrigeApresCoupBanc(attendu, resultat.Item2, photo.Moteur) Then
                        verdict = VerdictJetCorrigeBanc
                    ElseIf JetAttenduAConfirmerBanc(attendu, resultat.Item2, resultat.Item7) Then
                        verdict = VerdictJetAConfirmerBanc
                    ElseIf moteurConnu AndAlso MemeCoupBanc(photo.Moteur, resultat.Item2) Then
                        verdict = "MÊME ERREUR QU'EN MATCH"
                    Else
                        verdict = If(memeQuEnMatch, "DIFFÉRENT (RÉGRESSION)", "DIFFÉRENT")
                    End If
                ElseIf photo.Inscrite Then
                    ' Remaining cases: inscribed in the match but refused by the bench, or refused
                    ' in the match and then either recorded or refused by the bench.
                    verdict = If(memeQuEnMatch, "REFUS NOUVEAU (RÉGRESSION)", "REFUS NOUVEAU")
                ElseIf enregistre Then
                    verdict = "ENREGISTRÉ (refusé en match)"
                Else
                    verdict = "OK (refus comme en match)"
                End If
                Dim unRelu As Boolean = False
                ' Looks for an expected 1 that was read as a 2 while the trace shows the rule
                ' replacing a 1 by a 2. Any failure while parsing is ignored so it cannot stop the
                ' run.
                If recueil IsNot Nothing AndAlso Not attenduInconnu Then
                    Try
                        Dim jetAttendu As (Integer, Integer) = JetDeNotationBanc(attendu)
                        If jetAttendu.Item1 > 0 Then
                            Dim desLus As (List(Of Integer), Integer) = LireDesLusBanc(resultat.Item3)
                            Dim ecarts As List(Of (Integer, Integer)) = EcartsDesBanc(jetAttendu, desLus.Item1, desLus.Item2)
                            unRelu = ecarts IsNot Nothing AndAlso ecarts.Any(Function(x As (Integer, Integer)) x.Item1 = 1 AndAlso x.Item2 = 2) AndAlso NombreDeuxRelusRetenusBanc(recueil.Lignes()) > 0
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If unRelu AndAlso verdict.Contains("RÉGRESSION") Then
                    verdict &= " — « 1 » du .mat relu « 2 » : voir la photo"
                End If
                compter(verdict)
                ' Text of the "Banc" column. For example, a chained catch-up with notation N and
                ' dice read 5-2 shows "[rattrapage] N [lus 5-2]", while a deferral shows "????
                ' (différé) [lus …]".
                Dim texteBanc As String = If(enchaine AndAlso (resultat.Item6 = DecisionDiffereDecrocher OrElse resultat.Item6 = DecisionDiffereFinManche), "???? (différé)", If(enchaine AndAlso resultat.Item6 = DecisionDiffereRattrapage, "[rattrapage] ", "") & If(enchaine AndAlso resultat.Item6 = DecisionDiffereReancrage, "[réancrage] ", "") & If(enregistre, resultat.Item2, "refus " & resultat.Item1)) & String.Format(" [lus {0}]", resultat.Item3)
                ' The match and bench columns are cut to 27 and 40 characters to keep the table
                ' aligned.
                lignes.Add(String.Format("{0} | {1,-28} | {2,4} | {3,-27} | ", HeureCourte(photo.Heure), photo.Fichier, photo.NumeroCoup, Tronquer(enMatch, 27)) & String.Format("{0,-40} | {1}", Tronquer(texteBanc, 40), verdict))
                If ligneRecalage <> "" Then
                    lignes.Add(ligneRecalage)
                End If
                If lignePhotoAvant <> "" Then
                    lignes.Add(lignePhotoAvant)
                End If
                If _lignePhotoDepartBanc <> "" Then
                    lignes.Add(_lignePhotoDepartBanc)
                End If
                If correction IsNot Nothing Then
                    ' The correction lines may also add counts through compter.
                    lignes.AddRange(LignesCorrectionAutoBanc(correction, resultat.Item7, compter))
                End If
                Dim desSaisis As (Integer, Integer) = DesSaisisDuStatutBanc(photo.Statut)
                ' A first die above 0 means the dice were typed in during the match and the replay
                ' used them instead of those read.
                If desSaisis.Item1 > 0 Then
                    lignes.Add(String.Format("         dés saisis au clavier en match : {0}-{1} (rejoués à la place des dés lus {2})", desSaisis.Item1, desSaisis.Item2, resultat.Item3))
                End If
                ' The cause analysis runs for every uncancelled photo in chained mode and only for
                ' inscribed photos otherwise; cancelled photos outside chained mode go to the dice
                ' count instead.
                If Not photo.Annulee Then
                    If enchaine OrElse photo.Inscrite Then
                        lignes.AddRange(AnalyserCauseBanc(photo, entree, resultat.Item7, resultat.Item6, resultat.Item3, referenceCauses, differesProvoques, enchaine, enDiffereAvant, bilan))
                    End If
                End If
                If photo.Annulee AndAlso Not enchaine Then
                    lignes.AddRange(CompterDesPhotoAnnuleeBanc(entree, resultat.Item3, referenceCauses, bilan, jetBouge))
                End If
                If ligneDeBouge <> "" Then
                    lignes.Add(ligneDeBouge)
                End If
                If unRelu Then
                    lignes.Add("         dés : un « 1 » du .mat est lu « 2 », et un dé retenu vient de la loi « Un relu comme deux » (trace : « lecture 1 REMPLACÉE par 2 ») — regardez la photo : si ce dé montre un 2, c'est le .mat qui est faux (jet lu « 1 » en match) ; s'il montre un 1, la loi a pris un vrai 1 pour un 2 ; si c'est l'AUTRE dé qui montre le 1, l'erreur est ailleurs (voir sa lecture dans la trace).")
                End If
                ' Any verdict not exactly equal to one of these counts as a discrepancy, including
                ' "OK" variants such as "OK (erreur du match réparée)" and verdicts with added
                ' suffixes.
                Dim ecart As Boolean = verdict <> "OK" AndAlso verdict <> "OK (refus comme en match)" AndAlso verdict <> "inscrit puis annulé en match — banc : refusé" AndAlso verdict <> VerdictDiffereCommeEnMatchBanc AndAlso verdict <> VerdictCoupIllegalSignaleBanc AndAlso verdict <> VerdictCoupMalJoueAnnuleBanc AndAlso verdict <> VerdictDeBougeApresCoupBanc
                If enchaine Then
                    If etapes IsNot Nothing Then
                        ' Stops at Count - 2, so the last step is not listed. Step i is paired
                        ' with deferred entry i, and "?" is shown when there are fewer entries.
                        For iEtape As Integer = 0 To etapes.Count - 2
                            Dim enMatchEtape As String = If(iEtape < entreesDifferees.Count, TexteAttenduBanc(entreesDifferees(iEtape), mat), "?")
                            lignes.Add(String.Format("         retrouvé : {0} ", If(etapes(iEtape).Couleur = CouleurInterne(PlayerColor.White), "Blanc", "Noir")) & String.Format("« {0} » (en match : « {1} »)", NotationEtapeBanc(etapes(iEtape)), enMatchEtape))
                        Next
                    End If
                    ' A catch-up settles the deferred moves, so their proposals are dropped; a
                    ' re-anchor adds proposals from the new bundle, with False instead of True as
                    ' for deferral.
                    If resultat.Item6 = DecisionDiffereRattrapage Then
                        For Each cle As EntreeXgidBanc In entreesDifferees
                            propositions.Remove(CleEntreeBanc(cle))
                        Next
                    ElseIf resultat.Item6 = DecisionDiffereReancrage AndAlso resultat.Item7 IsNot Nothing Then
                        ProposerCoupsBanc(resultat.Item7.FaisceauSuivant, entreesDifferees, False, propositions)
                    End If
                    If resultat.Item6 = DecisionDiffereRattrapage OrElse resultat.Item6 = DecisionDiffereReancrage OrElse resultat.Item6 = DecisionDiffereResynchro Then
                        entreesDifferees.Clear()
                    End If
                    If _lignesDernierTourBanc IsNot Nothing Then
                        For Each ligneTour As String In _lignesDernierTourBanc
                            Dim ligneContexte As String = ligneTour.Trim()
                            ' BARRE lines are kept only when they report a disagreement or are not
                            ' the reading with zero checkers of both colours.
                            If ligneContexte.StartsWith("DIFFÉRÉ", StringComparison.Ordinal) OrElse ligneContexte.StartsWith("RATTRAPAGE", StringComparison.Ordinal) OrElse ligneContexte.StartsWith("RÉANCRAGE", StringComparison.Ordinal) OrElse ligneContexte.StartsWith("ANCRE", StringComparison.Ordinal) OrElse ligneContexte.StartsWith("FIN DE MANCHE", StringComparison.Ordinal) OrElse ligneContexte.StartsWith("SUIVI", StringComparison.Ordinal) OrElse (ligneContexte.StartsWith("BARRE", StringComparison.Ordinal) AndAlso (ligneContexte.Contains("DÉSACCORD") OrElse Not ligneContexte.StartsWith("BARRE (lecture, trace seule) : claires 0, foncées 0 ;", StringComparison.Ordinal))) Then
                                lignes.Add("         " & ligneContexte)
                            End If
                        Next
                    End If
                End If
                ' Discrepancies get a detail line with move, colour, game, expected move, bench
                ' result and, when known, the engine's move in the match.
                If ecart Then
                    lignes.Add(String.Format("         coup {0}) {1}, manche {2} ; attendu « {3} » ; ", entree.Numero, If(entree.Blanc, "Blanc", "Noir"), entree.Manche, attendu) & String.Format("banc « {0} »", If(enregistre, resultat.Item2, resultat.Item1)) & If(moteurConnu, String.Format(" ; moteur en match « {0} »", photo.Moteur), ""))
                    If avantRepris Then
                        lignes.Add("         position de départ : « après le coup » du coup précédent (coup repris, voir AVANT DU COUP REPRIS)")
                    End If
                    If Not String.IsNullOrEmpty(resultat.Item4) Then
                        lignes.Add("         message du moteur : " & resultat.Item4)
                    End If
                    If Not String.IsNullOrEmpty(resultat.Item5) Then
                        lignes.Add("         contrôle : " & resultat.Item5)
                    End If
                End If
                Dim lignesTrace As List(Of String) = If(recueil Is Nothing, New List(Of String)(), recueil.Lignes())
                ' Trace files are written for discrepancies, for the 1-read-as-2 case, or for
                ' every photo when all traces were requested, and only if there is something to
                ' write. They are written as UTF-8 with a BOM, and write errors are ignored.
                If ecart OrElse toutesLesTraces OrElse unRelu Then
                    If (_lignesDernierTourBanc IsNot Nothing AndAlso _lignesDernierTourBanc.Count > 0) OrElse lignesTrace.Count > 0 Then
                        Try
                            Dim dossierTraces As String = Path.Combine(dossier, "Banc_traces")
                            Directory.CreateDirectory(dossierTraces)
                            Dim cheminTrace As String = Path.Combine(dossierTraces, Path.GetFileNameWithoutExtension(photo.Fichier) & ".txt")
                            Dim contenu As New List(Of String) From {
                                String.Format("{0} — {1} — attendu « {2} » — banc « {3} » [lus {4}]", photo.Fichier, verdict, attendu, If(enregistre, resultat.Item2, resultat.Item1), resultat.Item3),
                                ""}
                            If _lignesDernierTourBanc IsNot Nothing Then
                                contenu.AddRange(_lignesDernierTourBanc)
                            End If
                            If lignesTrace.Count > 0 Then
                                contenu.Add("")
                                contenu.Add("=== Trace Debug complète de la photo (lecture des dés, détection des dames, photo d'avant le coup, moteur) ===")
                                contenu.AddRange(lignesTrace)
                            End If
                            File.WriteAllLines(cheminTrace, contenu, New UTF8Encoding(True))
                            ' The report points to the trace only for discrepancies and the
                            ' 1-read-as-2 case, even when all traces are written.
                            If ecart OrElse unRelu Then
                                lignes.Add("         trace : Banc_traces\" & Path.GetFileName(cheminTrace))
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                ' Only an inscribed, or a replayed "????", uncancelled photo becomes the next
                ' move's "before" image; this also ends any realignment image.
                If photo.Inscrite OrElse rejoueeNonInscrite Then
                    If Not photo.Annulee Then
                        photoAvant = cheminPhoto
                        photoAvantRecalage = False
                        dernierePhotoInscrite = cheminPhoto
                    End If
                End If
            Next
            ' Closes any deferral period still open after the last photo.
            bilan.FermerPeriode("fin des photos, toujours en différé")
        Finally
            _bancEssaiActif = False
            OublierCoteDuJet("fin du banc d'essai")
            _guidageSuspenduBanc = False
            RestaurerDecorApresBanc()
            RestaurerProfilApresBanc()
            _referenceLogoDernierMessage = ""
            ' Restored last so that the saved state wins over anything the decor and profile
            ' restores changed.
            RestaurerEtatApresBanc(etatSauvegarde)
        End Try
        lignes.Add("")
        lignes.Add("Résumé :")
        ' The summary lists each counted label once, sorted by label.
        For Each compte As KeyValuePair(Of String, Integer) In compteurs.OrderBy(Function(k As KeyValuePair(Of String, Integer)) k.Key)
            lignes.Add(String.Format("  {0} : {1}", compte.Key, compte.Value))
        Next
        lignes.AddRange(bilan.LignesBilan(enchaine))
        If enchaine Then
            lignes.AddRange(LignesPropositionsBanc(propositions, If(referenceCauses, mat)))
        End If
        ' The report name carries the finish time, so each run writes a new file; its path is
        ' returned to the caller.
        Dim cheminRapport As String = Path.Combine(dossier, String.Format("Rapport_banc_{0:yyyyMMdd_HHmmss}.txt", DateTime.Now))
        File.WriteAllLines(cheminRapport, lignes, New UTF8Encoding(True))
        RefreshStatus("Banc d'essai terminé : " & Path.GetFileName(cheminRapport))
        Return cheminRapport
    End Function

#End Region

End Class
