Imports System.Text.RegularExpressions
Imports Femto.BackgammonTypes
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ' --- Notation différée ------------------------------------------------

    ' Couleur de l'appui pour lequel la photo n'a pas pu être prise.
    Private _appuiPhotoImpossible As PlayerColor

    ' Photo du plateau avant le dernier coup inscrit, avec son nom, son
    ' origine et l'indication d'une position sûre.
    ' Photo d'avant coup précédente, échangeable avec la précédente.
    Private _photoAvantCoupPrecedente As Mat
    Private _photoAvantCoupPrecedenteNom As String
    Private _photoAvantCoupPrecedenteOrigine As String
    Private _photoAvantCoupPrecedentePositionSure As Boolean

    ' Feuille de recalage de la position de départ.

    ' Mémoire du coup d'ouverture corrigeable.
    Private _ouvNotation As InstantaneNotation
    Private _ouvEtat As Dictionary(Of Integer, (Integer, Integer))
    Private _ouvBarre As (Integer, Integer)
    Private _ouvSorties As (Integer, Integer)
    Private _ouvEcarts As Integer(,)
    Private _ouvertureCorrigeable As Boolean
    Private _ouvCouleurInscrite As Integer

    ' Dernier coup conforme : plateau après le coup et dés inscrits.
    Private _etatApresCoupConforme As Dictionary(Of Integer, (Integer, Integer))
    Private _desCoupConforme As (Integer, Integer)

    ' Private _barrePrecedente As (Integer, Integer)
    ' Private _sortiesPrecedentes As (Integer, Integer)
    ' Private _barrePrecedenteSauvegarde As (Integer, Integer)
    ' Private _sortiesPrecedentesSauvegarde As (Integer, Integer)
    Private _matchTermine As Boolean

    ''' <summary>Place la feuille à côté du plateau (à gauche, sinon à
    ''' droite, sinon au bord gauche de l'écran).</summary>
    Private Sub PlacerFeuilleRecalage(feuille As Form)
        Try
            Dim zone = Screen.FromControl(Me).WorkingArea
            Dim surPlateau = boardPanel.RectangleToScreen(boardPanel.ClientRectangle)
            Dim largeur = feuille.Width
            Dim hauteur = Math.Min(feuille.Height, zone.Height)
            Dim gauche As Integer
            If surPlateau.Left - largeur - 6 >= zone.Left Then
                gauche = surPlateau.Left - largeur - 6
            ElseIf surPlateau.Right + 6 + largeur <= zone.Right Then
                gauche = surPlateau.Right + 6
            Else
                gauche = zone.Left
            End If
            Dim haut = Math.Max(zone.Top, Math.Min(surPlateau.Top, zone.Bottom - hauteur))
            feuille.Location = New System.Drawing.Point(gauche, haut)
        Catch ex As Exception
            ' Placement purement esthétique : un échec est sans conséquence.
        End Try
    End Sub

    ''' <summary>Ferme et libère la feuille de recalage de la position de départ.</summary>
    Private Sub FermerFeuilleRecalage()
        If _feuilleRecalage Is Nothing Then Exit Sub
        Try
            If Not _feuilleRecalage.IsDisposed Then _feuilleRecalage.FermerDefinitivement()
        Catch ex As Exception
            ' La feuille peut déjà avoir été fermée.
        End Try
        _feuilleRecalage = Nothing
    End Sub

    ''' <summary>Affiche une alerte de jeu et la reprend dans la feuille de
    ''' recalage si elle est active.</summary>
    Private Sub AlerteRecalage(texte As String, duree As Integer,
                               Optional avecBip As Boolean = False)
        AfficherAlerteJeu(texte, duree, avecBip)
        If FeuilleRecalageActive() Then _feuilleRecalage.AfficherAvis(texte)
    End Sub

    ''' <summary>Met à jour la feuille de recalage pendant un recalage de la
    ''' position de départ.</summary>
    Private Sub ActualiserFeuilleRecalage(comptes As String)
        If RecalagePlateauEnCours AndAlso FeuilleRecalageActive() Then
            Try
                _feuilleRecalage.AfficherComptes(comptes)
                _feuilleRecalage.Actualiser(EtatDuPlateauRecalage())
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Traduction d'une chaîne de la feuille, avec arguments.</summary>
    Private Function TexteFenetre(cle As String, defaut As String, ParamArray args As String()) As String
        Return Traduction.Tr(cle, defaut, args)
    End Function

    ''' <summary>
    ''' Échange la photo d'avant coup et la précédente, chacune avec son nom,
    ''' son origine et sa position sûre.
    ''' </summary>
    Private Sub EchangerPhotoAvantCoupEtPrecedente()
        Dim autre = _photoAvantCoup
        Dim autreNom = _photoAvantCoupNom
        Dim autreOrigine = _photoAvantCoupOrigine
        Dim autreSure = _photoAvantCoupPositionSure
        _photoAvantCoup = _photoAvantCoupPrecedente
        _photoAvantCoupNom = _photoAvantCoupPrecedenteNom
        _photoAvantCoupOrigine = _photoAvantCoupPrecedenteOrigine
        _photoAvantCoupPositionSure = _photoAvantCoupPrecedentePositionSure
        _photoAvantCoupPrecedente = autre
        _photoAvantCoupPrecedenteNom = autreNom
        _photoAvantCoupPrecedenteOrigine = autreOrigine
        _photoAvantCoupPrecedentePositionSure = autreSure
    End Sub

    ''' <summary>
    ''' Signale (journal et statut) qu'une reprise de photo a été ignorée
    ''' parce que le match est terminé ; renvoie True dans ce cas.
    ''' </summary>
    Private Function RepriseIgnoreeMatchTermine() As Boolean
        If Not _matchTermine Then Return False
        JournaliserEvenement(
            "« Reprendre photo » IGNORÉ : le match est terminé, " &
            "rien n'est analysé ni écrit.")
        RefreshStatus(Traduction.Tr("frmMatch.etat.MatchTermineRepriseIgnoree", "Match terminé : « Reprendre photo » ignoré."))
        Return True
    End Function

    ''' <summary>
    ''' Indique si un appui sur la Barre Espace peut reprendre la photo et en
    ''' donne la raison.
    ''' </summary>
    Private Function EspaceRepriseAutorisee(ByRef raison As String) As Boolean
        If RecalagePlateauEnCours Then
            raison = "nouvelle photo du recalage du plateau"
            Return True
        End If

        If _coupRefusePourCouleur <> 0 Then
            raison = "coup refusé"
            Return True
        End If

        If _appuiPhotoImpossible <> PlayerColor.Aucun Then
            raison = "photo impossible au dernier appui"
            Return True
        End If

        If _dernierEtaitPremierCoup Then
            raison = "coup d'ouverture"
            Return True
        End If

        If _dernierJoueurTraite = PlayerColor.Aucun Then
            raison = "aucun coup inscrit"
            Return True
        End If

        raison = "coup inscrit : reprise seulement si les dés ont bougé"
        Return True
    End Function

    ''' <summary>
    ''' Indique si le dernier coup conforme ne se joue pas avec les dés lus à
    ''' la dernière capture, alors que ces dés diffèrent des dés inscrits ;
    ''' dans ce cas <paramref name="desNouveaux"/> reçoit les nouveaux dés.
    ''' </summary>
    Private Function CoupConformeInjouableAvecNouveauxDes(etatApres As Dictionary(Of Integer, (Integer, Integer)),
                                                          barreApres As (Integer, Integer),
                                                          sortiesApres As (Integer, Integer),
                                                          ByRef desNouveaux As String) As Boolean
        desNouveaux = ""
        If _etatApresCoupConforme Is Nothing OrElse etatApres Is Nothing OrElse
           Not ReferenceEquals(etatApres, _etatApresCoupConforme) Then Return False
        If _desCoupConforme.Item1 < 1 OrElse _desCoupConforme.Item2 < 1 Then Return False
        If _etatPrecedentSauvegarde Is Nothing Then Return False
        Dim caps = If(_desLusDerniereCapture, New List(Of (Integer, Double, Double))).Select(Function(d) d.Item1).Where(Function(v) v >= 1 AndAlso v <= 6).ToList
        If caps.Count <> 2 Then Return False
        Dim fort = Math.Max(caps(0), caps(1))
        Dim faible = Math.Min(caps(0), caps(1))
        If fort = _desCoupConforme.Item1 AndAlso faible = _desCoupConforme.Item2 Then
            Return False
        End If

        Dim couleur = CouleurInterne(_dernierJoueurTraite)
        If couleur <> 1 AndAlso couleur <> 2 Then Return False
        Try
            Dim cleApres As String
            Dim avant = EtatJeuDepuisReference(_etatPrecedentSauvegarde, _barrePrecedenteSauvegarde, _sortiesPrecedentesSauvegarde)
            Dim apres = EtatJeuDepuisReference(etatApres, barreApres, sortiesApres)
            Dim jeux = JeuxLegaux(avant, couleur, fort, faible)
            cleApres = apres.Cle
            ' Déjà conforme avec les nouveaux dés : rien à reprendre.
            If If(jeux Is Nothing OrElse jeux.Count = 0,
                    avant.Cle = cleApres,
                    jeux.Any(Function(j) j.Etat IsNot Nothing AndAlso j.Etat.Cle() = cleApres)) Then
                Return False
            End If
            ' Le nouveau jeu ne colle pas : une lecture suspecte du coup
            ' inscrit l'explique peut-être.
            Dim laLecture = LectureInscriteSuspecte(fort, faible, apres, jeux, couleur)
            If Not String.IsNullOrEmpty(laLecture) Then
                JournaliserEvenement("Touche Espace : dés " & _desCoupConforme.Item1 & "-" &
                    _desCoupConforme.Item2 & " -> " & fort & "-" & faible &
                    ", " & laLecture & " : le coup est repris.")
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        desNouveaux = fort & "-" & faible
        Return True
    End Function

    ''' <summary>
    ''' Explique une lecture suspecte du coup inscrit : un « 1 » sans doute
    ''' mal lu, ou un jeu qui ne diffère du plateau inscrit que d'une dame sur
    ''' une pile haute (5 dames ou plus). Vide ("") sinon.
    ''' </summary>
    Private Function LectureInscriteSuspecte(fort As Integer, faible As Integer, apres As EtatJeu,
                                             jeux As List(Of JeuCandidat), couleur As Integer) As String
        Dim central = _desCoupConforme.Item1
        If _desCoupConforme.Item2 = 1 AndAlso central <> 1 AndAlso
           (fort = central AndAlso faible <> 1 OrElse
            faible = central AndAlso fort <> 1) Then
            Return "le « 1 » inscrit était sans doute un dé mal lu (" & central &
                "-1 relu " & fort & "-" & faible & ")"
        End If
        If jeux IsNot Nothing AndAlso apres IsNot Nothing Then
            For Each jeu In jeux
                If jeu.Etat IsNot Nothing AndAlso EcartSeulementPileHaute(jeu.Etat, apres, couleur) Then
                    Return "un jeu de " & fort & "-" & faible &
                        " ne diffère du plateau inscrit que d'une dame sur une pile de 5 dames ou plus"
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>Vrai si <paramref name="b"/> ne diffère de <paramref name="a"/>
    ''' que d'une seule dame de la couleur indiquée (<paramref name="couleur"/>),
    ''' sur une pile de 5 dames ou plus, la barre de cette couleur et la
    ''' position de l'adversaire étant identiques.</summary>
    Private Function EcartSeulementPileHaute(a As EtatJeu, b As EtatJeu, couleur As Integer) As Boolean
        If Not MemePositionCouleur(a, b, 3 - couleur) Then Return False
        If a.Barre(couleur) <> b.Barre(couleur) Then Return False
        Dim total = 0
        For p = 1 To 24
            Dim da = a.Dames(couleur)(p)
            Dim db = b.Dames(couleur)(p)
            If da <> db Then
                If Math.Max(da, db) < 5 Then Return False
                total += Math.Abs(da - db)
            End If
        Next
        Return total = 1
    End Function

    Private Sub MemoriserOuvertureCorrigeable()
        _ouvCouleurInscrite = If(_dernierJoueurTraite = PlayerColor.Aucun, 0, CouleurInterne(_dernierJoueurTraite))
        _ouvNotation = _notationAvantDernierCoup
        _ouvEtat = _etatPrecedentSauvegarde
        _ouvBarre = _barrePrecedenteSauvegarde
        _ouvSorties = _sortiesPrecedentesSauvegarde
        _ouvEcarts = _ecartsPlateauLiveSauvegarde
        _ouvertureCorrigeable = _ouvCouleurInscrite <> 0 AndAlso _ouvNotation IsNot Nothing
    End Sub

    ' Retraitement du différé : chaque coup non lu est ré-affiché à partir de
    ' sa photo pour saisie manuelle des dames et des dés. Tant qu'un
    ' retraitement est en cours, _suiteRetraitement est non nul.
    Private ReadOnly _fileRetraitement As Queue(Of CoupDiffere)
    Private _coupDiffereRetraite As CoupDiffere
    Private _coupMemoriseRetraite As CoupMemorise
    Private _nombreRetraitement As Integer
    Private _rangRetraitement As Integer
    Private _suiteRetraitement As Action

    ' Position du plateau au lancement du retraitement.
    Private _etatFinalAvantRetraitement As EtatJeu
    Private _dernierRetraite As (Coup As CoupDiffere, Etat As EtatJeu)
    Private _etatAvantRetraite As EtatJeu
    Private _departCorrigeSignale As Boolean
    ' Périodes dont le départ a déjà été vérifié pendant ce retraitement.
    Private ReadOnly _periodesDepartVerifie As HashSet(Of Integer)
    Private _correctionDepartEnAttente As (Coup As CoupDiffere, Periode As PeriodeDiffere)

    Private ReadOnly Property RetraitementEnCours As Boolean
        Get
            Return _suiteRetraitement IsNot Nothing
        End Get
    End Property

    ''' <summary>Découpe une ligne de notation : numéro suivi de « ) », puis
    ''' colonne de gauche (38 caractères) et colonne de droite.</summary>
    Private Shared Function ColonnesLigneMat(ligne As String) As (Succès As Boolean, Blanc As String, Noir As String)
        If String.IsNullOrEmpty(ligne) Then Return (False, "", "")
        Dim numero = Regex.Match(ligne, "^\s*\d+\)")
        If Not numero.Success Then Return (False, "", "")
        Dim debut = numero.Index + numero.Length + 1
        Dim gauche = If(ligne.Length > debut, ligne.Substring(debut, Math.Min(38, ligne.Length - debut)), "")
        Dim droite = If(ligne.Length > debut + 38, ligne.Substring(debut + 38), "")
        Return (True, gauche.Trim(), droite.Trim())
    End Function

    ''' <summary>Cases « ???? » suivies d'un abandon (« Wins ») : rang de la
    ''' ligne et True pour la colonne de gauche.</summary>
    Private Shared Function CasesAbandon(lignes As IList(Of String)) As HashSet(Of (Integer, Boolean))
        Dim cases As New HashSet(Of (Integer, Boolean))
        If lignes Is Nothing Then Return cases
        For i = 0 To lignes.Count - 1
            Dim colonnes = ColonnesLigneMat(lignes(i))
            If colonnes.Item1 Then
                If colonnes.Item2.Contains("????") AndAlso colonnes.Item3.StartsWith("Wins", StringComparison.OrdinalIgnoreCase) Then
                    cases.Add((i, True))
                End If
                If colonnes.Item3.Contains("????") AndAlso i + 1 < lignes.Count Then
                    Dim suivante = ColonnesLigneMat(lignes(i + 1))
                    If suivante.Item1 AndAlso suivante.Item2.StartsWith("Wins", StringComparison.OrdinalIgnoreCase) Then
                        cases.Add((i, False))
                    End If
                End If
            End If
        Next
        Return cases
    End Function

    ''' <summary>Nombre de lignes contenant encore « ???? » hors abandons.</summary>
    Private Shared Function LignesInconnuesHorsAbandon(lignes As IList(Of String)) As Integer
        If lignes Is Nothing Then Return 0
        Dim abandons = CasesAbandon(lignes)
        Dim nombre = 0
        For i = 0 To lignes.Count - 1
            Dim ligne = lignes(i)
            If ligne IsNot Nothing AndAlso ligne.Contains("????") Then
                Dim colonnes = ColonnesLigneMat(ligne)
                If Not colonnes.Item1 Then
                    nombre += 1
                Else
                    Dim inconnuGauche = colonnes.Item2.Contains("????") AndAlso Not abandons.Contains((i, True))
                    Dim inconnuDroite = colonnes.Item3.Contains("????") AndAlso Not abandons.Contains((i, False))
                    If inconnuGauche OrElse inconnuDroite Then
                        nombre += 1
                    End If
                End If
            End If
        Next
        Return nombre
    End Function

    ''' <summary>Lance le retraitement du différé en fin de match ; si des
    ''' lignes restent inconnues et qu'il ne peut pas démarrer, l'explique.</summary>
    Private Function LancerRetraitementFinDeMatch(suite As Action) As Boolean
        Dim raison = ""
        Dim lance = LancerRetraitementFinDeMatchInterne(suite, raison)
        If Not lance AndAlso raison <> "" Then
            Dim inconnues = LignesInconnuesHorsAbandon(_gameLines)
            If inconnues > 0 Then
                Dim diagnostic = ""
                Try
                    If _differe IsNot Nothing Then
                        diagnostic = _differe.LigneStatistiques()
                    End If
                Catch ex As Exception
                    diagnostic = ex.Message
                End Try
                If _erreursMemorisationDiffere > 0 Then
                    diagnostic &= $" ; {_erreursMemorisationDiffere} coup(s) non mémorisé(s), dernière erreur : {_derniereErreurMemorisationDiffere}"
                End If
                MessageBox.Show(Traduction.Tr("retraitement.msgNonLance",
                    "{0} ligne(s) de la notation contiennent encore « ???? », mais le retraitement ne peut pas démarrer : {1}.{2}{2}Diagnostic : {3}{2}{2}Merci de transmettre ce message (capture d'écran).",
                    inconnues.ToString(), raison, vbCrLf, diagnostic),
                    Traduction.Tr("retraitement.titre", "Retraitement du différé"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
        Return lance
    End Function

    Private Function LancerRetraitementFinDeMatchInterne(suite As Action, ByRef raison As String) As Boolean
        If _differe Is Nothing Then
            raison = "aucun différé enregistré pour ce match"
            Return False
        End If
        If RetraitementEnCours Then Return True
        Dim coups = _differe.CoupsARetraiter()
        If coups.Count = 0 Then
            raison = "le différé ne connaît aucun coup à retraiter"
            Return False
        End If
        If MessageBox.Show(Traduction.Tr("retraitement.msgDebut",
                "{0} coup(s) n'ont pas pu être lus en direct (« ???? »).{1}{1}Retraitement maintenant : pour chaque coup, la photo s'affiche ; saisissez les dés au besoin, jouez les dames sur le plateau, puis cliquez sur les dés du plateau pour valider.{1}{1}Commencer ?",
                coups.Count.ToString(), vbCrLf),
                Traduction.Tr("retraitement.titre", "Retraitement du différé"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return False
        End If
        _suiteRetraitement = suite
        _fileRetraitement.Clear()
        For Each coup In coups
            _fileRetraitement.Enqueue(coup)
        Next
        _nombreRetraitement = coups.Count
        _rangRetraitement = 0
        _dernierRetraite = Nothing
        _etatAvantRetraite = Nothing
        _departCorrigeSignale = False
        _periodesDepartVerifie.Clear()
        _xgidAvantRetraitement.Clear()
        _etatFinalAvantRetraitement = If(_etatPrecedent Is Nothing, Nothing, EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes))
        MasquerPhotoSurPlateau()
        RetraiterCoupSuivant()
        Return True
    End Function

    ''' <summary>Affiche le coup suivant de la file de retraitement pour
    ''' saisie, ou termine le retraitement quand la file est vide.</summary>
    Private Sub RetraiterCoupSuivant()
        If _fileRetraitement.Count = 0 Then
            TerminerRetraitement(True)
            Return
        End If
        Dim coup = _fileRetraitement.Dequeue()
        _rangRetraitement += 1
        Dim xgid = _differe.XgidAvant(coup)
        Dim etatAvant = EtatDepuisXgidRetraitement(xgid)
        If etatAvant Is Nothing Then
            RetraiterCoupSuivant()
            Return
        End If
        Dim departCorrige = DepartCorrigeParPeriodePrecedente(coup, etatAvant)
        If departCorrige IsNot Nothing Then
            etatAvant = departCorrige
        End If
        _etatAvantRetraite = etatAvant
        Dim memorise = CoupMemoriseRetraitement(coup, etatAvant)
        If memorise Is Nothing Then
            RetraiterCoupSuivant()
            Return
        End If
        Dim periode = _differe.PeriodeDe(coup)
        Dim premierDePeriode = periode IsNot Nothing AndAlso periode.Coups.Count > 0 AndAlso ReferenceEquals(periode.Coups(0), coup)
        If premierDePeriode Then
            AfficherPhotoDepartPeriode(periode)
        Else
            FermerPhotoDepartPeriode()
        End If
        If periode IsNot Nothing AndAlso (Not premierDePeriode OrElse Not _periodesDepartVerifie.Contains(periode.Numero)) Then
            If premierDePeriode Then
                _periodesDepartVerifie.Add(periode.Numero)
            End If
            Dim reponse = DepartPeriodeAccepte(coup, memorise, periode, premierDePeriode)
            If reponse = DialogResult.Retry Then
                If premierDePeriode Then
                    _correctionDepartEnAttente = (coup, periode)
                    CommencerCorrectionPositionDepart(memorise.Analyse.EtatAvant, AddressOf FinCorrectionDepartPeriode)
                    Return
                End If
                ReprendreCoupPrecedent(coup, periode)
                Return
            ElseIf reponse = DialogResult.Yes Then
                LaisserPeriodeEnDiffere(periode, coup)
                RetraiterCoupSuivant()
                Return
            End If
        End If
        _coupDiffereRetraite = coup
        _coupMemoriseRetraite = memorise
        AfficherPhotoRetraitement(coup)
        lvMoves.EnsureVisible(Math.Min(coup.IndexLigne, lvMoves.Items.Count - 1))
        Dim propose = CoupProposeApplicable(coup, memorise.Analyse.EtatAvant)
        Dim suggestion = ""
        If propose IsNot Nothing AndAlso Not PropositionSure(coup) Then
            suggestion = coup.NotationProposee
            propose = Nothing
        End If
        If propose IsNot Nothing Then
            Dim des = coup.DesProposes.Select(Function(ch) AscW(ch) - 48).ToList()
            memorise.Analyse.De1 = des(0)
            memorise.Analyse.De2 = des(1)
        End If
        CommencerCorrectionCoupSouris(memorise, False)
        If propose IsNot Nothing AndAlso JouerCoupPropose(coup, propose) Then
            RefreshStatus(Traduction.Tr("retraitement.etat.CoupPropose",
                "Retraitement {0}/{1} — coup de {2} (ligne {3}) : coup proposé par le suivi déjà joué ({4}, dés lus {5}). Juste d'après la photo : clic sur les dés du plateau. Sinon : Recommencer ou dés du haut, puis jouez les dames. Annuler (onglet Match) : interrompre.",
                _rangRetraitement.ToString(), _nombreRetraitement.ToString(), NomJoueurCouleur(memorise.Joueur),
                (coup.IndexLigne + 1).ToString(), coup.NotationProposee,
                If(String.IsNullOrEmpty(coup.DesLus), "?", coup.DesLus)))
            Return
        End If
        If suggestion <> "" Then
            RefreshStatus(Traduction.Tr("retraitement.etat.CoupSuggere",
                "Retraitement {0}/{1} — coup de {2} (ligne {3}) : le suivi suggère {4} (pas sûr, à vérifier sur la photo). Dés du haut au besoin, jouez les dames, puis clic sur les dés du plateau pour valider. Annuler (onglet Match) : interrompre.",
                _rangRetraitement.ToString(), _nombreRetraitement.ToString(), NomJoueurCouleur(memorise.Joueur),
                (coup.IndexLigne + 1).ToString(), suggestion))
            Return
        End If
        RefreshStatus(Traduction.Tr("retraitement.etat.Coup",
            "Retraitement {0}/{1} — coup de {2} (ligne {3}) : d'après la photo, dés du haut au besoin, jouez les dames, puis clic sur les dés du plateau pour valider (aucun coup possible = « Cannot Move »). Annuler (onglet Match) : interrompre.",
            _rangRetraitement.ToString(), _nombreRetraitement.ToString(), NomJoueurCouleur(memorise.Joueur),
            (coup.IndexLigne + 1).ToString()))
    End Sub

    ''' <summary>Construit le coup à corriger à partir de sa ligne de
    ''' notation et de la position juste avant le coup.</summary>
    Private Function CoupMemoriseRetraitement(coup As CoupDiffere, etatAvant As EtatJeu) As CoupMemorise
        If coup.IndexLigne < 0 OrElse coup.IndexLigne >= lvMoves.Items.Count Then Return Nothing
        Dim ligne = lvMoves.Items(coup.IndexLigne)
        Dim colonne = If(coup.ColonneBlanc, 2, 3)
        If ligne.SubItems.Count <= colonne Then Return Nothing
        Dim numero As Integer
        If Not Integer.TryParse(ligne.Text, numero) Then Return Nothing
        Dim des = If(coup.DesLus, "").Where(Function(ch) ch >= "1"c AndAlso ch <= "6"c).Select(Function(ch) AscW(ch) - 48).ToList()
        Return New CoupMemorise With {
            .Analyse = New CoupAnalyse With {
                .Couleur = coup.JoueurAuTrait,
                .EtatAvant = etatAvant,
                .EtatApres = etatAvant.Cloner(),
                .De1 = If(des.Count >= 2, des(0), 0),
                .De2 = If(des.Count >= 2, des(1), 0),
                .Ouverture = False},
            .Joueur = JoueurDepuisCouleurInterne(coup.JoueurAuTrait),
            .Blanc = coup.ColonneBlanc,
            .Numero = numero,
            .Texte = ligne.SubItems(colonne).Text,
            .Ligne = ligne}
    End Function

    ''' <summary>Valide le coup retraité joué sur le plateau de correction : la saisie est
    ''' d'abord confrontée à la photo du coup, puis inscrite (cellule, .mat, XGID), le coup est
    ''' marqué retraité ; le dernier coup d'une période est confronté à la position de la
    ''' resynchronisation, un coup qui sort la 15e dame termine la manche ; puis coup suivant.</summary>
    Private Sub ValiderCoupRetraitement()
        Dim coup = _coupDiffereRetraite
        Dim memorise = _coupMemoriseRetraite
        If coup Is Nothing OrElse memorise Is Nothing Then Return
        Dim etatApres = EtatDuPlateauCorrection()
        Dim fort = Math.Max(_de1Correction, _de2Correction)
        Dim faible = Math.Min(_de1Correction, _de2Correction)
        Dim jeu As New JeuCandidat With {.Etat = etatApres, .Coups = New List(Of CoupApplicatif)(_jeuEnCorrection), .De1 = fort, .De2 = faible}
        ' Un jeu qui explique mieux la photo du coup est signalé avant d'inscrire la saisie.
        Dim detection As (Integer(), Integer(), Integer(), Integer()) = Nothing
        If coup.FichierPhoto <> "" AndAlso _detectionsCoupsDifferes.TryGetValue(coup.FichierPhoto, detection) Then
            Dim ecart = EcartVisible(etatApres, detection.Item1, detection.Item2, coup.JoueurAuTrait, Nothing, detection.Item3, detection.Item4, False)
            Dim mieux = MeilleurJeuQueSaisi(_etatAvantRetraite, coup.JoueurAuTrait, ecart, detection)
            If mieux IsNot Nothing Then
                Dim boutons As New Dictionary(Of String, DialogResult)
                boutons.Add(Traduction.Tr("retraitement.btnRecommencer", "Recommencer la saisie"), DialogResult.Retry)
                boutons.Add(Traduction.Tr("retraitement.btnSaisirQuandMeme", "Saisir quand même"), DialogResult.No)
                If ChoixRetraitement(Traduction.Tr("retraitement.msgMeilleurJeu", "La saisie laisse {0} écart(s) avec la photo du coup ; ce jeu l'explique mieux : {1}.", ecart.ToString(), mieux),
                        Traduction.Tr("retraitement.titre", "Retraitement du différé"), boutons) = DialogResult.Retry Then
                    RecommencerCoupCorrection()
                    Return
                End If
            End If
        End If
        Dim nouveau = TexteJeuDirect(jeu, coup.JoueurAuTrait)
        TerminerCorrectionCoupSouris()
        ReecrireCelluleRetraitement(memorise, coup.NumeroManche, nouveau)
        Dim xgidApres As String = ""
        Try
            ' The board shows each position before its XGID is read.
            Dim positionAvant = PositionXgidDeEtat(_etatAvantRetraite)
            AppliquerEtatAuPlateau(etatApres)
            xgidApres = CaptureCurrentXGID(JoueurDepuisCouleurInterne(3 - coup.JoueurAuTrait))
            Dim indiceXgid = If(memorise.Blanc, 6, 7)
            If memorise.Ligne.SubItems.Count > indiceXgid Then memorise.Ligne.SubItems(indiceXgid).Text = xgidApres
            ReecrireLignesXgidRetraitement(memorise.Numero, memorise.Blanc, coup.NumeroManche, nouveau, fort, faible, positionAvant, PositionDeXgid(xgidApres))
        Catch ex As Exception
        End Try
        _differe.MarquerRetraite(coup, fort.ToString() & faible.ToString(), nouveau, xgidApres)
        _dernierRetraite = (coup, etatApres)
        RafraichirAffichageDiffere()
        ' Contrôle de resynchronisation (§5.13) au dernier coup d'une période.
        Dim periode = _differe.PeriodeDe(coup)
        If periode IsNot Nothing AndAlso periode.Coups.LastOrDefault() Is coup AndAlso Not _differe.ControleResynchro(periode) Then
            Dim attendu = EtatDepuisXgidRetraitement(periode.XgidResynchro)
            If attendu IsNot Nothing Then
                Dim boutons As New Dictionary(Of String, DialogResult)
                boutons.Add(Traduction.Tr("retraitement.btnReprendrePeriode", "Reprendre la période"), DialogResult.Retry)
                boutons.Add(Traduction.Tr("retraitement.btnGarderPeriode", "Garder la saisie"), DialogResult.No)
                If ChoixRetraitement(Traduction.Tr("retraitement.msgResynchro", "Les coups retraités de la période {0} ne mènent pas à la position où le direct a repris ({1} écart(s)).{2}Un coup de la période est sans doute mal saisi.",
                        periode.Numero.ToString(), EcartVisibleEntreEtats(etatApres, attendu).ToString(), vbCrLf),
                        Traduction.Tr("retraitement.titre", "Retraitement du différé"), boutons) = DialogResult.Retry Then
                    ReprendrePeriodeRetraitement(periode)
                    Return
                End If
                RecalerCoupsDuDirectApresPeriode(coup, memorise, etatApres, attendu)
            End If
        End If
        SignalerQuinziemeDameRetraitee(coup, etatApres, memorise, nouveau, fort, faible)
        RetraiterCoupSuivant()
    End Sub

    ''' <summary>Coups proposés par le suivi pour ce coup différé (CoupsProposes, écrit par
    ''' CoderCoupsProposes : « source/destination/dé », 25 barre, 0 sortie), s'ils s'appliquent
    ''' à la position de départ retenue ; Nothing sinon.</summary>
    Private Function CoupProposeApplicable(coup As CoupDiffere, etatAvant As EtatJeu) As List(Of CoupApplicatif)
        If coup Is Nothing OrElse etatAvant Is Nothing OrElse If(coup.DesProposes, "").Length <> 2 Then Return Nothing
        ' La proposition n'a été calculée que depuis cette position.
        If coup.CleAvantProposee <> etatAvant.Cle() Then Return Nothing
        Dim coups As New List(Of CoupApplicatif)
        For Each jeton In If(coup.CoupsProposes, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim m = Regex.Match(jeton, "^(\d+)/(\d+)/(\d)")
            If Not m.Success Then Return Nothing
            coups.Add(New CoupApplicatif With {.Source = CInt(m.Groups(1).Value), .Destination = CInt(m.Groups(2).Value), .De = CInt(m.Groups(3).Value)})
        Next
        Return coups
    End Function

    ''' <summary>Proposition du suivi assez sûre pour être jouée d'office : photo expliquée à
    ''' une dame près, jet lu d'accord, un seul jeu et pas de chemin proche, photo suivante
    ''' expliquée elle aussi (critère D du banc).</summary>
    Private Function PropositionSure(coup As CoupDiffere) As Boolean
        Return coup.EcartPhotoPropose >= 0 AndAlso coup.EcartPhotoPropose <= 1 AndAlso coup.PenaliteDesPropose = 0 AndAlso
            Not coup.PlusieursJeuxPropose AndAlso coup.EcartPhotoSuivantePropose >= 0 AndAlso coup.EcartPhotoSuivantePropose <= 1 AndAlso
            Not coup.CheminsProchesPropose
    End Function

    ''' <summary>Joue les coups proposés sur le plateau de correction ; vrai s'ils y mènent à la
    ''' position proposée, sinon le coup est recommencé.</summary>
    Private Function JouerCoupPropose(coup As CoupDiffere, propose As List(Of CoupApplicatif)) As Boolean
        For Each c In propose
            If Not JouerDeCorrection(c.Source, c.De) Then
                RecommencerCoupCorrection()
                Return False
            End If
        Next
        If EtatDuPlateauCorrection().Cle() <> coup.CleApresProposee Then
            RecommencerCoupCorrection()
            Return False
        End If
        AfficherPlateauCorrection()
        Return True
    End Function

End Class
