Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports Femto.BackgammonTypes
Imports Microsoft.VisualBasic

Partial Public Class frmMatch
    Inherits Form

    Private Const PrefixeApresCoupXgid As String = "    après le coup : "

    ' --- Jeu du coup (retraitement) -----------------------------------------

    ' --- Retraitement du différé (saisie des coups bloqués « ???? ») --------
    ' File des coups à retraiter ; le coup en cours de saisie et son état
    ' mémorisé sont conservés le temps que l'utilisateur saisisse.
    ' Opération à lancer une fois le retraitement terminé.
    ' Position du plateau au départ du retraitement, rétablie à la fin.
    ' Petite fenêtre affichant la photo du coup en cours de saisie.
    Private _fenetrePhotoRetraitement As Form
    ' Dernier coup retraité et son état.
    ''' <summary>
    ''' When set, TerminerRetraitement hands over to TerminerRecalageEnCoursDeMatch and skips the
    ''' usual ending.
    ''' </summary>
    Private _recalageEnCoursDeMatch As Boolean
    Private _penduleAvantRecalage As Boolean
    Private _imagePhotoRetraitement As PictureBox

    ' Lignes XGID d'origine mémorisées par coup pendant un retraitement de
    ' différé : en-tête du coup → (ligne d'en-tête, ligne « avant le coup »,
    ' ligne « après le coup »). Permet de rétablir les lignes d'origine d'un
    ' coup remis en différé.

