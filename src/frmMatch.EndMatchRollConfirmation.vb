' Records moves whose dice roll is uncertain during live entry, then at the end of the match asks
' the human to pick the roll shown on each photo, and rewrites the move list and the .xgid move
' lines to match. EnregistrerJetAConfirmer stores the last lvMoves row, a deduplicated list of
' roll options and the warp photo in _jetsAConfirmer. ConfirmerJetsFinDeMatch keeps only the
' entries whose cell text is unchanged and shows DemanderJetAConfirmer for each one. Each choice
' goes through AppliquerJetConfirme and ReecrireXgidJetConfirme. AccorderXgidSurMat then re-reads
' the saved .mat and aligns the dice in _lignesXgidCoups with it when the moves agree. Helpers for
' keyboard dice entry and for judging whether a tracking loss may come from the dice complete the
' file.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text.RegularExpressions
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Imports Femto.BackgammonTypes

Partial Public Class frmMatch
  Inherits Form

  ''' <summary>
  ''' Marks the "before the move" line that must directly follow each move header in
  ''' _lignesXgidCoups; both rewrite routines touch a header only when the next line starts with
  ''' this prefix.
  ''' </summary>
  Private Const PrefixeAvantCoupXgid As String = "    avant le coup : "
  Private Const QualiteJpegControleDecor As Integer = 80

  ''' <summary>Jets du match à confirmer (dé non lu, dé mal lu ou coup illégal). Mémorisés à l'inscription,
  ''' présentés en fin de match pour confirmation (on peut y choisir un jet autre que le choix par défaut).</summary>
  Private ReadOnly _jetsAConfirmer As List(Of JetAConfirmer)

  ''' <summary>Couleur dont la saisie des dés est active (Aucun = 0).</summary>
  Private _saisieDesCouleur As Integer

  ''' <summary>Code de touche pris pour le dé 1.</summary>
  Private Const ScanPave1ReponseVideau As Integer = 79

  ''' <summary>Clés « manche-coup-couleur » des tours joués par un coup illégal.</summary>
  Private ReadOnly _toursCoupIllegal As HashSet(Of String)

  ''' <summary>
  ''' Path of the saved .mat read by AccorderXgidSurMat, which does nothing when the path is empty
  ''' or the file is missing.
  ''' </summary>
  Private _saveFileName As String
  ''' <summary>
  ''' In-memory .xgid move log as header / "before the move" line pairs; the routines here edit it
  ''' in place and then persist it with EcrireFichierXgidCoups.
  ''' </summary>
  Private _lignesXgidCoups As List(Of String)

  ''' <summary>Les jeux candidats du meilleur jet et des autres jets, lorsque tous mènent à la même position
  ''' que le meilleur jeu ; Nothing sinon.</summary>
  Private Shared Function JeuxMemePositionParJet(meilleur As JeuCandidat,
                                                 autresJets As List(Of String),
                                                 jeuxParJet As Dictionary(Of String, (ClercQuiVaVoter As Integer,
                                                                                         JeuxPossibles As List(Of JeuCandidat)))) As List(Of JeuCandidat)

    ' Without a best game, a resulting state or any move there is no position to compare against.
    If meilleur Is Nothing OrElse meilleur.Etat Is Nothing OrElse meilleur.Coups.Count = 0 Then
      Return Nothing
    End If

    ' Positions are compared only by their state key, so two plays are "the same" exactly when
    ' their resulting states share this key.
    Dim cleEtat As String = meilleur.Etat.Cle
    Dim meme As Func(Of List(Of JeuCandidat), Boolean) = Function(jeux) jeux IsNot Nothing AndAlso
                                                                        jeux.Any(Function(jeu) jeu.Etat IsNot Nothing AndAlso jeu.Etat.Cle = cleEtat)

    Dim jeuxMeilleur As (ClercQuiVaVoter As Integer, JeuxPossibles As List(Of JeuCandidat))
    ' The best game's own roll, when the dictionary has it, must also list a play reaching that
    ' key; a missing entry for it is tolerated.
    If jeuxParJet.TryGetValue($"{meilleur.De1}-{meilleur.De2}", jeuxMeilleur) AndAlso Not meme(jeuxMeilleur.JeuxPossibles) Then
      Return Nothing
    End If

    ' The result starts with the best game, then holds one matching candidate per roll, in the
    ' order of autresJets. For example, other rolls {"5-1", "3-3"} that both reach the key give
    ' three candidates.
    Dim jets As New List(Of JeuCandidat)({meilleur})

    For Each autre As String In autresJets
      Dim autresJeux As (ClercQuiVaVoter As Integer, JeuxPossibles As List(Of JeuCandidat))
      If jeuxParJet.TryGetValue(autre, autresJeux) AndAlso meme(autresJeux.JeuxPossibles) Then
        jets.Add(autresJeux.JeuxPossibles.First(Function(jeu) jeu.Etat IsNot Nothing AndAlso jeu.Etat.Cle = cleEtat))
      Else
        ' A single roll that is missing, or has no play reaching the key, makes the whole result
        ' Nothing: callers get all rolls or none.
        Return Nothing
      End If
    Next

    Return jets

  End Function

  ''' <summary>
  ''' Called just after a move is inscribed. jeux(0) must be the inscribed play and the rest its
  ''' alternatives; coupIllegal switches the default choice to the first alternative.
  ''' </summary>
  Private Sub EnregistrerJetAConfirmer(warpFileName As String,
                                       couleurJoueur As Integer,
                                       jeux As List(Of JeuCandidat),
                                       Optional coupIllegal As Boolean = False)
    ' Every failure is swallowed, so recording an uncertain roll can never stop live entry.
    Try
      ' Fewer than two candidates leaves nothing to choose between, and an empty move list has no
      ' row to attach to.
      If jeux Is Nothing OrElse jeux.Count < 2 OrElse lvMoves.Items.Count = 0 Then
        Exit Sub
      End If

      Dim joueur As PlayerColor = JoueurDepuisCouleurInterne(couleurJoueur)
      Dim blanc As Boolean = joueur = PlayerColor.White
      ' Le coup inscrit est le dernier de la liste.
      Dim ligne As ListViewItem = lvMoves.Items(lvMoves.Items.Count - 1)
      Dim numero As Integer
      ' White's move sits in column 2 and Black's in column 3; the row's first cell holds the move
      ' number.
      Dim indexCellule As Integer = If(blanc, 2, 3)
      If ligne.SubItems.Count <= indexCellule OrElse Not Integer.TryParse(ligne.Text, numero) Then
        Exit Sub
      End If
      Dim texteInscrit As String = ligne.SubItems(indexCellule).Text

      ' The row reference and its current text are kept so the end-of-match pass can detect
      ' whether the cell was changed since.
      Dim aConfirmer As New JetAConfirmer() With {.Ligne = ligne,
                                                 .Blanc = blanc,
                                                 .Numero = numero,
                                                 .Manche = _match.CurrentGame,
                                                 .Joueur = joueur,
                                                 .TexteInscrit = texteInscrit,
                                                 .CoupIllegal = coupIllegal}

      ' Jets possibles, dédoublés : le jet inscrit d'abord, les autres ensuite.
      Dim dejaVus As New HashSet(Of String)
      Dim jetsPossibles As String
      For index As Integer = 0 To jeux.Count - 1
        Dim jeu = jeux(index)
        ' Dice are normalised high-first, so 4-6 and 6-4 both give key "64"; only the first play
        ' of each roll becomes an option.
        Dim de1 As Integer = Math.Max(jeu.De1, jeu.De2)
        Dim de2 As Integer = Math.Min(jeu.De1, jeu.De2)
        If dejaVus.Add($"{de1}{de2}") Then
          ' Option 0 reuses the inscribed cell text verbatim, so AppliquerJetConfirme can
          ' recognise it by plain string equality; alternatives are formatted by
          ' NotationJeuAConfirmer.
          aConfirmer.Options.Add((de1, de2, If(index = 0, texteInscrit, NotationJeuAConfirmer(jeu, de1, de2, joueur))))
        End If
      Next
      ' Deduplication can shrink the list, for example two plays both rolled 6-4 become one
      ' option, and then there is no choice left to offer.
      If aConfirmer.Options.Count < 2 Then
        Exit Sub
      End If
      ' For an illegal move the inscribed roll is the doubtful one, so the default becomes option
      ' 1, the first alternative roll.
      aConfirmer.IndexDefaut = If(coupIllegal, 1, 0)

      Try
        Using photo As Mat = LireWarp(warpFileName)
          If photo IsNot Nothing AndAlso Not photo.Empty Then
            ' The bitmap is made while the Mat is still alive; the entry owns it until
            ' ConfirmerJetsFinDeMatch disposes it.
            aConfirmer.Photo = BitmapConverter.ToBitmap(photo)
          End If
        End Using
      Catch ex As Exception
        ' La confirmation se fera sans photo plutôt que pas du tout.
      End Try

      _jetsAConfirmer.Add(aConfirmer)
      ' The row is tinted and its status cell flagged; AppliquerJetConfirme later switches both to
      ' the confirmed look.
      ligne.BackColor = Color.MistyRose
      If ligne.SubItems.Count > 5 Then
        ligne.SubItems(5).Text = Traduction.Tr("desAConfirmer.aVerifier", "Dé à vérifier")
      End If

      ' For example, options 64 and 54 give "64, 54", which is used in both the log and the status
      ' text.
      jetsPossibles = String.Join(", ", aConfirmer.Options.Select(Function(o) $"{o.De1}{o.De2}"))
      JournaliserEvenement($"Jet à confirmer : coup {numero} de {If(blanc, "Blanc", "Noir")}, manche {aConfirmer.Manche}, « {texteInscrit} » inscrit" &
                           If(coupIllegal, " (coup illégal ou dé mal lu)", "") &
                           $", jets possibles {jetsPossibles}.")
      If coupIllegal Then
        RefreshStatus(Traduction.Tr("desAConfirmer.etat.InscritIllegal",
                                    "Coup de {0} inscrit « {1} » : coup illégal ou dé mal lu (jets possibles : {2}) — jet à confirmer en fin de match.",
                                    NomJoueurCouleur(joueur), texteInscrit, jetsPossibles))
      Else
        RefreshStatus(Traduction.Tr("desAConfirmer.etat.Inscrit",
                                    "Coup de {0} inscrit « {1} » : position sûre, mais un dé n'est pas lu (jets possibles : {2}) — jet à confirmer en fin de match.",
                                    NomJoueurCouleur(joueur), texteInscrit, jetsPossibles))
      End If

    Catch ex As Exception
      ' Ce jet de confirmation est un filet de sécurité. Ne doit pas interférer avec la saisie.
    End Try

  End Sub

  ''' <summary>Notation d'un jeu candidat : les deux dés puis ses coups. P.ex.: "64: 6/4 5-4"</summary>
  Private Function NotationJeuAConfirmer(jeu As JeuCandidat, de1 As Integer, de2 As Integer, joueur As PlayerColor) As String

    Dim notation As New List(Of String)
    ' FormatMove formats according to the move manager's current player, so that player is
    ' switched temporarily; Finally restores it even if formatting throws.
    Dim joueurInitial As PlayerColor = _moveManager.CurrentPlayer
    Try
      _moveManager.SetCurrentPlayer(joueur)
      For Each coup In jeu.Coups
        notation.Add(FormatMove(NumeroPourMoveManager(coup.Source),
                                NumeroPourMoveManager(coup.Destination),
                                coup.Prise))
      Next
    Finally
      _moveManager.SetCurrentPlayer(joueurInitial)
    End Try
    ' For dice 6 and 4 the text starts "64: "; a play with no moves gives "64: Cannot Move".
    Return $"{de1}{de2}: {If(notation.Count = 0, "Cannot Move", String.Join(" ", notation))}"

  End Function

  ''' <summary>Présente en fin de match les jets à confirmer, un par un, avec leur photo.</summary>
  Private Sub ConfirmerJetsFinDeMatch()

    If _jetsAConfirmer.Count = 0 Then
      Exit Sub
    End If

    Try

      ' Les lignes encore d'actualité (elles auront pu être corrigées, écrasées ou réinscrites après coup).
      Dim aTraiter As New List(Of JetAConfirmer)
      ' An entry is kept only if its row is still in a ListView and its cell still holds exactly
      ' the recorded text; otherwise a later edit would be overwritten.
      For Each aConfirmer In _jetsAConfirmer
        Dim indexCellule As Integer = If(aConfirmer.Blanc, 2, 3)
        If aConfirmer.Ligne IsNot Nothing AndAlso aConfirmer.Ligne.ListView IsNot Nothing AndAlso
        aConfirmer.Ligne.SubItems.Count > indexCellule AndAlso
        String.Equals(aConfirmer.Ligne.SubItems(indexCellule).Text, aConfirmer.TexteInscrit, StringComparison.Ordinal) Then
          aTraiter.Add(aConfirmer)
        End If
      Next
      If aTraiter.Count = 0 Then
        Exit Sub
      End If

      ' A single notice gives the count before the per-move dialogs start.
      MessageBox.Show(Me,
                      Traduction.Tr("desAConfirmer.msgDebut",
                                    "{0} coup(s) ont été inscrits en direct avec un jet incertain (dé non lu, dé mal lu ou coup illégal) : la position est sûre, seul le jet est à confirmer.{1}{1}Pour chacun, la photo s'affiche : choisissez le jet visible sur la photo.",
                                    aTraiter.Count.ToString(), vbCrLf),
                      Traduction.Tr("desAConfirmer.titre", "Dés à confirmer"),
                      MessageBoxButtons.OK, MessageBoxIcon.Information)

      Dim rang As Integer = 0
      For Each aConfirmer In aTraiter
        rang += 1
        Dim choix As Integer = DemanderJetAConfirmer(aConfirmer, rang, aTraiter.Count)
        ' -1 means the human skipped: the row keeps its flag and its text.
        If choix < 0 Then
          JournaliserEvenement($"Fin de match, dé à confirmer {rang}/{aTraiter.Count} : coup {aConfirmer.Numero} de {If(aConfirmer.Blanc, "Blanc", "Noir")}, " &
                               $"manche {aConfirmer.Manche}, « {aConfirmer.TexteInscrit} » : « Passer », laissé tel quel.")
        Else
          JournaliserEvenement($"Fin de match, dé à confirmer {rang}/{aTraiter.Count} : coup {aConfirmer.Numero} de {If(aConfirmer.Blanc, "Blanc", "Noir")}, " &
                               $"manche {aConfirmer.Manche}, « {aConfirmer.TexteInscrit} » : jet validé « {aConfirmer.Options(choix).Texte} »" &
                               If(choix = aConfirmer.IndexDefaut, " (choix proposé par défaut).", " (autre que le choix par défaut)."))
          ' Each choice is applied at once, before the next dialog opens.
          AppliquerJetConfirme(aConfirmer, choix)
        End If
      Next

      ' Alignment with XG's .mat runs once, after all choices have been applied.
      AccorderXgidSurMat("confirmation des jets en fin de match")

    Catch ex As Exception
      ' Pas de confirmation : les jets restent tels qu'inscrits.
    Finally
      ' Libère les photos.
      For Each aLibere In _jetsAConfirmer
        ' The null-conditional call skips entries whose photo could not be loaded.
        CType(aLibere.Photo, Image)?.Dispose()
      Next
      _jetsAConfirmer.Clear()
    End Try

  End Sub

  ''' <summary>Validation par l'humain d'un dé à vérifier en fin de match.</summary>
  ''' <returns>L'index du jet retenu, ou -1 si l'humain passe.</returns>
  Private Function DemanderJetAConfirmer(e As JetAConfirmer, rang As Integer, total As Integer) As Integer

    ' Using disposes the dialog and its controls; the bitmap is detached first at the end, because
    ' it stays owned by the entry.
    Using dlg As New Form()
      dlg.Text = Traduction.Tr("desAConfirmer.titreFenetre",
                               "Dé à confirmer {0}/{1} — {2}, coup {3}, manche {4}",
                               rang.ToString(), total.ToString(), NomJoueurCouleur(e.Joueur), e.Numero.ToString(), e.Manche.ToString())
      dlg.StartPosition = FormStartPosition.CenterParent
      dlg.Size = New System.Drawing.Size(900, 700)
      dlg.MinimizeBox = False
      dlg.ShowInTaskbar = False
      dlg.FormBorderStyle = FormBorderStyle.Sizable

      ' Photo du warp, qui remplit la zone cliente au-dessus du bandeau ancré en bas.
      Dim picture As New PictureBox() With {
          .Dock = DockStyle.Fill,
          .SizeMode = PictureBoxSizeMode.Zoom,
          .BackColor = Color.Black,
          .Image = CType(e.Photo, Image)
      }

      ' Bandeau inférieur : sous-titre, choix des jets, boutons.
      Dim panneau As New Panel() With {.Dock = DockStyle.Bottom, .Height = 190, .Padding = New Padding(8)}

      Dim sousTitre As New Label()
      sousTitre.Dock = DockStyle.Top
      sousTitre.Height = 40
      ' The instruction text depends on whether the inscribed move was illegal, and a note is
      ' appended when no photo exists.
      sousTitre.Text = If(e.CoupIllegal,
                              Traduction.Tr("desAConfirmer.consigneIllegal",
                                            "Inscrit : « {0} », coup ILLÉGAL avec ces dés (XG le refusera). Si les dés de la photo montrent un autre jet, choisissez-le ; le jet légal est proposé par défaut.",
                                            e.TexteInscrit),
                              Traduction.Tr("desAConfirmer.consigne",
                                            "Inscrit : « {0} ». Tous ces jets mènent à la même position ; choisissez celui que montrent les dés sur la photo.",
                                            e.TexteInscrit)) &
          If(e.Photo Is Nothing, " " & Traduction.Tr("desAConfirmer.sansPhoto", "(photo indisponible)"), "")

      Dim choix As New ListBox() With {.Dock = DockStyle.Fill, .IntegralHeight = False}
      For Each [option] In e.Options
        choix.Items.Add([option].Texte)
      Next
      ' An out-of-range default index falls back to the first option.
      choix.SelectedIndex = If(e.IndexDefaut >= 0 AndAlso e.IndexDefaut < choix.Items.Count, e.IndexDefaut, 0)

      ' With right-to-left flow, the first button added (Validate) ends up at the right edge.
      Dim boutons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
      Dim btnValider As New Button() With {.Text = Traduction.Tr("desAConfirmer.btnValider", "Valider ce jet"),
                                       .DialogResult = DialogResult.OK, .AutoSize = True}
      Dim btnPasser As New Button() With {.Text = Traduction.Tr("desAConfirmer.btnPasser", "Passer"),
                                      .DialogResult = DialogResult.Cancel, .AutoSize = True}
      boutons.Controls.Add(btnValider)
      boutons.Controls.Add(btnPasser)

      panneau.Controls.Add(choix)
      panneau.Controls.Add(sousTitre)
      panneau.Controls.Add(boutons)
      ' The Fill list is brought to the front so it is docked last and takes only the space left
      ' by the top label and the bottom buttons.
      choix.BringToFront()

      dlg.Controls.Add(picture)
      dlg.Controls.Add(panneau)
      ' The same ordering lets the photo fill only the area above the bottom panel.
      picture.BringToFront()

      ' Enter validates the selection and Escape skips the move.
      dlg.AcceptButton = btnValider
      dlg.CancelButton = btnPasser

      ' Le double-clic valide le jet sélectionné, sans nécessiter un clic sur Valider.
      AddHandler choix.DoubleClick, Sub() dlg.DialogResult = DialogResult.OK

      Dim resultat As DialogResult = dlg.ShowDialog(Me)
      picture.Image = Nothing

      ' Cancel, the close box or no selection all end in the -1 skip result.
      If resultat = DialogResult.OK AndAlso choix.SelectedIndex >= 0 Then
        Return choix.SelectedIndex
      End If

      ' Sans jet validé : considéré comme un passage.
      Return -1

    End Using

  End Function

  ''' <summary>Applique au jet le choix de l'humain : si un jet autre que le jet inscrit est retenu, réinscrit
  ''' la cellule et la ligne XGID du coup, puis marque la ligne comme confirmée.</summary>
  Private Sub AppliquerJetConfirme(e As JetAConfirmer, choix As Integer)
    ' An index outside the options is ignored, leaving the row as it is.
    If choix < 0 OrElse choix >= e.Options.Count Then
      Exit Sub
    End If

    Dim [option] = e.Options(choix)
    ' Picking the inscribed text only marks the row as confirmed; any other option rewrites both
    ' the move cell and the .xgid lines.
    If Not String.Equals([option].Texte, e.TexteInscrit, StringComparison.Ordinal) Then
      ' Le jet retenu diffère de celui inscrit : réinscription.
      Dim coupMemorise As New CoupMemorise() With {.Joueur = e.Joueur, .Blanc = e.Blanc, .Numero = e.Numero,
                                                  .Texte = e.TexteInscrit, .Ligne = e.Ligne}
      ReecrireCelluleRetraitement(coupMemorise, e.Manche, [option].Texte)

      ReecrireXgidJetConfirme(e, [option].De1, [option].De2, [option].Texte)

      ' La clé du tour joué par un coup illégal suit le jet retenu.
      If e.CoupIllegal AndAlso e.Options.Count > 0 Then
        ' Option 0 is always the inscribed roll, so its illegal-move key is replaced by the chosen
        ' roll's key, but only if the old key was present.
        Dim perdant = e.Options(0)
        If _toursCoupIllegal.Remove(CleJetAuHasard(e.Manche, e.Numero, e.Blanc, perdant.De1, perdant.De2)) Then
          _toursCoupIllegal.Add(CleJetAuHasard(e.Manche, e.Numero, e.Blanc, [option].De1, [option].De2))
        End If
      End If

    End If

    ' The row is marked confirmed whether or not its text changed.
    e.Ligne.BackColor = Color.Honeydew
    If e.Ligne.SubItems.Count > 5 Then
      e.Ligne.SubItems(5).Text = Traduction.Tr("desAConfirmer.Confirme", "Dé confirmé")
    End If

  End Sub

  ''' <summary>Réécrit, dans le .xgid, l'en-tête du coup confirmé avec la notation retenue et sa ligne
  ''' « avant le coup » avec les dés retenus.</summary>
  Private Sub ReecrireXgidJetConfirme(e As JetAConfirmer, de1 As Integer, de2 As Integer, notation As String)
    Try
      ' Headers look like "12) Noir — manche 3 — " followed by the notation, so a prefix match
      ' finds the move whatever its old notation.
      Dim entete As String = $"{e.Numero}) {If(e.Blanc, "Blanc", "Noir")} — manche {e.Manche} — "
      Dim indexEntete As Integer = -1
      Dim ligneAvant As String
      ' The search runs backwards so that the latest header wins when the same move was logged
      ' more than once.
      For index As Integer = _lignesXgidCoups.Count - 1 To 0 Step -1
        If _lignesXgidCoups(index).StartsWith(entete, StringComparison.Ordinal) Then
          indexEntete = index
          Exit For
        End If
      Next
      ' The header must exist and be directly followed by its "before the move" line, otherwise
      ' nothing is changed and the failure is logged.
      If indexEntete < 0 OrElse indexEntete + 1 >= _lignesXgidCoups.Count OrElse
         Not _lignesXgidCoups(indexEntete + 1).StartsWith(PrefixeAvantCoupXgid, StringComparison.Ordinal) Then
        JournaliserEvenement($".xgid NON réécrit pour « {entete}{notation} » : en-tête introuvable " &
                             $"({_lignesXgidCoups.Count} ligne(s) en mémoire, en-tête à l'index {indexEntete}).")
        Exit Sub
      End If

      ' LigneAvecDes is tried first, with a direct swap of the dice field as fallback; if both
      ' fail, even the header is left alone, so the pair stays consistent.
      ligneAvant = LigneAvecDes(_lignesXgidCoups(indexEntete + 1), de1, de2)
      If ligneAvant Is Nothing Then
        ligneAvant = LigneXgidAvecDesDirect(_lignesXgidCoups(indexEntete + 1), de1, de2)
        JournaliserEvenement($".xgid : LigneAvecDes n'a pas réécrit « {_lignesXgidCoups(indexEntete + 1).Trim()} » " &
                             If(ligneAvant Is Nothing, "(repli impossible).", "(repli : dés remplacés directement)."))
      End If
      If ligneAvant Is Nothing Then
        Exit Sub
      End If

      ' Both lines are replaced in memory, then the whole file is written again.
      _lignesXgidCoups(indexEntete) = entete & notation
      _lignesXgidCoups(indexEntete + 1) = ligneAvant
      EcrireFichierXgidCoups()
      JournaliserEvenement($".xgid réécrit : « {entete}{notation} », « {ligneAvant.Trim()} ».")

    Catch ex As Exception
      ' Errors are logged instead of thrown, so a failed .xgid write does not stop the
      ' confirmation loop.
      JournaliserEvenement($".xgid NON réécrit (erreur) : {ex.Message}")
    End Try
  End Sub

  ''' <summary>Remplace directement les dés (5e champ) d'une ligne XGID.</summary>
  Private Shared Function LigneXgidAvecDesDirect(ligne As String, de1 As Integer, de2 As Integer) As String
    ' Dice outside 1 to 6, or an empty line, give Nothing so that callers can tell the rewrite
    ' failed.
    If String.IsNullOrEmpty(ligne) OrElse de1 < 1 OrElse de1 > 6 OrElse de2 < 1 OrElse de2 > 6 Then
      Return Nothing
    End If
    ' Only the text after the first XGID marker is split on ':'; the part before it is kept as is.
    Dim posMarque As Integer = ligne.IndexOf(MarqueXgid, StringComparison.Ordinal)
    If posMarque < 0 Then
      Return Nothing
    End If
    Dim champs As String() = ligne.Substring(posMarque + MarqueXgid.Length).Split(":"c)
    ' At least five fields are needed, because the dice sit in field index 4.
    If champs.Length < 5 Then
      Return Nothing
    End If
    ' Dice are written high-first, so 3 and 5 give "53"; the other fields are joined back
    ' unchanged.
    champs(4) = $"{Math.Max(de1, de2)}{Math.Min(de1, de2)}"
    Return ligne.Substring(0, posMarque + MarqueXgid.Length) & String.Join(":", champs)
  End Function

  ''' <summary>Réaccorde le .xgid au .mat de XG : pour chaque coup dont les dés diffèrent, les dés du .mat
  ''' remplacent ceux du .xgid si les déplacements sont les mêmes ; sinon l'écart est seulement journalisé.</summary>
  Private Sub AccorderXgidSurMat(origine As String)
    Try
      ' With no saved .mat or no logged moves there is nothing to align.
      If String.IsNullOrEmpty(_saveFileName) OrElse Not File.Exists(_saveFileName) OrElse
       _lignesXgidCoups Is Nothing OrElse _lignesXgidCoups.Count = 0 Then
        Exit Sub
      End If

      ' Cellules du .mat contenant des dés, par manche, numéro de coup et couleur.
      Dim desMatParCoup As New Dictionary(Of (Manche As Integer, Numero As Integer, Blanc As Boolean), String)
      ' Moves that come before any "Game n" line count as game 1.
      Dim mancheCourante As Integer = 1
      For Each mot As String In File.ReadAllLines(_saveFileName)
        Dim ligne As String = mot.Trim()

        Dim numeroManche As Integer
        ' A line such as "Game 2" switches the current game and carries no move.
        If ligne.StartsWith("Game ", StringComparison.Ordinal) AndAlso Integer.TryParse(ligne.Substring(5).Trim(), numeroManche) Then
          mancheCourante = numeroManche
          Continue For
        End If

        Dim numeroCoup As Match = _regexNumeroCoupMat.Match(mot)
        If Not numeroCoup.Success Then
          Continue For
        End If

        ' Lines without a move number, or whose columns cannot be split, are skipped.
        Dim couleurs = ColonnesLigneMat(mot)
        If Not couleurs.Succès Then
          Continue For
        End If

        Dim numero As Integer = Integer.Parse(numeroCoup.Groups(1).Value)
        ' Only cells holding dice are recorded; a later line with the same game, number and colour
        ' overwrites an earlier one.
        If _regexCelluleAvecDes.IsMatch(couleurs.Blanc) Then
          desMatParCoup((mancheCourante, numero, True)) = couleurs.Blanc
        End If
        If _regexCelluleAvecDes.IsMatch(couleurs.Noir) Then
          desMatParCoup((mancheCourante, numero, False)) = couleurs.Noir
        End If
      Next

      Dim corrections As New List(Of String)
      Dim ecarts As New List(Of String)

      ' The loop stops one line short because each header needs the line after it.
      For index As Integer = 0 To _lignesXgidCoups.Count - 2
        Dim entete As Match = _regexEnteteXgidCoup.Match(_lignesXgidCoups(index).TrimEnd())
        If entete.Success AndAlso _lignesXgidCoups(index + 1).StartsWith(PrefixeAvantCoupXgid, StringComparison.Ordinal) Then
          Dim numero As Integer = Integer.Parse(entete.Groups(1).Value)
          Dim blanc As Boolean = entete.Groups(2).Value = "Blanc"
          Dim manche As Integer = Integer.Parse(entete.Groups(3).Value)
          Dim notationXgid As String = entete.Groups(4).Value.Trim()
          Dim notationMat As String = Nothing
          ' Cells containing "????" are left out on both sides, since their dice are unknown.
          If desMatParCoup.TryGetValue((manche, numero, blanc), notationMat) AndAlso
             Not notationXgid.Contains("????") AndAlso Not notationMat.Contains("????") Then
            Dim celluleXgid As Match = _regexCelluleAvecDes.Match(notationXgid)
            Dim celluleMat As Match = _regexCelluleAvecDes.Match(notationMat)
            If celluleXgid.Success AndAlso celluleMat.Success Then
              Dim desXgid As (Integer, Integer) = DesDeNotation(notationXgid)
              Dim desMat As (Integer, Integer) = DesDeNotation(notationMat)
              ' Only moves whose dice actually differ are considered for correction.
              If desXgid.Item1 <> desMat.Item1 OrElse desXgid.Item2 <> desMat.Item2 Then
                Dim coup As String = $"{numero}) {If(blanc, "Blanc", "Noir")}, manche {manche}"
                ' Group 3 of the dice-cell pattern is compared with MemeNotation; different moves
                ' are only reported, never rewritten.
                If Not MemeNotation(celluleXgid.Groups(3).Value, celluleMat.Groups(3).Value) Then
                  ecarts.Add($"{coup} : .mat « {notationMat} », .xgid « {notationXgid} »")
                Else
                  Dim ligneAvant As String = LigneAvecDes(_lignesXgidCoups(index + 1), desMat.Item1, desMat.Item2)
                  If ligneAvant Is Nothing Then
                    ligneAvant = LigneXgidAvecDesDirect(_lignesXgidCoups(index + 1), desMat.Item1, desMat.Item2)
                  End If
                  If ligneAvant Is Nothing Then
                    ecarts.Add($"{coup} : « avant le coup » illisible, .xgid laissé « {notationXgid} »")
                  Else
                    ' The header takes the .mat notation as is, and the next line gets the .mat
                    ' dice, so both files agree on this move.
                    _lignesXgidCoups(index) = $"{numero}) {If(blanc, "Blanc", "Noir")} — manche {manche} — {notationMat}"
                    _lignesXgidCoups(index + 1) = ligneAvant
                    corrections.Add($"{coup} : « {notationXgid} » -> « {notationMat} »")
                  End If
                End If
              End If
            End If
          End If
        End If
      Next

      ' The file is rewritten only when at least one move changed; the log line is written if
      ' anything was corrected or reported.
      If corrections.Count > 0 Then
        EcrireFichierXgidCoups()
      End If
      If corrections.Count > 0 OrElse ecarts.Count > 0 Then
        JournaliserEvenement($".xgid accordé au .mat ({origine}) : {corrections.Count} coup(s) corrigé(s)" &
                             If(corrections.Count > 0, " — " & String.Join(" ; ", corrections), "") &
                             If(ecarts.Count > 0, $" ; {ecarts.Count} coup(s) aux déplacements différents, non touché(s) — " & String.Join(" ; ", ecarts), "") &
                             ".")
      End If

    Catch ex As Exception
      JournaliserEvenement($".xgid non accordé au .mat ({origine}) : {ex.Message}")
    End Try
  End Sub

  ''' <summary>La saisie des dés au clavier est active.</summary>
  Private ReadOnly Property SaisieDesClavierActive As Boolean
    Get
      ' A nonzero colour means keyboard dice entry is active for that side.
      Return _saisieDesCouleur <> 0
    End Get
  End Property

  ''' <summary>Valeur du dé (1 à 6) d'une touche du pavé numérique ou de la rangée des chiffres (0 = aucune).</summary>
  Private Shared Function ValeurToucheDe(scan As Integer, etendue As Boolean) As Integer
    ' Extended keys never count as a die.
    If etendue Then
      Return 0
    End If

    ' The mapping is 79→1, 80→2, 81→3, 75→4, 76→5, 77→6; codes 2 to 7 give scan−1, so 2→1 and 7→6;
    ' anything else gives 0.
    Select Case scan
      Case ScanPave1ReponseVideau
        Return 1
      Case 80
        Return 2
      Case 81
        Return 3
      Case 75
        Return 4
      Case 76
        Return 5
      Case 77
        Return 6
      Case 2 To 7
        Return scan - 1
      Case Else
        Return 0
    End Select
  End Function

  ''' <summary>Le décrochage peut venir des dés : dés illisibles, ou un autre jet que celui lu mène à une
  ''' position à deux écarts visibles au plus de la détection.</summary>
  Private Function EstDecrochageLieAuxDes(resultat As ResultatEtatApplicatif,
                                          couleurJoueur As Integer,
                                          desLus As List(Of Integer),
                                          ByRef texteJet As String) As Boolean

    ' The ByRef text is reset so that a False result never carries an old value.
    texteJet = ""
    Dim lus As List(Of Integer) = If(desLus, New List(Of Integer))
    ' A null list counts as empty, and only values from 1 to 6 count, so fewer than two readable
    ' dice are reported at once as "dés illisibles".
    Dim desEnregistrables As List(Of Integer) = lus.Where(Function(d) d >= 1 AndAlso d <= 6).ToList()

    If desEnregistrables.Count < 2 Then
      texteJet = "dés illisibles"
      Return True
    End If

    ' Without the start state and both detections there is nothing to compare, so the dice are not
    ' blamed.
    If resultat Is Nothing OrElse resultat.EtatDepart Is Nothing OrElse
   resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then
      Return False
    End If

    ' Écarts déjà calculés, par clé d'état.
    Dim ecartsParEtat As New Dictionary(Of String, Integer)
    For Each jet In JetsPossibles()
      ' The roll that was actually read, from the first two valid dice, is skipped; only
      ' alternative rolls are tested.
      If Not MemeJet(jet.Item1, jet.Item2, desEnregistrables(0), desEnregistrables(1)) Then
        Dim jeux As List(Of JeuCandidat) = JeuxLegaux(resultat.EtatDepart, couleurJoueur, jet.Item1, jet.Item2)
        Dim etats As New List(Of EtatJeu)
        ' A roll with no legal play leaves the position unchanged, so the start state is what gets
        ' measured.
        If jeux.Count = 0 Then
          etats.Add(resultat.EtatDepart)
        Else
          etats.AddRange(jeux.Select(Function(j) j.Etat))
        End If

        For Each etat As EtatJeu In etats
          Dim cle As String = etat.Cle()
          Dim ecart As Integer
          If Not ecartsParEtat.TryGetValue(cle, ecart) Then
            ecart = EcartVisible(etat, resultat.DetecteClair, resultat.DetecteFonce, couleurJoueur, Nothing, resultat.Inconnus, resultat.MasqueInconnus, False)
            ecartsParEtat(cle) = ecart
          End If
          ' The first state within two visible differences ends the search; for example, roll 3-5
          ' at one difference gives "53 à 1 écart(s)".
          If ecart <= 2 Then
            texteJet = $"{Math.Max(jet.Item1, jet.Item2)}{Math.Min(jet.Item1, jet.Item2)} à {ecart} écart(s)"
            Return True
          End If
        Next
      End If
    Next

    ' No alternative roll comes close enough to the detection, so the tracking loss is not put
    ' down to the dice.
    Return False

  End Function

End Class
