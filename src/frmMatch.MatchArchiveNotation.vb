Imports System.IO
Imports System.Text
Imports OpenCvSharp
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Private _coupsXgidAvantCapture As Integer
    Private _notationMoteurPhoto As String
    Private _dernierCoupAnalyse As CoupAnalyse
    Private ReadOnly _verrouArchive As Object
    Private ReadOnly _decisionsArchiveDiffusion As Dictionary(Of String, Boolean)
    Private _dernierWarpJournalise As String
    Private _notationNonCorrigee As Boolean
    Private _menuEnvoiMatchs As ToolStripMenuItem
    Private _separateurEnvoiMatchs As ToolStripSeparator

    ''' <summary>
    ''' Ajoute une ligne de journal à NomJournalMatch (dans le dossier de l'archive du match,
    ''' créé à la volée), préfixée de la date et l'heure. N'écrit rien pendant le banc d'essai,
    ''' sans fichier de sauvegarde du match, ni si l'archivage du match n'est pas autorisé
    ''' (voir <see cref="ArchiveMatchAutorisee"/>).
    ''' </summary>
    Private Sub JournaliserEvenement(texte As String)
        Try
            If _bancEssaiActif Then Return
            If String.IsNullOrEmpty(_saveFileName) Then Return
            If Not ArchiveMatchAutorisee() Then Return
            ' The same lock guards the photo log and the decision cache, so appends from
            ' different threads don't interleave.
            SyncLock _verrouArchive
                Dim journal As String = Path.Combine(DossierArchiveMatch(), NomJournalMatch)
                Dim contenu As New StringBuilder()
                ' The header is written only when the file is first created.
                If Not File.Exists(journal) Then
                    Dim versionAppli As String = If(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version?.ToString(), "?")
                    contenu.AppendLine(String.Format("# Journal du match {0} — Femto {1} ", NomArchiveMatchCourant(), versionAppli) & "(Release)")
                End If
                ' CRLF is replaced before LF, so no stray CR is left, and each event stays on
                ' one line.
                contenu.AppendLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} ; {1}", Date.Now, texte.Replace(vbCrLf, " ").Replace(vbLf, " ")))
                ' UTF-8 without a BOM, so appended chunks carry no byte-order mark.
                File.AppendAllText(journal, contenu.ToString(), New UTF8Encoding(False))
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Le dossier d'archive du match courant (sous <see cref="DossierRacineArchivesMatchs"/>, créé
    ''' à la volée), nommé d'après le fichier de sauvegarde. A la création, on y copie le profil de
    ''' calibration courant.
    ''' </summary>
    Private Function DossierArchiveMatch() As String
        Dim dossier As String = Path.Combine(DossierRacineArchivesMatchs(), NomArchiveMatchCourant())
        ' Existence is tested before creation, so the profile is copied only when the folder
        ' is first created.
        Dim nouvelArchive As Boolean = Not Directory.Exists(dossier)
        Directory.CreateDirectory(dossier)
        If nouvelArchive Then ArchiverProfilMatch(dossier)
        Return dossier
    End Function

    ''' <summary>
    ''' Copie le profil de calibration courant (et ses références : image de référence,
    ''' signature, statistiques, logo de référence) dans le dossier "Profil" de l'archive
    ''' du match — appelé une fois à la création.
    ''' </summary>
    Private Sub ArchiverProfilMatch(dossier As String)
        Try
            Dim fichierCsv As String = CalibrationProfileStore.GetCurrentProfilePath()
            If String.IsNullOrEmpty(fichierCsv) Then Return
            Dim dossierProfil As String = Path.Combine(dossier, "Profil")
            Directory.CreateDirectory(dossierProfil)
            Dim fichiers As New List(Of String) From {
                fichierCsv,
                ReferenceDecor.CheminImage(fichierCsv),
                ReferenceDecor.CheminSignature(fichierCsv),
                ReferenceDecor.CheminStatistiques(fichierCsv)
            }
            fichiers.Add(WarpCalibration.CheminReferenceLogo(fichierCsv))
            For Each fichier As String In fichiers
                If Not String.IsNullOrEmpty(fichier) AndAlso File.Exists(fichier) Then
                    File.Copy(fichier, Path.Combine(dossierProfil, Path.GetFileName(fichier)), True)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sauvegarde une copie du cliché redressé dans l'archive du match. L'écriture est faite sur
    ''' un thread séparé pour ne pas retenir la boucle de capture.
    ''' </summary>
    Private Sub ArchiverWarp(warp As Mat, warpFileName As String)
        If warp Is Nothing OrElse warp.Empty OrElse String.IsNullOrEmpty(warpFileName) OrElse Not ArchiveMatchAutorisee() Then Return
        Try
            ' The archive path is worked out on the calling thread, so the allow check and
            ' folder creation happen before the task starts.
            Dim cheminArchive As String = Path.Combine(DossierArchiveMatch(), Path.GetFileName(warpFileName))
            ' The task gets its own clone, so the caller keeps control of warp. The task
            ' disposes the clone when the write ends or fails.
            Dim copie As Mat = warp.Clone()
            Task.Run(Sub()
                         Try
                             Cv2.ImWrite(cheminArchive, copie)
                         Catch ex As Exception
                         Finally
                             copie.Dispose()
                         End Try
                     End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copie le fichier du cliché redressé dans l'archive du match.
    ''' </summary>
    Private Sub ArchiverWarpFichier(warpFileName As String)
        If String.IsNullOrEmpty(warpFileName) OrElse Not File.Exists(warpFileName) OrElse Not ArchiveMatchAutorisee() Then Return
        Try
            File.Copy(warpFileName, Path.Combine(DossierArchiveMatch(), Path.GetFileName(warpFileName)), True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inscrit dans le journal de l'archive la photo analysée (une seule ligne par cliché sans
    ''' statut) avec son statut, le numéro du coup, « inscrit / non inscrit » et, pour un coup
    ''' inscrit, la notation du moteur.
    ''' </summary>
    Private Sub JournaliserPhotoArchive(warpFileName As String, statut As String)
        If String.IsNullOrEmpty(warpFileName) OrElse Not ArchiveMatchAutorisee() Then Return
        ' A photo already logged, matched by name without regard to case, is skipped only when
        ' it has no status. A line with a status is always written.
        If String.Equals(warpFileName, _dernierWarpJournalise, StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrEmpty(statut) Then Return
        ' This is recorded before the write, so a failed append still suppresses the next
        ' duplicate with no status.
        _dernierWarpJournalise = warpFileName
        Try
            Dim inscrite As Boolean = Not String.IsNullOrEmpty(statut) AndAlso StatutsCoupEnregistre.Contains(statut)
            ' The move number is the count of moves before capture plus one.
            Dim numeroDuCoup As Integer = _coupsXgidAvantCapture + 1
            Dim ligne As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} ; {1} ; ", Date.Now, Path.GetFileName(warpFileName)) &
                $"statut={If(String.IsNullOrEmpty(statut), "-", statut)} ; coup {numeroDuCoup}" & If(inscrite, " (inscrit)", " (non inscrit)") &
                If(inscrite AndAlso Not String.IsNullOrEmpty(_notationMoteurPhoto), $" ; moteur={_notationMoteurPhoto}", "")
            SyncLock _verrouArchive
                File.AppendAllText(Path.Combine(DossierArchiveMatch(), NomJournalArchive), ligne & Environment.NewLine, New UTF8Encoding(False))
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copie dans l'archive du match le fichier de match et son fichier de coups
    ''' (<see cref="SuffixeFichierXgidCoups"/>).
    ''' </summary>
    Private Sub ArchiverFichiersMatch()
        If String.IsNullOrEmpty(_saveFileName) OrElse Not ArchiveMatchAutorisee() Then Return
        Try
            Dim dossier As String = DossierArchiveMatch()
            If File.Exists(_saveFileName) Then
                File.Copy(_saveFileName, Path.Combine(dossier, Path.GetFileName(_saveFileName)), True)
            End If
            ' The moves file sits next to the save file. For "match.mat" it is "match"
            ' followed by SuffixeFichierXgidCoups.
            Dim fichierCoups As String = Path.Combine(Path.GetDirectoryName(_saveFileName), Path.GetFileNameWithoutExtension(_saveFileName) & SuffixeFichierXgidCoups)
            If File.Exists(fichierCoups) Then
                File.Copy(fichierCoups, Path.Combine(dossier, Path.GetFileName(fichierCoups)), True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Le nom du dossier d'archive du match courant (sous-dossier de
    ''' <see cref="DossierRacineArchivesMatchs"/>), avec un nom de rechange daté si aucun fichier
    ''' de sauvegarde de match n'a été donné.</summary>
    Private Function NomArchiveMatchCourant() As String
        Dim nom As String
        If String.IsNullOrEmpty(_saveFileName) Then
            ' The fallback name carries the day's date, so unsaved sessions on different days
            ' go to different folders.
            nom = "SansMatch_" & Date.Now.ToString("yyyyMMdd")
        Else
            nom = Path.GetFileNameWithoutExtension(_saveFileName)
        End If
        ' Every character that is invalid in a file name becomes '_', so the result can be
        ' used as a folder name.
        For Each car As Char In Path.GetInvalidFileNameChars()
            nom = nom.Replace(car, "_"c)
        Next
        Return nom
    End Function

    ''' <summary>Les dossiers d'archive de match contenant des coups, hors matchs courts,
    ''' les plus récents en tête.</summary>
    Private Shared Function MatchsArchivesAvecCoups() As List(Of DirectoryInfo)
        Dim dossiers As New List(Of DirectoryInfo)
        Try
            Dim racine As String = DossierRacineArchivesMatchs()
            If Not Directory.Exists(racine) Then Return dossiers
            For Each dossier As DirectoryInfo In New DirectoryInfo(racine).GetDirectories()
                If ArchiveContientDesCoups(dossier) AndAlso Not EstMatchCourt(dossier) Then dossiers.Add(dossier)
            Next
        Catch ex As Exception
        End Try
        ' Newest first by last write time. The list is empty when the root folder is missing
        ' or unreadable.
        Return dossiers.OrderByDescending(Function(d) d.LastWriteTime).ToList()
    End Function

    ''' <summary>Vrai si ce match peut être archivé : son dossier d'archive existe déjà, ou moins
    ''' de cinq matchs avec coups sont archivés. La décision est mémorisée par nom d'archive ;
    ''' un refus est signalé dans la barre d'état.</summary>
    Private Function ArchiveMatchAutorisee() As Boolean
        Dim nomMatch As String = NomArchiveMatchCourant()
        ' An archive folder that already exists is always accepted, even when five other
        ' matches are archived. This check runs before the lock and the cache.
        If Directory.Exists(Path.Combine(DossierRacineArchivesMatchs(), nomMatch)) Then Return True
        Dim decision As Boolean
        SyncLock _verrouArchive
            ' The decision is cached per archive name. The folder scan and the refusal message
            ' therefore happen only once per match.
            If _decisionsArchiveDiffusion.TryGetValue(nomMatch, decision) Then Return decision
            ' Only archives with moves that are not short matches count towards the limit of
            ' 5.
            decision = (MatchsArchivesAvecCoups().Count < 5)
            _decisionsArchiveDiffusion(nomMatch) = decision
        End SyncLock
        If Not decision Then
            Dim message As String = Tr("frmMatch.etat.ArchiveMatchsPleine", "Archive des matchs pleine ({0}) : ce match n'est pas archivé. Menu Outils > « Envoyer des matchs à l'auteur… » pour faire de la place.", 5)
            Try
                ' This can be reached off the UI thread, so the status update is marshalled
                ' with BeginInvoke. It is skipped when the form has no handle yet.
                If Me.IsHandleCreated Then
                    If Me.InvokeRequired Then
                        Me.BeginInvoke(New Action(Sub() RefreshStatus(message)))
                    Else
                        RefreshStatus(message)
                    End If
                End If
            Catch
            End Try
        End If
        Return decision
    End Function

    ''' <summary>Ajoute l'entrée « Envoyer des matchs à l'auteur… », précédée d'un séparateur,
    ''' au menu Aide, juste après l'entrée de génération XGID.</summary>
    Private Sub InstallerMenuEnvoiMatchs()
        ' Repeat calls add nothing once the entry exists.
        If _menuEnvoiMatchs IsNot Nothing Then Return
        Try
            _menuEnvoiMatchs = New ToolStripMenuItem(Tr("frmMatch.menu.EnvoiMatchs", "Envoyer des matchs à l'auteur…"))
            AddHandler _menuEnvoiMatchs.Click, AddressOf MenuEnvoiMatchs_Click
            _separateurEnvoiMatchs = New ToolStripSeparator()
            Dim aide As ToolStripMenuItem = AideToolStripMenuItem
            Dim position As Integer = aide.DropDownItems.IndexOf(GenererXGIDToolStripMenuItem) + 1
            ' IndexOf returns -1 when the XGID entry is absent, which gives 0 here, so the
            ' entry is appended at the end instead.
            If position <= 0 Then position = aide.DropDownItems.Count
            aide.DropDownItems.Insert(position, _separateurEnvoiMatchs)
            aide.DropDownItems.Insert(position + 1, _menuEnvoiMatchs)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub EffacerArchivesFinDiffusion()
    End Sub

    Private Sub ReinitialiserCorrectionNotation()
        _dernierCoupAnalyse = Nothing
        _coupsMemorises(1) = Nothing
        _coupsMemorises(2) = Nothing
        _correctionNotationEnAttente = Nothing
        _coupDernierInscrit = Nothing
    End Sub

    ''' <summary>Mémorise les états avant/après du coup dont l'analyse vient de s'achever
    ''' (sauf pour une vérification de l'autre couleur ou au banc d'essai), si l'analyse est
    ''' complète, son statut enregistré, avec au moins un déplacement et deux dés.</summary>
    Private Sub MemoriserCoupAnalyse(couleurJoueur As Integer, etatAvant As EtatJeu, etatMoteur As EtatJeu, resultat As ResultatEtatApplicatif, ouverture As Boolean, verificationAutreCouleur As Boolean)
        ' Returning here keeps the previously stored analysis. A check of the other colour, or
        ' the test bench, does not discard it.
        If verificationAutreCouleur OrElse _bancEssaiActif Then Return
        ' Cleared before the checks, so an analysis that fails any check leaves nothing to
        ' attach.
        _dernierCoupAnalyse = Nothing
        Dim motif As String = ""
        If resultat Is Nothing OrElse etatAvant Is Nothing OrElse etatMoteur Is Nothing Then
            motif = "analyse incomplète"
        ElseIf Not StatutsCoupEnregistre.Contains(resultat.Statut) Then
            motif = $"statut {resultat.Statut}"
        ElseIf resultat.Coups Is Nothing OrElse resultat.Coups.Count = 0 Then
            motif = "aucun déplacement"
        ElseIf resultat.DesJoues Is Nothing OrElse resultat.DesJoues.Count < 2 Then
            motif = "moins de deux dés"
        End If
        If motif = "" Then
            ' Both states are cloned so that later changes to the board do not alter the
            ' memorised move.
            _dernierCoupAnalyse = New CoupAnalyse With {
                .Couleur = couleurJoueur,
                .EtatAvant = etatAvant.Cloner(),
                .EtatApres = etatMoteur.Cloner(),
                .De1 = resultat.DesJoues(0),
                .De2 = resultat.DesJoues(1),
                .Ouverture = ouverture,
                .Alternatives = resultat.AlternativesProches
            }
        End If
    End Sub

    ''' <summary>Rattache le dernier coup analysé à la ligne du coup qui vient d'être inscrite
    ''' dans la liste, si la couleur concorde.</summary>
    Private Sub AttacherCoupMemorise(isWhite As Boolean, texte As String)
        _coupDernierInscrit = Nothing
        Dim analyse As CoupAnalyse = _dernierCoupAnalyse
        ' The analysis is consumed even when it is not attached below. A colour mismatch
        ' simply drops it.
        _dernierCoupAnalyse = Nothing
        If analyse Is Nothing OrElse lvMoves.Items.Count = 0 Then Return
        Dim joueurPion As Femto.BackgammonTypes.PlayerColor = If(isWhite, Femto.BackgammonTypes.PlayerColor.White, Femto.BackgammonTypes.PlayerColor.Black)
        If CouleurInterne(joueurPion) <> analyse.Couleur Then Return
        ' Only one memorised move is kept per colour (index 1 or 2), and it replaces the
        ' previous one. The row is the last list item, the one just added.
        _coupsMemorises(analyse.Couleur) = New CoupMemorise With {
            .Analyse = analyse,
            .Joueur = joueurPion,
            .Blanc = isWhite,
            .Numero = _turnNumber,
            .Texte = texte,
            .Ligne = lvMoves.Items(lvMoves.Items.Count - 1)
        }
        _coupDernierInscrit = _coupsMemorises(analyse.Couleur)
    End Sub

    ''' <summary>
    ''' Pour chaque couleur dont les dames diffèrent entre l'état avant et après recalage,
    ''' reporte cette différence sur l'état après du coup mémorisé et cherche un jeu menant à cet
    ''' état. Si aucun jeu n'est trouvé, ou si le jeu trouvé diffère du coup mémorisé (dés ou
    ''' position), une correction de notation est mise en attente.
    ''' </summary>
    Private Sub PreparerCorrectionNotation(avantRecalage As EtatJeu, apresRecalage As EtatJeu, couleurJoueur As Integer)
        If avantRecalage Is Nothing OrElse apresRecalage Is Nothing OrElse _bancEssaiActif Then Return
        Try
            For couleurDerniereAnalyse As Integer = 1 To 2
                Dim damesDerniereAnalyse As Integer() = avantRecalage.Dames(couleurDerniereAnalyse)
                Dim damesRecalage As Integer() = apresRecalage.Dames(couleurDerniereAnalyse)
                ' Despite its name, this becomes True as soon as any point from 1 to 24
                ' differs for this colour between the two states.
                Dim memeCouleurDerniereAnalyse As Boolean = False
                For n As Integer = 1 To 24
                    If damesDerniereAnalyse(n) <> damesRecalage(n) Then
                        memeCouleurDerniereAnalyse = True
                        Exit For
                    End If
                Next
                If memeCouleurDerniereAnalyse Then
                    Dim analyseAvant As CoupMemorise = _coupsMemorises(couleurDerniereAnalyse)
                    If analyseAvant Is Nothing OrElse analyseAvant.Analyse Is Nothing Then Continue For
                    Dim etatApresSuppose As EtatJeu = analyseAvant.Analyse.EtatApres.Cloner()
                    Dim damesApresSuppose As Integer() = etatApresSuppose.Dames(couleurDerniereAnalyse)
                    Dim memeProlongement As Boolean = True
                    For n As Integer = 1 To 24
                        ' Shift the memorised after-state by the recalibration difference,
                        ' point by point. For example, if point 13 held 5 checkers before
                        ' recalibration and 4 after, the supposed after-state loses one
                        ' checker on 13. A negative count means the shifted position cannot
                        ' exist. In that case no play is searched, and a correction is queued
                        ' with no play.
                        damesApresSuppose(n) += damesRecalage(n) - damesDerniereAnalyse(n)
                        If damesApresSuppose(n) < 0 Then
                            memeProlongement = False
                        End If
                    Next
                    Dim prolongement As JeuCandidat = If(memeProlongement, TrouverJeuVers(analyseAvant.Analyse, couleurDerniereAnalyse, etatApresSuppose), Nothing)
                    ' TrouverJeuVers always sets De1 as the higher die, so the memorised dice
                    ' are compared as (max, min). A correction is queued when no play is
                    ' found, when the found play uses another roll, or when it ends on
                    ' different points than the memorised after-state. A later colour in the
                    ' loop overwrites an earlier one, so at most one correction is pending.
                    If prolongement Is Nothing OrElse prolongement.De1 <> Math.Max(analyseAvant.Analyse.De1, analyseAvant.Analyse.De2) OrElse prolongement.De2 <> Math.Min(analyseAvant.Analyse.De1, analyseAvant.Analyse.De2) OrElse Not MemeJeu(prolongement, analyseAvant.Analyse.EtatApres, couleurDerniereAnalyse) Then
                        _correctionNotationEnAttente = New CorrectionNotation With {
                            .Coup = analyseAvant,
                            .Jeu = prolongement
                        }
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Vrai si le jeu mène aux mêmes dames que l'état donné, pour la couleur
    ''' donnée.</summary>
    Private Shared Function MemeJeu(jeu As JeuCandidat, etat As EtatJeu, couleur As Integer) As Boolean
        ' Only points 1 to 24 are compared here. Unlike MemePositionCouleur, the bar and
        ' borne-off checkers are not checked.
        Dim damesJeu As Integer() = jeu.Etat.Dames(couleur)
        Dim damesEtat As Integer() = etat.Dames(couleur)
        For n As Integer = 1 To 24
            If damesJeu(n) <> damesEtat(n) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Recherche, parmi tous les tirages possibles (sans double pour une ouverture),
    ''' un jeu complet partant de l'état avant de l'analyse et menant à la position cible, en
    ''' préférant le tirage de l'analyse, puis les tirages simples, puis les doubles.</summary>
    Private Shared Function TrouverJeuVers(analyse As CoupAnalyse, couleur As Integer, cible As EtatJeu) As JeuCandidat
        Dim meilleur As JeuCandidat = Nothing
        Dim meilleurRegle As Integer = Integer.MaxValue
        Dim reglePourDeTireAuHasard As Integer
        Dim de1 As Integer = Math.Max(analyse.De1, analyse.De2)
        Dim de2 As Integer = Math.Min(analyse.De1, analyse.De2)
        ' Only adversaire <= joueur is tried, so each unordered roll is visited once, with
        ' joueur as the higher die. That gives 21 rolls, or 15 for an opening, where doubles
        ' are skipped.
        For joueur As Integer = 6 To 1 Step -1
            For adversaire As Integer = joueur To 1 Step -1
                If analyse.Ouverture AndAlso joueur = adversaire Then Continue For
                Dim de As List(Of Integer)
                If joueur <> adversaire Then
                    de = New List(Of Integer) From {joueur, adversaire}
                Else
                    de = New List(Of Integer)(Enumerable.Repeat(joueur, 4))
                End If
                Dim jeux As New Dictionary(Of String, JeuCandidat)
                EnumererJeux(analyse.EtatAvant, couleur, de, New List(Of CoupApplicatif), jeux, New HashSet(Of String))
                If jeux.Count = 0 Then Continue For
                ' Only candidates that use the largest number of dice count. If no die can be
                ' played at all (maxCoups = 0), this roll is skipped.
                Dim maxCoups As Integer = jeux.Values.Max(Function(c) c.Coups.Count)
                If maxCoups = 0 Then Continue For
                For Each cand As JeuCandidat In jeux.Values
                    If cand.Coups.Count <> maxCoups OrElse Not MemePositionCouleur(cand.Etat, cible, couleur) Then Continue For
                    ' Ranking: 0 for the analysed roll, 1 for any other non-double, 2 for a
                    ' double. Because the comparison is strict, the first candidate at a given
                    ' rank wins. The loops run from high dice down, so among non-doubles 65 is
                    ' kept before 64.
                    reglePourDeTireAuHasard = If(joueur = de1 AndAlso adversaire = de2, 0, If(joueur = adversaire, 2, 1))
                    If reglePourDeTireAuHasard < meilleurRegle Then
                        cand.De1 = joueur
                        cand.De2 = adversaire
                        meilleur = cand
                        meilleurRegle = reglePourDeTireAuHasard
                    End If
                Next
            Next
        Next
        Return meilleur
    End Function

    ''' <summary>Vrai si les deux états ont, pour la couleur donnée, la même barre, les mêmes
    ''' sorties et les mêmes dames.</summary>
    Private Shared Function MemePositionCouleur(a As EtatJeu, b As EtatJeu, couleur As Integer) As Boolean
        If a.Barre(couleur) <> b.Barre(couleur) OrElse a.Sorties(couleur) <> b.Sorties(couleur) Then Return False
        Dim damesA As Integer() = a.Dames(couleur)
        Dim damesB As Integer() = b.Dames(couleur)
        For n As Integer = 1 To 24
            If damesA(n) <> damesB(n) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Applique la correction de notation en attente, s'il y en a une. Sans jeu trouvé, la ligne
    ''' du coup passe en fond rose « À vérifier ». Sinon, la notation est recalculée, corrigée
    ''' dans la liste (fond jaune clair, « Corrigé ») et dans les lignes du fichier de match, qui
    ''' est réécrit. Renvoie le texte à afficher dans l'état (vide si rien n'a été fait).
    ''' </summary>
    Private Function AppliquerCorrectionNotationEnAttente() As String
        ' The pending correction is taken once and cleared. The "not corrected" flag is reset
        ' on every call, even when there is nothing to apply.
        Dim correction As CorrectionNotation = _correctionNotationEnAttente
        _correctionNotationEnAttente = Nothing
        _notationNonCorrigee = False
        If correction Is Nothing OrElse correction.Coup Is Nothing Then Return ""
        Dim coupCorrige As CoupMemorise = correction.Coup
        Dim quoi As String = NomJoueurCouleur(coupCorrige.Joueur)
        Try
            If correction.Jeu Is Nothing Then
                If coupCorrige.Ligne IsNot Nothing Then
                    coupCorrige.Ligne.BackColor = Color.MistyRose
                    If coupCorrige.Ligne.SubItems.Count > 5 Then coupCorrige.Ligne.SubItems(5).Text = Tr("correctionPosition.aVerifier", "À vérifier")
                End If
                _notationNonCorrigee = True
                Return " " & Tr("notation.NonCorrigee", "La notation de {0} (« {1} ») n'a pas pu être corrigée : ligne à vérifier.", quoi, coupCorrige.Texte)
            End If
            Dim jeu As JeuCandidat = correction.Jeu
            ' The move manager's current player is switched to the corrected move's player
            ' while the moves are formatted. The Finally block restores the previous player
            ' even if formatting throws.
            Dim joueurPourNotation As Femto.BackgammonTypes.PlayerColor = _moveManager.CurrentPlayer
            Dim coupsAffiches As New List(Of String)
            Try
                _moveManager.SetCurrentPlayer(coupCorrige.Joueur)
                For Each c As CoupApplicatif In jeu.Coups
                    coupsAffiches.Add(FormatMove(NumeroPourMoveManager(c.Source), NumeroPourMoveManager(c.Destination), c.Prise))
                Next
            Finally
                _moveManager.SetCurrentPlayer(joueurPourNotation)
            End Try
            ' Dice are written high then low. For example, a 3 and a 5 give "53: " followed by
            ' the moves.
            Dim nouveauTexte As String = Math.Max(jeu.De1, jeu.De2).ToString() & Math.Min(jeu.De1, jeu.De2).ToString() & ": " & String.Join(" ", coupsAffiches)
            Dim ancienTexte As String = coupCorrige.Texte
            If coupCorrige.Ligne IsNot Nothing Then
                ' The notation column is 2 for white and 3 for black, and column 5 holds the
                ' status. Every write checks SubItems.Count first.
                Dim indexNotation As Integer = If(coupCorrige.Blanc, 2, 3)
                If coupCorrige.Ligne.SubItems.Count > indexNotation Then coupCorrige.Ligne.SubItems(indexNotation).Text = nouveauTexte
                If coupCorrige.Ligne.SubItems.Count > 5 Then coupCorrige.Ligne.SubItems(5).Text = Tr("notation.Corrige", "Corrigé")
                coupCorrige.Ligne.BackColor = Color.LightYellow
            End If

            ' Correction de la ligne du fichier de match : ligne blanche en attente ou déjà écrite,
            ' ou fin de ligne pour les noirs.
            Dim prefixe As String = PrefixeCoupMat(coupCorrige.Numero)
            Dim corrige As Boolean = False
            If coupCorrige.Blanc Then
                ' A white line is the prefix plus the notation padded to 38 characters, with
                ' the black half after it. The old text is matched with the same padding, and
                ' everything after it is kept unchanged.
                Dim ancienneLigne As String = prefixe & ancienTexte.PadRight(38)
                Dim nouvelleLigne As String = prefixe & nouveauTexte.PadRight(38)
                ' The pending white line, not yet written, is tried first. Only then are the
                ' written lines searched, from the newest back.
                If Not String.IsNullOrEmpty(_pendingWhiteLine) AndAlso _pendingWhiteLine.StartsWith(ancienneLigne) Then
                    _pendingWhiteLine = nouvelleLigne & _pendingWhiteLine.Substring(ancienneLigne.Length)
                    corrige = True
                Else
                    For n As Integer = _gameLines.Count - 1 To 0 Step -1
                        If _gameLines(n).StartsWith(ancienneLigne) Then
                            _gameLines(n) = nouvelleLigne & _gameLines(n).Substring(ancienneLigne.Length)
                            corrige = True
                            Exit For
                        End If
                    Next
                End If
            Else
                For n As Integer = _gameLines.Count - 1 To 0 Step -1
                    ' On a black line the notation is the last part of the line, so it is
                    ' matched and replaced at the end.
                    If _gameLines(n).StartsWith(prefixe) AndAlso _gameLines(n).EndsWith(ancienTexte) Then
                        _gameLines(n) = _gameLines(n).Substring(0, _gameLines(n).Length - ancienTexte.Length) & nouveauTexte
                        corrige = True
                        Exit For
                    End If
                Next
            End If
            ' Texte is updated and the file rewritten only when a file line actually changed.
            ' The list row was already changed above either way.
            If corrige Then
                coupCorrige.Texte = nouveauTexte
                WriteGameFile()
            End If
            Return " " & Tr("notation.Corrigee", "Notation de {0} corrigée : « {1} » → « {2} ».", quoi, ancienTexte, nouveauTexte)
        Catch
            Return ""
        End Try
    End Function

    Private Sub tmrClock_Tick(sender As Object, e As EventArgs) Handles tmrClock.Tick
        If ModeManuelPur() Then
            tmrClock.Stop()
            Return
        End If
        If _sansPendule Then Exit Sub
        ' The delay is used up first. Main time only starts dropping once it reaches zero.
        If _delayRestant > 0 Then
            _delayRestant -= 1
            AfficherDelai()
            Exit Sub
        End If
        If _joueurActif = PlayerColor.White Then
            _tempsBlanc = _tempsBlanc.Subtract(TimeSpan.FromSeconds(1))
            ' Clamped at zero, so the display never goes negative. The end is triggered on the
            ' tick that reaches zero, and that call stops the timer.
            If _tempsBlanc < TimeSpan.Zero Then _tempsBlanc = TimeSpan.Zero
            ' "mm\:ss" shows only the minutes and seconds parts. Any hours part of the
            ' TimeSpan is not displayed.
            lblWhiteMain.Text = _tempsBlanc.ToString("mm\:ss")
            If _tempsBlanc = TimeSpan.Zero Then
                TerminerParTempsEcoule(PlayerColor.White)
            End If
        Else
            _tempsNoir = _tempsNoir.Subtract(TimeSpan.FromSeconds(1))
            If _tempsNoir < TimeSpan.Zero Then _tempsNoir = TimeSpan.Zero
            lblBlackMain.Text = _tempsNoir.ToString("mm\:ss")
            If _tempsNoir = TimeSpan.Zero Then
                TerminerParTempsEcoule(PlayerColor.Black)
            End If
        End If
    End Sub

    Private Sub TerminerParTempsEcoule(perdant As PlayerColor)
        tmrClock.Stop()
        ' Without an initialised match the clock simply stops and nothing is scored.
        If _matchInitialized Then
            Dim gagnant As PlayerColor = If(perdant = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
            Dim scoreGagnant As Integer = If(gagnant = PlayerColor.White, _match.Score1, _match.Score2)
            ' The winner gets the points still needed to reach the match length, and never
            ' less than 1. For example, in a match to 7 with the winner on 4, that is 3
            ' points.
            Dim points As Integer = Math.Max(_matchLength - scoreGagnant, 1)
            RefreshStatus(Tr("frmMatch.etat.TempsEcoulePourGagne", "Temps écoulé pour {0} : {1} gagne {2}", NomJoueurCouleur(perdant), NomJoueurCouleur(gagnant), Tr("frmMatch.etat.GagneLeMatch", "le match.")))
            If _moveManager IsNot Nothing Then
                ' Le dernier tour du perdant est inscrit avec un jet tiré au hasard et des
                ' déplacements « ???? ».
                _penduleEnPause = False
                _doubleurAutomatique = PlayerColor.Aucun
                _coupRefusePourCouleur = 0
                _forcerMeilleurJeuProchaineAnalyse = False
                _notationAvantDernierCoup = Nothing
                ' Next(1, 7) excludes 7, so each die is 1 to 6.
                Dim de1 As Integer = _aleaAbandon.Next(1, 7)
                Dim de2 As Integer = _aleaAbandon.Next(1, 7)
                Dim de As String = Math.Max(de1, de2).ToString() & Math.Min(de1, de2).ToString()
                ' The loser is made current before the turn is saved, so the random roll and
                ' the "????" moves are written as the loser's turn.
                _moveManager.SetCurrentPlayer(perdant)
                _currentTurnDice = de
                _currentTurnMoves.Clear()
                _currentTurnMoves.Add("????")
                MarquerJetTireAuHasard()
                SaveTurn()
            End If
            EndGameWithWinner(gagnant, points, False, Tr("frmMatch.victoire.TempsEcoule", "temps écoulé"))
        End If
    End Sub

    Private Sub AfficherDelai()
        If ModeManuelPur() OrElse _sansPendule Then
            lblWhiteDelay.Text = ""
            lblBlackDelay.Text = ""
            Return
        End If
        ' "ss" shows only the seconds part, so a delay of 75 seconds displays "15".
        Dim delai As String = TimeSpan.FromSeconds(_delayRestant).ToString("ss")
        If _joueurActif = PlayerColor.White Then
            lblWhiteDelay.Text = delai
            lblBlackDelay.Text = ""
        Else
            lblBlackDelay.Text = delai
            lblWhiteDelay.Text = ""
        End If
    End Sub

    Private Sub pbPause_Click(sender As Object, e As EventArgs) Handles pbPause.Click, lblPauseState.Click
        If ModeManuelPur() Then Return
        ' Three cases: a paused clock resumes, a running clock pauses, and a stopped clock
        ' that isn't paused only shows a message.
        If _penduleEnPause Then
            ReprendrePendule()
        ElseIf tmrClock.Enabled Then
            MettreEnPausePendule()
        Else
            RefreshStatus(Tr("frmMatch.etat.PenduleArretPasPausePossible", "Pendule à l'arrêt — pas de pause possible."))
        End If
    End Sub

    Private Sub MettreEnPausePendule()
        tmrClock.Stop()
        _penduleEnPause = True
        JournaliserEvenement("Pendule mise en pause.")
        _boutonPauseSurReprendre = True
        lblPauseState.Text = Tr("frmMatch.btnReprendre", "Reprendre")
        pbPause.Image = My.Resources.icnPlay
        RefreshStatus(Tr("frmMatch.etat.PendulePauseEspaceOuAppui", "Pendule en pause — Ctrl ou un appui sur la pendule pour reprendre."))
    End Sub

    Private Sub ReprendrePendule()
        _penduleEnPause = False
        JournaliserEvenement("Pendule relancée après la pause.")
        tmrClock.Start()
        AfficherBoutonPause()
        RefreshStatus(Tr("frmMatch.etat.PenduleRelancee", "Pendule relancée."))
    End Sub

End Class