#Region "Retraitement — apprentissage direct : correction d'un coup saisi "
    ' Pour chaque couleur sur laquelle le départ corrigé diffère du départ
    ' fautif, le dernier coup de ce joueur inscrit en direct est confronté à
    ' la position corrigée : s'il y mène par un autre jeu, l'utilisateur peut
    ' le corriger dans la notation.
    ' Renvoie Retry pour reprendre la correction, Cancel pour revenir au
    ' départ d'origine, No sinon ; coupDirectCorrige indique si chaque côté
    ' différent a été corrigé.
    Private Function ConfronterDepartCorrigeAuxCoups(coup As CoupDiffere, periode As PeriodeDiffere, ancien As String, corrigeXgid As String, ByRef coupDirectCorrige As Boolean) As DialogResult
        coupDirectCorrige = False
        Try
            Dim etatAncien = EtatDepuisXgidRetraitement(ancien)
            Dim etatCorrige = EtatDepuisXgidRetraitement(corrigeXgid)
            If etatAncien Is Nothing OrElse etatCorrige Is Nothing Then Return DialogResult.No
            ' The row index must point into the list, and the row's first column must parse as the
            ' move number used to find the XGID header.
            If coup.IndexLigne < 0 OrElse coup.IndexLigne >= lvMoves.Items.Count Then Return DialogResult.No
            Dim numero As Integer
            If Not Integer.TryParse(lvMoves.Items(coup.IndexLigne).Text, numero) Then Return DialogResult.No
            Dim idxEntete = IndexEnteteXgidCoup(numero, coup.ColonneBlanc, coup.NumeroManche)
            If idxEntete < 0 Then Return DialogResult.No

            ' Côtés sur lesquels le départ corrigé diffère du départ fautif.
            Dim diffs = 0
            Dim diffXgids = 0
            Dim coul = 1
            Do
                If Not MemePositionCouleur(etatAncien, etatCorrige, coul) Then
                    diffs += 1
                    ' Le coup à corriger est celui du joueur en cause (la Blanc
                    ' d'une ligne inscrit le coup Blanc, la Noire le coup Noir).
                    Dim joueur = JoueurDepuisCouleurInterne(coul)
                    Dim nom = NomJoueurCouleur(joueur)
                    Dim diffs_ = TexteDifferenceCouleur(etatAncien, etatCorrige, coul)
                    ' Dernier coup de ce joueur avant le coup différé : sa position
                    ' et ses dés donnent sa propre lecture du départ.
                    Dim derCoup = DernierCoupDirectAvant(idxEntete, joueur = PlayerColor.White, coup.NumeroManche)
                    If derCoup IsNot Nothing Then
                        Dim etatEntree = EtatDepuisXgidRetraitement(derCoup.XgidAvant)
                        Dim etatSortieFautif = EtatDepuisXgidRetraitement(derCoup.XgidApres)
                        ' This is the exit position the live move should have reached. It takes
                        ' the recorded exit and adds, for this colour only, the change between the
                        ' faulty start and the corrected start.
                        Dim etatSortie = EtatPlusDifference(etatSortieFautif, etatAncien, etatCorrige, {coul})
                        Dim jeuDirect As JeuCandidat = Nothing
                        If etatEntree IsNot Nothing AndAlso etatSortie IsNot Nothing Then
                            jeuDirect = JeuDuDirectVers(derCoup, coul, etatEntree, etatSortie)
                        End If
                        If jeuDirect Is Nothing Then
                            ' Aucun jeu du direct ne mène au départ corrigé : dire
                            ' pourquoi plutôt que deviner.
                            Dim msgImp = Traduction.Tr("retraitement.msgDepartCorrigeImpossible", "Aucun jeu du dernier coup de {0} inscrit en direct (coup {1} : « {2} ») ne mène à la position corrigée.{3}Dames de {0} modifiées : {4}.{3}{3}Une dame ne recule jamais, et sur la photo un dé peut ressembler à une dame. Si la position est pourtant juste, l'erreur date d'un coup plus ancien : XG refusera le .mat au premier coup qui joue ces dames, et la notation sera à corriger à la main.", nom, derCoup.Numero.ToString(), derCoup.Notation, vbCrLf, diffs_)
                            Dim tImp = Traduction.Tr("retraitement.titre", "Retraitement du différé")
                            Dim boutImp As New Dictionary(Of String, DialogResult) From {
                                    {Traduction.Tr("retraitement.btnReprendreCorrection", "Reprendre la correction"), DialogResult.Retry},
                                    {Traduction.Tr("retraitement.btnGarderPosition", "Garder cette position"), DialogResult.No},
                                    {Traduction.Tr("retraitement.btnDepartOrigine", "Revenir au départ d'origine"), DialogResult.Cancel}
                                }
                            Dim choixImp = ChoixRetraitement(msgImp, tImp, boutImp)
                            ' Keeping the position (No) does not return. The loop goes on to check
                            ' the other colour.
                            If choixImp = DialogResult.Retry OrElse choixImp = DialogResult.Cancel Then Return choixImp
                        Else
                            Dim txtJeuDirect = TexteJeuDirect(jeuDirect, coul)
                            Dim msg1 = Traduction.Tr("retraitement.msgDepartCorrigeJeu", "La position corrigée s'explique par un autre jeu du coup {0} de {1}, inscrit en direct :{4}« {2} » → « {3} ».{4}Dames de {1} modifiées : {5}.{4}{4}Corriger ce coup dans la notation (liste, .mat, .xgid) ?", derCoup.Numero.ToString(), nom, derCoup.Notation, txtJeuDirect, vbCrLf, diffs_)
                            Dim t1 = Traduction.Tr("retraitement.titre", "Retraitement du différé")
                            Dim bout1 As New Dictionary(Of String, DialogResult) From {
                                    {Traduction.Tr("retraitement.btnCorrigerCoupDirect", "Corriger ce coup"), DialogResult.Yes},
                                    {Traduction.Tr("retraitement.btnReprendreCorrection", "Reprendre la correction"), DialogResult.Retry},
                                    {Traduction.Tr("retraitement.btnGarderSansCorriger", "Garder sans corriger"), DialogResult.No}
                                }
                            Dim choix1 = ChoixRetraitement(msg1, t1, bout1)
                            If choix1 = DialogResult.Retry Then Return DialogResult.Retry
                            If choix1 = DialogResult.Yes Then
                                ' The side counts as corrected only when the rewrite returns a
                                ' result. Shifting the following lines depends on that too.
                                If RecrireCoupDuDirect(derCoup, coul, jeuDirect, etatEntree, coup.IndexLigne, True) IsNot Nothing Then
                                    ' Les lignes XGID qui suivent ce coup, jusqu'au coup
                                    ' différé, sont décalées vers sa position corrigée.
                                    If DecalerLignesXgid(derCoup.IndexEntete + 3, idxEntete - 1, etatSortieFautif, jeuDirect.Etat, coul) > 0 Then
                                        EcrireFichierXgidCoups()
                                    End If
                                    ' The counter rises only for a successful rewrite, so a
                                    ' declined or failed correction leaves coupDirectCorrige
                                    ' False.
                                    diffXgids += 1
                                End If
                            End If
                        End If
                    End If
                End If
                coul += 1
            Loop While coul <= 2
            ' True only when at least one side differed and every differing side had its live move
            ' rewritten. With no difference it stays False.
            coupDirectCorrige = (diffs > 0 AndAlso diffXgids = diffs)
        Catch
        End Try
        ' Retry and Cancel are only returned from inside the loop. Finishing both colours, keeping
        ' a position, or any exception all end here as No.
        Return DialogResult.No
    End Function

    ' Après une période retraitée : pour chaque couleur dont la position de fin
    ' diffère de la position attendue, le premier coup du direct qui suit est
    ' confronté à la position retraitée. S'il s'explique par un autre jeu avec
    ' les mêmes dés, les lignes XGID sont décalées et le coup réécrit au besoin ;
    ' sinon sa ligne est marquée « À vérifier » et signalée à l'utilisateur.
    Private Sub RecalerCoupsDuDirectApresPeriode(coupFin As CoupDiffere, memoFin As CoupMemorise, etatFin As EtatJeu, attendu As EtatJeu)
        Try
            If coupFin Is Nothing OrElse memoFin Is Nothing OrElse etatFin Is Nothing OrElse attendu Is Nothing Then Exit Sub
            Dim idxEntete = IndexEnteteXgidCoup(memoFin.Numero, memoFin.Blanc, coupFin.NumeroManche)
            If idxEntete < 0 Then Exit Sub
            Dim aVerifier As New List(Of String)
            Dim xgidDecales = False
            Dim coul = 1
            Do
                If Not MemePositionCouleur(etatFin, attendu, coul) Then
                    Dim joueur = JoueurDepuisCouleurInterne(coul)
                    Dim nom = NomJoueurCouleur(joueur)
                    ' premier coup du direct qui suit le coup de fin de période
                    Dim derCoup = PremierCoupDirectApres(idxEntete + 2, joueur = PlayerColor.White, coupFin.NumeroManche)
                    If derCoup IsNot Nothing Then
                        Dim etatEntreeFautif = EtatDepuisXgidRetraitement(derCoup.XgidAvant)
                        Dim etatSortie = EtatDepuisXgidRetraitement(derCoup.XgidApres)
                        ' This rebuilds the live move's start as the processed position would give
                        ' it. It applies, for this colour only, the gap between the expected end
                        ' and the actual end of the period.
                        Dim etatEntree = EtatPlusDifference(etatEntreeFautif, attendu, etatFin, {coul})
                        Dim jeuDirect As JeuCandidat = Nothing
                        If etatEntree IsNot Nothing AndAlso etatSortie IsNot Nothing Then
                            jeuDirect = JeuDuDirectVers(derCoup, coul, etatEntree, etatSortie)
                        End If
                        ' L'autre jeu n'est retenu que s'il joue les mêmes dés que
                        ' la notation du coup.
                        Dim des = DesDeNotation(derCoup.Notation)
                        ' Max and Min make the order of the dice irrelevant. For example, a 3-5
                        ' play matches notation dice read as (5, 3).
                        Dim memeCompteur = (jeuDirect IsNot Nothing) AndAlso
                                Math.Max(jeuDirect.De1, jeuDirect.De2) = des.Item1 AndAlso
                                Math.Min(jeuDirect.De1, jeuDirect.De2) = des.Item2
                        If jeuDirect Is Nothing OrElse Not memeCompteur Then
                            Dim ligneDirect = LigneListeDuCoup(derCoup, coupFin.IndexLigne, False)
                            If ligneDirect IsNot Nothing Then
                                ligneDirect.BackColor = Color.MistyRose
                                ' Column 5 holds the row status. Shorter rows still get the colour
                                ' but no text.
                                If ligneDirect.SubItems.Count > 5 Then
                                    ligneDirect.SubItems(5).Text = Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
                                End If
                            End If
                            aVerifier.Add(String.Format("{0}) {1} « {2} »{3}", derCoup.Numero, nom, derCoup.Notation, If(jeuDirect Is Nothing, "", " (" & TexteJeuDirect(jeuDirect, coul) & " ?)")))
                        Else
                            ' The shift covers the XGID lines strictly between the period's last
                            ' move and the live move's header.
                            If DecalerLignesXgid(idxEntete + 3, derCoup.IndexEntete - 1, attendu, etatFin, coul) > 0 Then
                                xgidDecales = True
                            End If
                            ' When the same dice and notation explain the new position, the move
                            ' text stays. Only its "before" line takes the processed position.
                            If MemeNotation(TexteJeuDirect(jeuDirect, coul), derCoup.Notation) Then
                                ' même notation : seule la ligne « avant le coup »
                                ' prend la position retraitée
                                Dim ligneAvant = LigneAvecPosition(_lignesXgidCoups(derCoup.IndexEntete + 1), PositionXgidDeEtat(etatEntree))
                                If ligneAvant IsNot Nothing Then
                                    _lignesXgidCoups(derCoup.IndexEntete + 1) = ligneAvant
                                    xgidDecales = True
                                End If
                            Else
                                ' autre notation : le coup du direct est réécrit
                                RecrireCoupDuDirect(derCoup, coul, jeuDirect, etatEntree, coupFin.IndexLigne, False)
                            End If
                        End If
                    End If
                End If
                coul += 1
            Loop While coul <= 2
            ' The .xgid file is written once, after both colours have been handled.
            If xgidDecales Then EcrireFichierXgidCoups()
            If aVerifier.Count > 0 Then
                MessageBox.Show(Me,
                        Traduction.Tr("retraitement.msgCoupDirectAVerifier", "Après la période gardée, ces coups inscrits en direct ne se jouent pas depuis la position retraitée avec leurs dés :{0}{1}{0}{0}Lignes marquées « À vérifier » : à corriger à la main si XG refuse le .mat.", vbCrLf, String.Join(vbCrLf, aVerifier)),
                        Traduction.Tr("retraitement.titre", "Retraitement du différé"),
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch
        End Try
    End Sub

    ' Les coups de la période sont retirés de la notation (liste, .xgid et
    ' .mat) et remis en différé.
    Private Sub LaisserPeriodeEnDiffere(periode As PeriodeDiffere, coupEnCours As CoupDiffere)
        If periode Is Nothing Then Exit Sub
        ' The queue is rebuilt without this period's moves. The other moves keep their order.
        Dim restants = New List(Of CoupDiffere)(_fileRetraitement)
        _fileRetraitement.Clear()
        For Each c In restants
            If Not periode.Coups.Contains(c) Then _fileRetraitement.Enqueue(c)
        Next
        ' Mémorisé retiré : on le remet en cases du différé, notation et XGID compris.
        Dim xgidRetires = False
        For Each coup In periode.Coups
            If coup.Etat = EtatDiffere.Retraite Then
                Try
                    Dim memo = CoupMemoriseRetraitement(coup, New EtatJeu)
                    If memo IsNot Nothing Then
                        ' The cell goes back to the dice read followed by "????", and its original
                        ' XGID lines are restored.
                        ReecrireCelluleRetraitement(memo, coup.NumeroManche, coup.DesLus & ": ????")
                        If RestaurerXgidCoupLaisse(memo.Numero, memo.Blanc, coup.NumeroManche) Then xgidRetires = True
                    End If
                Catch ex As Exception
                End Try
            End If
            ' Every move of the period is reset, including those that were never processed.
            coup.Etat = EtatDiffere.ARetraiter
            coup.DesSaisis = ""
            coup.CoupValide = ""
            coup.XgidApres = ""
        Next
        If xgidRetires Then
            Try : EcrireFichierXgidCoups() : Catch ex As Exception : End Try
        End If
        _dernierRetraite = Nothing
        _differe.Enregistrer()
        If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
        ' The move being entered does not count toward the rank if it belongs to the period. For
        ' example, a period of 4 moves that includes the current one adds 3.
        Dim nb = periode.Coups.Count - If(coupEnCours IsNot Nothing AndAlso periode.Coups.Contains(coupEnCours), 1, 0)
        _rangRetraitement += Math.Max(0, nb)
        FermerPhotoDepartPeriode()
    End Sub

    ' Archivage du différé à la fin du retraitement : copie du dossier du
    ' différé dans le dossier d'archive du match, avec la sauvegarde et son
    ' fichier .xgid des coups ; renvoie True seulement si l'archivage a bien
    ' eu lieu.
    Private Function ArchiverDiffere() As Boolean
        Try
            Dim ddif = DossierArchiveMatch()
            ' The trailing separator is removed first; otherwise GetFileName would return an empty
            ' name for the folder.
            Dim destination = Path.Combine(ddif, "Differe_" & Path.GetFileName(_differe.Dossier.TrimEnd(Path.DirectorySeparatorChar)))
            If Not _differe.ArchiverVers(destination) Then Return False
            ' Copie de la sauvegarde et de son fichier .xgid des coups.
            If Not String.IsNullOrEmpty(_saveFileName) Then
                If File.Exists(_saveFileName) Then File.Copy(_saveFileName, Path.Combine(ddif, Path.GetFileName(_saveFileName)), True)
                Dim cheminXgidCoups = Path.Combine(Path.GetDirectoryName(_saveFileName), Path.GetFileNameWithoutExtension(_saveFileName) & SuffixeFichierXgidCoups)
                If File.Exists(cheminXgidCoups) Then File.Copy(cheminXgidCoups, Path.Combine(ddif, Path.GetFileName(cheminXgidCoups)), True)
            End If
            ' A missing save file or .xgid file does not fail the archive. Only a failure to copy
            ' the deferred folder, or an exception, returns False.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Fenêtre flottante montrant la photo d'avant la période en cours de
    ' retraitement, pour situer la position du plateau avant la première
    ' correction ; fermée à la fin (ou à l'arrêt) de la période.
    Private _fenetrePhotoDepart As Form
    Private _imagePhotoDepart As PictureBox

    Private Sub AfficherPhotoDepartPeriode(periode As PeriodeDiffere)
        If periode Is Nothing OrElse String.IsNullOrEmpty(periode.FichierPhotoDepart) Then
            FermerPhotoDepartPeriode()
            Exit Sub
        End If
        Dim bmp = _differe.ChargerPhoto(periode.FichierPhotoDepart)
        If bmp Is Nothing Then
            FermerPhotoDepartPeriode()
            Exit Sub
        End If
        If _fenetrePhotoDepart Is Nothing OrElse _fenetrePhotoDepart.IsDisposed Then
            _imagePhotoDepart = New PictureBox() With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Black}
            _fenetrePhotoDepart = New Form() With {.Owner = Me, .ShowInTaskbar = False, .FormBorderStyle = FormBorderStyle.SizableToolWindow, .StartPosition = FormStartPosition.Manual, .Size = New Size(700, 450), .ControlBox = False}
            _fenetrePhotoDepart.Controls.Add(_imagePhotoDepart)
            Dim zone = Screen.FromControl(Me).WorkingArea
            ' The window is 700 wide plus a 10-pixel margin from the right edge. Its top sits
            ' below the move photo window (top + 20 + 450), moved up if needed so its bottom stays
            ' on screen.
            _fenetrePhotoDepart.Location = New Point(Math.Max(zone.Left, zone.Right - 710), Math.Min(zone.Bottom - 450, zone.Top + 470))
        End If
        ' The old bitmap is disposed only after the new one is displayed, so the PictureBox never
        ' holds a disposed image.
        Dim ancien = _imagePhotoDepart.Image
        _imagePhotoDepart.Image = bmp
        ancien?.Dispose()
        _fenetrePhotoDepart.Text = Traduction.Tr("retraitement.titrePhotoDepart", "Photo d'avant la période {0} — position de départ", periode.Numero.ToString())
        If Not _fenetrePhotoDepart.Visible Then _fenetrePhotoDepart.Show()
    End Sub

    Private Sub FermerPhotoDepartPeriode()
        If _fenetrePhotoDepart IsNot Nothing Then
            Try
                Dim ancien = _imagePhotoDepart?.Image
                If _imagePhotoDepart IsNot Nothing Then _imagePhotoDepart.Image = Nothing
                ancien?.Dispose()
                If Not _fenetrePhotoDepart.IsDisposed Then _fenetrePhotoDepart.Close()
            Catch
            End Try
            ' The fields are cleared so the next display builds a new window instead of reusing a
            ' closed one.
            _fenetrePhotoDepart = Nothing
            _imagePhotoDepart = Nothing
        End If
    End Sub

#End Region

#Region "Retraitement du différé — saisie des coups laissés en blanc"

    ' Termine le retraitement : ferme les photos, remet le plateau à sa
    ' position d'avant le retraitement, sauvegarde le jeu, archive le différé
    ' s'il est complètement retraité, affiche le bilan et lance l'opération
    ' prévue ensuite.
    Private Sub TerminerRetraitement(complet As Boolean)
        ' A recalibration during the match has its own ending. None of the steps below run in that
        ' case.
        If _recalageEnCoursDeMatch Then
            TerminerRecalageEnCoursDeMatch(complet)
            Exit Sub
        End If
        _coupDiffereRetraite = Nothing
        _coupMemoriseRetraite = Nothing
        _fileRetraitement.Clear()
        FermerPhotoRetraitement()
        FermerPhotoDepartPeriode()
        ' Remise du plateau à la position d'avant le retraitement.
        If _etatFinalAvantRetraitement IsNot Nothing Then
            AppliquerEtatAuPlateau(_etatFinalAvantRetraitement)
        End If
        _etatFinalAvantRetraitement = Nothing
        Dim partieEcrite = True
        Try
            WriteGameFile() ' la dernière saisie a pu modifier une notation
        Catch ex As Exception
            partieEcrite = False
        End Try
        Dim reste = If(_differe Is Nothing, 0, _differe.NombreARetraiter)
        ' Le différé n'est archivé puis vidé que si tous ses coups sont retraités.
        If _differe IsNot Nothing AndAlso reste = 0 AndAlso partieEcrite AndAlso ArchiverDiffere() Then
            _differe.ToutSupprimer()
        End If
        If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
        RefreshBoardUI()
        RefreshStatus(If(Not partieEcrite,
                Traduction.Tr("retraitement.etat.EchecEcriturePartie", "Le fichier de partie n'a pas pu être enregistré : le différé est conservé."),
                If(reste = 0,
                Traduction.Tr("retraitement.etat.Termine", "Retraitement terminé : tous les coups sont inscrits."),
                Traduction.Tr("retraitement.etat.Interrompu", "Retraitement interrompu : {0} coup(s) restent « ???? ».", reste.ToString()))))
        ' Suite prévue par le choix de fin, lancée une fois le retraitement terminé.
        Dim suite = _suiteRetraitement
        ' The field is cleared before the call, so a continuation that starts a new processing can
        ' set its own follow-up without losing it.
        _suiteRetraitement = Nothing
        suite?.Invoke()
    End Sub

    ' Termine le retraitement lancé en cours de match (« Recaler maintenant ») : ferme les
    ' photos ; si la période en cours est entièrement retraitée, le direct repart de la
    ' position atteinte par son dernier coup (période resynchronisée), sinon le plateau
    ' reprend sa position d'avant. La notation est sauvegardée, le différé reste ouvert pour
    ' la suite du match (ni archivé ni vidé) et la pendule repart si elle tournait.
    Private Sub TerminerRecalageEnCoursDeMatch(complet As Boolean)
        _recalageEnCoursDeMatch = False
        _coupDiffereRetraite = Nothing
        _coupMemoriseRetraite = Nothing
        _fileRetraitement.Clear()
        FermerPhotoRetraitement()
        FermerPhotoDepartPeriode()
        Dim periode = If(_differe Is Nothing, Nothing, _differe.PeriodeEnCours)
        Dim dernier = If(periode Is Nothing, Nothing, periode.Coups.LastOrDefault())
        Dim etatRecale = If(complet AndAlso dernier IsNot Nothing AndAlso dernier.Etat = EtatDiffere.Retraite, EtatDepuisXgidRetraitement(dernier.XgidApres), Nothing)
        If etatRecale IsNot Nothing Then
            ' The reached position becomes the reference the next photo is compared with.
            _etatPrecedent = etatRecale.VersDictionnaire()
            _barrePrecedente = (etatRecale.BarreClair, etatRecale.BarreFoncee)
            _sortiesPrecedentes = (etatRecale.SortiesClair, etatRecale.SortiesFoncee)
            _etatPrecedentSauvegarde = etatRecale.VersDictionnaire()
            _barrePrecedenteSauvegarde = _barrePrecedente
            _sortiesPrecedentesSauvegarde = _sortiesPrecedentes
            AppliquerEtatAuPlateau(etatRecale)
            _snapshotAvantCoup = _boardManager.CloneSnapshot()
            Try
                _differe.Resynchroniser(dernier.XgidApres, Nothing)
            Catch ex As Exception
            End Try
            _notationAvantDecrochage = Nothing
            _instantaneDiffere = Nothing
            OublierIndicesPhoto()
        ElseIf _etatFinalAvantRetraitement IsNot Nothing Then
            AppliquerEtatAuPlateau(_etatFinalAvantRetraitement)
        End If
        _etatFinalAvantRetraitement = Nothing
        Try
            WriteGameFile()
        Catch ex As Exception
        End Try
        RefreshBoardUI()
        Dim reste = If(_differe Is Nothing, 0, _differe.NombreARetraiter)
        RefreshStatus(If(etatRecale IsNot Nothing,
                Traduction.Tr("retraitement.etat.Recale", "Recalage terminé : le direct repart de la position retrouvée."),
                If(reste = 0,
                Traduction.Tr("retraitement.etat.Termine", "Retraitement terminé : tous les coups sont inscrits."),
                Traduction.Tr("retraitement.etat.Interrompu", "Retraitement interrompu : {0} coup(s) restent « ???? ».", reste.ToString()))))
        If _penduleAvantRecalage Then tmrClock.Start()
        _penduleAvantRecalage = False
        Dim suite = _suiteRetraitement
        _suiteRetraitement = Nothing
        suite?.Invoke()
    End Sub

#End Region

#Region "Retraitement — renvoi d'un coup déjà entré"

    Private Function ReecrireCelluleRetraitement(coup As CoupMemorise, manche As Integer, nouveau As String) As Boolean
        Dim ancien = coup.Texte
        ' Column 2 holds White's move, column 3 Black's, and column 5 the status.
        Dim col As Integer = If(coup.Blanc, 2, 3)
        If coup.Ligne.SubItems.Count > col Then coup.Ligne.SubItems(col).Text = nouveau
        If coup.Ligne.SubItems.Count > 5 Then coup.Ligne.SubItems(5).Text = Traduction.Tr("retraitement.Retraite", "Retraité")
        coup.Ligne.BackColor = Color.Honeydew

        ' Text that already contains ":" is matched as is. Any other text is first converted to
        ' its file form.
        Dim ancienNotation = If(ancien.Contains(":"), ancien, FileAnnounceText(ancien))
        Dim prefixe = PrefixeCoupMat(coup.Numero)
        ' These lines find the block of the given game: from its "Game n" line to the line before
        ' the next higher game. If the game is never found, the search starts at the first line.
        Dim debut = 0, fin = _gameLines.Count - 1
        For i = 0 To _gameLines.Count - 1
            Dim ligne = _gameLines(i).Trim()
            Dim n As Integer
            If ligne.StartsWith("Game ", StringComparison.Ordinal) AndAlso Integer.TryParse(ligne.Substring(5).Trim(), n) Then
                If n = manche Then
                    debut = i
                ElseIf n > manche AndAlso i > debut Then
                    fin = i - 1
                    Exit For
                End If
            End If
        Next

        Dim changement = False
        If coup.Blanc Then
            ' La ligne du coup blanc peut être encore en attente en mémoire,
            ' tant que le coup noir n'est pas inscrit.
            Dim sub1 = prefixe & ancienNotation.PadRight(38)
            Dim nouvLigne = prefixe & nouveau.PadRight(38)
            ' A White line still waiting in memory is tried before the lines already written.
            If Not String.IsNullOrEmpty(_pendingWhiteLine) AndAlso _pendingWhiteLine.StartsWith(sub1) Then
                Dim ancienneLigne = _pendingWhiteLine
                _pendingWhiteLine = nouvLigne & _pendingWhiteLine.Substring(sub1.Length)
                ReporterDansInstantaneFinManche(ancienneLigne, _pendingWhiteLine, True)
                changement = True
            Else
                For i = debut To Math.Min(fin, _gameLines.Count - 1)
                    If _gameLines(i).StartsWith(sub1) Then
                        Dim ancienneLigne = _gameLines(i)
                        _gameLines(i) = nouvLigne & _gameLines(i).Substring(sub1.Length)
                        ReporterDansInstantaneFinManche(ancienneLigne, _gameLines(i), False)
                        changement = True
                        Exit For
                    End If
                Next
            End If
        Else
            For i = debut To Math.Min(fin, _gameLines.Count - 1)
                If _gameLines(i).StartsWith(prefixe) AndAlso _gameLines(i).EndsWith(ancienNotation) Then
                    Dim ancienneLigne = _gameLines(i)
                    ' Only the trailing Black notation is replaced. The start of the line,
                    ' including White's move, is kept.
                    _gameLines(i) = _gameLines(i).Substring(0, _gameLines(i).Length - ancienNotation.Length) & nouveau
                    ReporterDansInstantaneFinManche(ancienneLigne, _gameLines(i), False)
                    changement = True
                    Exit For
                End If
            Next
        End If

        ' The end-of-game snapshot cell is updated even when no file line matched.
        ReporterCelluleDansInstantaneFinManche(coup.Ligne, col, nouveau)

        ' The .mat file is rewritten and coup.Texte updated only if a line actually changed.
        If changement Then
            coup.Texte = nouveau
            WriteGameFile()
        End If
        Return changement
    End Function

    Private Sub ReporterDansInstantaneFinManche(avant As String, apres As String, ligneBlancEnAttente As Boolean)
        Dim instantane = _instantaneFinManche
        If instantane Is Nothing Then Exit Sub

        If ligneBlancEnAttente Then
            If String.Equals(instantane.LigneBlancEnAttente, avant, StringComparison.Ordinal) Then
                instantane.LigneBlancEnAttente = apres
            End If
        ElseIf instantane.LignesMat IsNot Nothing Then
            ' Only the first identical line in the snapshot is replaced.
            Dim index = instantane.LignesMat.IndexOf(avant)
            If index >= 0 Then instantane.LignesMat(index) = apres
        End If
    End Sub

    Private Sub ReporterCelluleDansInstantaneFinManche(ligne As ListViewItem, colonne As Integer, texte As String)
        Dim instantane = _instantaneFinManche
        If instantane Is Nothing OrElse instantane.DerniereLigne Is Nothing OrElse instantane.DerniereLigneTextes Is Nothing Then Exit Sub
        If ReferenceEquals(instantane.DerniereLigne, ligne) AndAlso colonne >= 0 AndAlso colonne < instantane.DerniereLigneTextes.Count Then
            instantane.DerniereLigneTextes(colonne) = texte
        End If
    End Sub

    ' Rétablit les trois lignes d'origine (en-tête, avant, après) du coup dans
    ' le .xgid des coups ; renvoie True si elles ont été rétablies.
    Private Function RestaurerXgidCoupLaisse(numero As Integer, blanc As Boolean, manche As Integer) As Boolean
        ' This header must be built exactly as in ReecrireLignesXgidRetraitement, since it is the
        ' dictionary key.
        Dim entete = String.Format("{0}) {1} — manche {2} — ", numero, If(blanc, "Blanc", "Noir"), manche)
        Dim mem As (Entete As String, Avant As String, Apres As String)
        If Not _xgidAvantRetraitement.TryGetValue(entete, mem) Then Return False
        Dim idx = -1
        ' The search goes backward, so the last line with this header is used.
        For i = _lignesXgidCoups.Count - 1 To 0 Step -1
            If _lignesXgidCoups(i).StartsWith(entete, StringComparison.Ordinal) Then
                idx = i
                Exit For
            End If
        Next
        ' The header must be followed by its "before" and "after" lines.
        If idx < 0 OrElse idx + 2 >= _lignesXgidCoups.Count Then Return False
        _lignesXgidCoups(idx) = mem.Entete
        _lignesXgidCoups(idx + 1) = mem.Avant
        _lignesXgidCoups(idx + 2) = mem.Apres
        ' The entry is removed so that a later processing stores the then-current lines as the new
        ' originals.
        _xgidAvantRetraitement.Remove(entete)
        Return True
    End Function

    ' Réécrit, pendant le retraitement du différé, les lignes XGID d'un coup
    ' (en-tête avec sa notation, dés et positions avant et après le coup)
    ' après avoir mémorisé les lignes d'origine, puis écrit le .xgid.
    Private Sub ReecrireLignesXgidRetraitement(numero As Integer, blanc As Boolean, manche As Integer,
            notation As String, de1 As Integer, de2 As Integer,
            positionAvant As String, positionApres As String)
        Try
            Dim entete = String.Format("{0}) {1} — manche {2} — ", numero, If(blanc, "Blanc", "Noir"), manche)
            Dim idx = -1
            For i = _lignesXgidCoups.Count - 1 To 0 Step -1
                If _lignesXgidCoups(i).StartsWith(entete, StringComparison.Ordinal) Then
                    idx = i
                    Exit For
                End If
            Next
            ' The lines are rewritten only when the header is followed by lines starting with the
            ' "before" and "after" prefixes.
            If idx < 0 OrElse idx + 2 >= _lignesXgidCoups.Count OrElse
                    _lignesXgidCoups(idx + 1).StartsWith(PrefixeAvantCoupXgid, StringComparison.Ordinal) = False OrElse
                    _lignesXgidCoups(idx + 2).StartsWith(PrefixeApresCoupXgid, StringComparison.Ordinal) = False Then
                Exit Sub
            End If
            ' Positions must be exactly 26 characters. A wrong-length "before" position keeps the
            ' old position but still updates the dice.
            If positionApres.Length <> LongueurPositionXgid Then Exit Sub
            Dim avant = LigneAvecDes(_lignesXgidCoups(idx + 1), de1, de2)
            If avant IsNot Nothing AndAlso positionAvant.Length = LongueurPositionXgid Then avant = LigneAvecPosition(avant, positionAvant)
            Dim apres = LigneAvecPosition(_lignesXgidCoups(idx + 2), positionApres)
            If avant Is Nothing OrElse apres Is Nothing Then Exit Sub
            ' Only the first version of the lines is stored, so processing a move again never
            ' overwrites the originals.
            If Not _xgidAvantRetraitement.ContainsKey(entete) Then
                _xgidAvantRetraitement(entete) = (_lignesXgidCoups(idx), _lignesXgidCoups(idx + 1), _lignesXgidCoups(idx + 2))
            End If
            _lignesXgidCoups(idx) = entete & notation
            _lignesXgidCoups(idx + 1) = avant
            _lignesXgidCoups(idx + 2) = apres
            EcrireFichierXgidCoups()
        Catch ex As Exception
        End Try
    End Sub

    Private Function EtatDepuisXgidRetraitement(xgid As String) As EtatJeu
        ' Position XGID convertie en état du plateau (dames claires et foncées,
        ' barre et sorties selon la couleur des blancs).
        Dim snap = SnapshotDepuisXgidBanc(xgid)
        If snap Is Nothing Then Return Nothing
        Dim etat As New EtatJeu
        For pt = 1 To 24
            Dim clairs = DamesXgid(snap, pt)
            etat.Clair(pt) = clairs.Item1
            etat.Fonce(pt) = clairs.Item2
        Next
        ' The bar and borne-off counts follow the colour White is displayed in: light when
        ' _blancEstClair is set, dark otherwise.
        etat.BarreClair = If(_blancEstClair, snap.BarWhite, snap.BarBlack)
        etat.BarreFoncee = If(_blancEstClair, snap.BarBlack, snap.BarWhite)
        etat.SortiesClair = If(_blancEstClair, snap.OffWhite, snap.OffBlack)
        etat.SortiesFoncee = If(_blancEstClair, snap.OffBlack, snap.OffWhite)
        Return etat
    End Function

    Private Sub AfficherPhotoRetraitement(coup As CoupDiffere)
        If _fenetrePhotoRetraitement Is Nothing OrElse _fenetrePhotoRetraitement.IsDisposed Then
            _imagePhotoRetraitement = New PictureBox() With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Black}
            _fenetrePhotoRetraitement = New Form() With {.Owner = Me, .ShowInTaskbar = False, .FormBorderStyle = FormBorderStyle.SizableToolWindow, .StartPosition = FormStartPosition.Manual, .Size = New Size(700, 450), .ControlBox = False}
            _fenetrePhotoRetraitement.Controls.Add(_imagePhotoRetraitement)
            Dim zone = Screen.FromControl(Me).WorkingArea
            _fenetrePhotoRetraitement.Location = New Point(Math.Max(zone.Left, zone.Right - 710), zone.Top + 20)
        End If
        Dim ancien = _imagePhotoRetraitement.Image
        _imagePhotoRetraitement.Image = _differe.ChargerPhoto(coup.FichierPhoto)
        ancien?.Dispose()
        ' The line number is shown 1-based. A missing photo is noted in the title instead of
        ' leaving the window empty.
        _fenetrePhotoRetraitement.Text = Traduction.Tr("retraitement.titrePhoto", "Photo du coup — {0}, ligne {1}{2}", NomJoueurCouleur(JoueurDepuisCouleurInterne(coup.JoueurAuTrait)), (coup.IndexLigne + 1).ToString(), If(_imagePhotoRetraitement.Image Is Nothing, " (photo indisponible)", ""))
        If Not _fenetrePhotoRetraitement.Visible Then _fenetrePhotoRetraitement.Show()
    End Sub

    Private Sub FermerPhotoRetraitement()
        If _fenetrePhotoRetraitement IsNot Nothing Then
            Try
                Dim ancien = _imagePhotoRetraitement?.Image
                If _imagePhotoRetraitement IsNot Nothing Then _imagePhotoRetraitement.Image = Nothing
                ancien?.Dispose()
                If Not _fenetrePhotoRetraitement.IsDisposed Then _fenetrePhotoRetraitement.Close()
            Catch
            End Try
            _fenetrePhotoRetraitement = Nothing
            _imagePhotoRetraitement = Nothing
        End If
    End Sub

#End Region

    ' Lignes du fichier de partie (.mat) et ligne du coup blanc en attente.

#Region "Fichier xgid coups "

    Private Const SuffixeFichierXgidCoups As String = ".xgid"
    ' Lignes du fichier .xgid des coups.

#End Region

End Class
