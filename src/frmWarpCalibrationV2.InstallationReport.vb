Imports OpenCvSharp.Extensions

''' <summary>
''' frmWarpCalibrationV2.vb
''' -----------------------------------------------------------------------------
''' Bilan de l'installation, adresse de la caméra et affichage de la photo source.
'''
''' CONTENU PRINCIPAL
'''  • AfficherBilanInstallation : bilan de l'étalonnage et étape à reprendre.
'''  • frmWarpCalibrationV2_FormClosed_Camera : désabonnement de la capture.
'''  • AfficherPhotoSource : photo source tournée + rectangles par défaut
'''    (avec remise à l'échelle sur NOUVELLE résolution).
'''  • ModuleCapture_AdressesCameraChangees / txtAdresse_Leave / _KeyDown.
''' </summary>
Partial Public Class frmWarpCalibrationV2
    Inherits System.Windows.Forms.Form

    ' =========================================================================
    '  DONNÉES D'ÉTAT
    ' =========================================================================

    ' -- Données ----------------------------------------------------------------
#Region "Données"

#End Region

    ' -- Alignement source : marge fixe -----------------------------------------
#Region "Alignement source : marge fixe du canevas"

#End Region

    ' ========================================================================
    '  AFFICHAGE SOURCE : images, canevas/zoom et défilement
    ' ========================================================================

    ' -- Affichage source : images/canevas/zoom/défilement ---------------------
#Region "Affichage source : images/canevas/zoom/défilement"

#End Region

    ' =========================================================================
    '  WORKFLOW GUIDE
    ' =========================================================================

    ' -- Workflow guide ---------------------------------------------------------
#Region "Workflow guide"

    '''' <summary>Correspondance mot du sujet → étape(s) à reprendre. Sert à
    '''' convertir le sujet d'un réglage (libellé du bilan) en numéro(s)
    '''' d'étape : la liste du bilan est ainsi directement actionnable.</summary>
    'Private Shared ReadOnly EtapesParMotDuSujet As (Motif As String, Etapes As Integer())()

#End Region

    ' -- Bilan installation : verdict trafic puis détail ------------------------
#Region "Bilan installation : verdict trafic puis détail"

    ''' <summary>Affiche le bilan de l'installation dans une fenêtre dédiée :
    ''' verdict, réglages en vert / orange / rouge, conseils, compte rendu
    ''' copiable et bouton vers l'étape à reprendre.</summary>
    Private Sub AfficherBilanInstallation(cadres As ControleCadres.Resultat,
                                          Optional cadresCorriges As Integer = -1)
        Dim texteBrut As String
        Dim conseilLu As String = ""
        ' The default of -1 means the frames were not checked, so no frame message is shown. 0
        ' means they were already well placed, and a positive count means they were corrected
        ' automatically.
        If cadresCorriges = 0 Then
            conseilLu = "Les cadres jaunes sont bien placés."
        ElseIf cadresCorriges > 0 Then
            conseilLu = $"Femto a lui-même ajusté les cadres jaunes ({cadresCorriges} petite(s) correction(s), déjà enregistrée(s)) : " &
                        "rien à faire de votre part."
        End If
        Dim lignes As List(Of BilanInstallation.Ligne)
        ' Any failure while straightening the photo or analysing it only shows a status and
        ' returns. No window opens and the verification is not marked as done.
        Try
            ' Échec informatif, jamais bloquant.
            Using warped = _warpEngine.CorrectPerspective(
                               CType(picSource.Image, Bitmap), _warpCalibration)
                Using warpedMat As OpenCvSharp.Mat = BitmapConverter.ToMat(warped)
                    lignes = BilanInstallation.Analyser(
                                _warpCalibration, warpedMat, _derniersResultatsZones,
                                cadres, picSource.Image.Width, picSource.Image.Height)
                End Using
            End Using
        Catch ex As Exception
            AfficherStatut("Bilan impossible : " & ex.Message)
            Return
        End Try
        Dim premiereEtape As Integer = 0
        Dim indispensable As Boolean = False
        ' The call fills premiereEtape (0 when no numbered step needs redoing) and indispensable
        ' (True when at least one line has level 2 or more).
        Dim reprise As String = TexteEtapesAReprendre(lignes, premiereEtape, indispensable)
        texteBrut = BilanInstallation.Texte(lignes,
                                     If(cadres Is Nothing, "", ControleCadres.Texte(cadres)))
        If conseilLu <> "" Then texteBrut = conseilLu & vbCrLf & vbCrLf & texteBrut
        ' Prepended after the frame message so that the steps to redo come first in the copied and
        ' saved report.
        If reprise <> "" Then texteBrut = reprise & vbCrLf & vbCrLf & texteBrut
        ' An empty name means the report was not saved; the footer label then says so instead of
        ' showing a path.
        Dim fichier As String = BilanInstallation.Enregistrer(texteBrut)
        Using dlg As New Form() With {
            .Text = "Vérification de l'étalonnage",
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(980, 640),
            .MinimizeBox = False,
            .ShowInTaskbar = False
        }
            Using txt As New RichTextBox() With {
                .Dock = DockStyle.Fill, .ReadOnly = True,
                .BackColor = Color.White, .Font = New Font("Segoe UI", 10),
                .DetectUrls = False, .BorderStyle = BorderStyle.None
            }
                Using enTete As New Panel() With {
                    .Dock = DockStyle.Bottom,
                    .Height = 44
                }
                    Using lblVerdict As New Label() With {
                        .AutoSize = False,
                        .Left = 10,
                        .Top = 12,
                        .Width = 700,
                        .Height = 22,
                        .Text = If(fichier = "",
                                   "Compte rendu non enregistré.",
                                   "Enregistré dans " & fichier)
                    }
                        Using btnCopier As New Button() With {
                            .Text = "Copier",
                            .Width = 100,
                            .Height = 28,
                            .Top = 8,
                            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
                        }
                            Using btnFermer As New Button() With {
                                .Text = "Fermer",
                                .Width = 100,
                                .Height = 28,
                                .Top = 8,
                                .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
                                .DialogResult = DialogResult.OK
                            }
                                enTete.Controls.AddRange({lblVerdict, btnCopier, btnFermer})

                                ' Bouton qui ferme le bilan et mène à l'étape proposée.
                                Dim btnReprise As Button = Nothing
                                ' The button exists only when a numbered step is proposed and the
                                ' step bar exists. It closes the window with Retry, which is the
                                ' only result that leads to that step.
                                If premiereEtape > 0 AndAlso _barreEtapes IsNot Nothing Then
                                    btnReprise = New Button() With {
                                        .Text = $"Aller à l'étape {premiereEtape} ({NomsEtapes(premiereEtape)}) →",
                                        .AutoSize = False,
                                        .Height = 30,
                                        .Top = 7,
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
                                        .DialogResult = DialogResult.Retry,
                                        .Font = New Font("Segoe UI", 9.5, FontStyle.Bold),
                                        .ForeColor = Color.White,
                                        .BackColor = Color.FromArgb(46, 139, 87),
                                        .FlatStyle = FlatStyle.Flat,
                                        .UseVisualStyleBackColor = False
                                    }
                                    btnReprise.FlatAppearance.BorderColor = Color.FromArgb(255, 214, 102)
                                    btnReprise.FlatAppearance.BorderSize = 2
                                    ' Here every line is only a suggestion, so the button gets the
                                    ' standard look and "facultatif" wording instead of the
                                    ' highlighted green one.
                                    If Not indispensable Then
                                        ' Lecture sûre déjà acquise : action utile mais vraiment facultative.
                                        btnReprise.Text = $"Reprendre l'étape {premiereEtape} ({NomsEtapes(premiereEtape)}) — facultatif"
                                        btnReprise.Font = New Font("Segoe UI", 9.5)
                                        btnReprise.FlatStyle = FlatStyle.Standard
                                        btnReprise.ForeColor = SystemColors.ControlText
                                        btnReprise.BackColor = SystemColors.Control
                                        btnReprise.UseVisualStyleBackColor = True
                                    End If
                                    ' The width is measured after the final text and font are
                                    ' chosen, plus 28 px of padding, so the label is never cut
                                    ' off.
                                    btnReprise.Width = TextRenderer.MeasureText(btnReprise.Text, btnReprise.Font).Width + 28
                                    enTete.Controls.Add(btnReprise)
                                    btnReprise.BringToFront()
                                End If

                                ' Verdict trop long : points de suspension, texte complet en info-bulle.
                                lblVerdict.AutoEllipsis = True
                                Dim infoVerdict As New ToolTip()
                                infoVerdict.SetToolTip(lblVerdict, lblVerdict.Text)

                                ' Boutons alignés à droite de l'en-tête, le verdict prend le reste.
                                Dim placerEnTete = Sub()
                                                       ' Buttons are laid out from the right: Fermer 10 px
                                                       ' from the edge, Copier 8 px to its left, and the
                                                       ' resume button 10 px further left. For a 964 px
                                                       ' header without that button, Fermer is at 854 and
                                                       ' Copier at 746, so the verdict gets 726 px. The
                                                       ' verdict is never narrower than 100 px.
                                                       btnFermer.Left = enTete.ClientSize.Width - btnFermer.Width - 10
                                                       btnCopier.Left = btnFermer.Left - btnCopier.Width - 8
                                                       Dim bordDroit As Integer = btnCopier.Left - 10
                                                       If btnReprise IsNot Nothing Then
                                                           btnReprise.Left = bordDroit - btnReprise.Width
                                                           bordDroit = btnReprise.Left - 10
                                                       End If
                                                       lblVerdict.Width = Math.Max(100, bordDroit - lblVerdict.Left)
                                                   End Sub
                                ' Runs now, again on every resize, and again once shown, because
                                ' the header's client width is only final after the window is
                                ' displayed.
                                placerEnTete()
                                AddHandler enTete.Resize, Sub() placerEnTete()

                                ' The filled box is added before the bottom panel. Docking then
                                ' reserves the panel's strip first and the box fills what is left
                                ' instead of sitting under the panel.
                                dlg.Controls.Add(txt)
                                dlg.Controls.Add(enTete)
                                ' Enter and Escape both close with OK, so neither one triggers the
                                ' step change.
                                dlg.AcceptButton = btnFermer
                                dlg.CancelButton = btnFermer

                                ' Le bouton Copier place le compte rendu brut dans le presse-papiers.
                                AddHandler btnCopier.Click, Sub()
                                                                ' Copies the full plain text, including the steps to
                                                                ' redo and the frame message placed in front of it.
                                                                Clipboard.SetText(texteBrut)
                                                            End Sub

                                AddHandler dlg.Shown, Sub()
                                                          placerEnTete()
                                                          infoVerdict.SetToolTip(lblVerdict, lblVerdict.Text)
                                                      End Sub

                                ' Mono : une boîte remplie de plusieurs polices avant d'avoir sa poignée plante
                                ' à la création de celle-ci (Line.RecalculateLine) ; elle est donc créée avant.
                                Dim poigneeBoite As IntPtr = txt.Handle
                                RemplirBilan(txt, lignes, conseilLu, reprise, indispensable)
                                ' Any way of closing other than the resume button cancels the
                                ' proposed step.
                                If dlg.ShowDialog(Me) <> DialogResult.Retry Then premiereEtape = 0
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
        ' Level 0 or less means everything passed, 1 means suggestions only, and 2 or more means a
        ' required adjustment remains.
        Dim niveau As Integer = BilanInstallation.NiveauGlobal(lignes)
        AfficherStatut(If(niveau <= 0, "Étalonnage réussi : vous pouvez cliquer sur « Enregistrer et terminer » (étape 9).",
                          If(niveau = 1, "Étalonnage réussi : vous pouvez enregistrer (étape 9) ; " &
                             "les suggestions du bilan sont facultatives.",
                             "Presque terminé : un petit réglage reste à faire, voir le bilan.")))
        ' Le bilan passé, il ne faut plus faire « vérifier » : la touche suivante est enregistrer.
        _verificationFaite = True
        ' Must run after the flag is set, so the step numbering reflects that verification is
        ' done.
        RafraichirNumerosEtapes()
        ' An explicit choice in the report takes priority. Otherwise, only from step 8, with
        ' everything passed, the form moves to step 9, and the message is shown only if that move
        ' succeeded.
        If premiereEtape > 0 Then
            ' L'usager a choisi dans le bilan de reprendre l'étape proposée.
            AllerEtape(premiereEtape, True)
        ElseIf _barreEtapes IsNot Nothing AndAlso _etape = 8 AndAlso
               niveau <= 0 AndAlso AllerEtape(9, False) Then
            ' Tout est passé : on propose directement l'enregistrement.
            AfficherStatut("Bravo, l'étalonnage est réussi : cliquez sur " &
                           "« Enregistrer et terminer » pour enregistrer le profil.")
        End If
    End Sub

    ''' <summary>Détermine la ou les étapes associées au sujet d'une ligne du
    ''' bilan (correspondance mot du sujet ↔ étape). Une ligne sans étape
    ''' identifiable renvoie un ensemble vide.</summary>
    Private Shared Function EtapesDuSujet(ligne As BilanInstallation.Ligne) As HashSet(Of Integer)
        Dim res As New HashSet(Of Integer)
        ' Typographic and straight apostrophes both split, so "l’éclairage" yields "éclairage". A
        ' missing subject gives no words and an empty set.
        Dim mots = If(ligne.Sujet, "").ToLowerInvariant().
            Split({" "c, "'"c, "’"c, ","c, ";"c, ":"c, "("c, ")"c, "/"c, "-"c, "."c},
                   StringSplitOptions.RemoveEmptyEntries)
        For Each mot In mots
            For Each regle In EtapesParMotDuSujet
                ' « dé » et « dés » exigent le mot exact ; les autres motifs, un début de mot.
                Dim correspond As Boolean
                ' A prefix match on "dé" would also catch words such as "défaut" or "détection",
                ' so these two patterns need the whole word.
                If regle.Motif = "dé" OrElse regle.Motif = "dés" Then
                    correspond = (mot = regle.Motif)
                Else
                    correspond = mot.StartsWith(regle.Motif)
                End If
                If correspond Then
                    ' The set absorbs steps given by several words or rules.
                    For Each n In regle.Etapes : res.Add(n) : Next
                End If
            Next
        Next
        ' Un réglage indispensable de l'étape 3 fait aussi reprendre l'étape 2.
        If res.Contains(3) AndAlso ligne.Niveau >= 2 Then res.Add(2)
        Return res
    End Function

    ''' <summary>Écrit dans le bilan les réglages réussis, les réglages à revoir
    ''' ou suggérés avec leurs conseils, puis ceux qui n'ont pas été mesurés.</summary>
    Private Shared Sub RemplirBilanRassurant(lignes As List(Of BilanInstallation.Ligne),
                                              ajouter As Action(Of String, Font, Color, Color),
                                              gras As Font, normal As Font, italique As Font,
                                              vertFemto As Color)
        Dim fondClair As Color = Color.White
        Dim encreDeBase As Color = Color.Black
        ' Level 0 means read correctly. Level 1 or more means to redo or suggested. Any other
        ' value below 1 means not measured.
        Dim lus = lignes.Where(Function(l) l.Niveau = 0).Select(Function(l) l.Sujet).ToList()
        Dim ennoncesDouteux = lignes.Where(Function(l) l.Niveau >= 1).
            OrderByDescending(Function(l) l.Niveau).ToList()
        Dim nonMesures = lignes.Where(Function(l) l.Niveau <> 0 AndAlso l.Niveau < 1).
            Select(Function(l) l.Sujet).ToList()

        ' La couleur verte est utilisée uniquement pour confirmer ce qui va bien.
        If lus.Count > 0 Then
            ajouter(" Réussi ", gras, encreDeBase, Color.FromArgb(200, 235, 200))
            ajouter("  " & String.Join(", ", lus) & "." & vbCrLf & vbCrLf, normal, vertFemto, fondClair)
        End If
        If ennoncesDouteux.Count > 0 Then
            ' The heading says "À revoir" as soon as one line has level 2, even when the others
            ' are only suggestions.
            ajouter.Invoke(If(ennoncesDouteux.Any(Function(l) l.Niveau >= 2), "À revoir :", "Suggestions (facultatives) :") & vbCrLf,
                           gras, encreDeBase, fondClair)

            For Each s In ennoncesDouteux
                Dim grave = s.Niveau >= 2

                ajouter.Invoke(If(grave, " À refaire ", " Suggestion "), gras,
                    encreDeBase,
                    If(grave, Color.FromArgb(250, 200, 190), Color.FromArgb(255, 228, 185)))

                ajouter.Invoke($"  {s.Sujet} : ", gras, encreDeBase, fondClair)
                ' Falls back to the details when the line has no short result.
                ajouter.Invoke(If(s.Resultat <> "", s.Resultat, s.Details) & vbCrLf, normal, encreDeBase, fondClair)

                If s.Conseil <> "" Then _
                    ajouter("      → " & s.Conseil & vbCrLf, italique, Color.FromArgb(60, 60, 140), fondClair)
                ajouter(vbCrLf, normal, encreDeBase, fondClair)
            Next
        End If
        If nonMesures.Count > 0 Then ajouter("Non mesuré cette fois (sans conséquence) : " & String.Join(", ", nonMesures) & "." & vbCrLf & vbCrLf, italique, Color.Gray, fondClair)

        ajouter("Le détail technique est dans le compte rendu (bouton « Copier ») : " &
                "utile seulement si vous voulez l'envoyer à l'auteur de Femto." & vbCrLf, italique, Color.Gray, fondClair)
    End Sub

    ''' <summary>Écrit le bilan dans la boîte : verdict global, ce qu'il reste
    ''' à faire, message sur les cadres jaunes, puis le détail des réglages.</summary>
    Private Shared Sub RemplirBilan(boite As RichTextBox, lignes As List(Of BilanInstallation.Ligne),
                                    Optional annonce As String = "",
                                    Optional reprise As String = "",
                                    Optional repriseIndispensable As Boolean = True)
        Dim gras As New Font("Segoe UI", 10, FontStyle.Bold)
        Dim normal As New Font("Segoe UI", 10)
        Dim italique As New Font("Segoe UI", 9.5, FontStyle.Italic)
        Dim titre As New Font("Segoe UI", 13, FontStyle.Bold)
        ' The box keeps using the fonts it was given while it shows the text, so they are released
        ' with it.
        AddHandler boite.Disposed, Sub() Array.ForEach({gras, normal, italique, titre}, Sub(police) police.Dispose())

        Dim vertFemto As Color = Color.FromArgb(25, 100, 55)

        ' AppendText leaves the caret at the end, so the styles set just before it apply to the
        ' piece being appended.
        Dim afficher As New Action(Of String, Font, Color, Color)(
            Sub(txt, fnt, couleur, fond)
                boite.SelectionFont = fnt
                boite.SelectionColor = couleur
                boite.SelectionBackColor = fond
                boite.AppendText(txt)
            End Sub)

        ' Accueil selon le niveau global du bilan.
        Dim niveau As Integer = BilanInstallation.NiveauGlobal(lignes)
        If niveau <= 0 Then
            afficher("✓ Bravo, l'étalonnage est réussi : vous pouvez jouer." & vbCrLf & vbCrLf,
                     titre, vertFemto, Color.White)
        ElseIf niveau = 1 Then
            afficher("✓ Étalonnage réussi : vous pouvez jouer." & vbCrLf,
                     titre, vertFemto, Color.White)
            afficher("Quelques suggestions facultatives plus bas, si vous voulez aller encore plus loin." & vbCrLf & vbCrLf, normal, Color.Black, Color.White)
        Else
            afficher("Presque terminé !" & vbCrLf, titre, Color.FromArgb(150, 90, 0), Color.White)
            afficher("La plus grande partie de l'étalonnage est réussie ; il reste un petit réglage avant de jouer, expliqué ci-dessous." & vbCrLf & vbCrLf, normal, Color.Black, Color.White)
        End If

        ' Ce qu'il reste à faire, sur bandeau coloré quand c'est indispensable.
        If reprise <> "" Then
            If repriseIndispensable Then
                afficher(reprise & vbCrLf & vbCrLf, gras, Color.FromArgb(150, 30, 30),
                         Color.FromArgb(255, 245, 210))
            Else
                afficher(reprise & vbCrLf & vbCrLf, normal, Color.FromArgb(40, 60, 120),
                         Color.White)
            End If
        End If

        ' Message sur les cadres jaunes, le cas échéant.
        If annonce <> "" Then afficher(annonce & vbCrLf & vbCrLf, italique, Color.FromArgb(25, 70, 45),
                                       Color.White)

        RemplirBilanRassurant(lignes, afficher, gras, normal, italique, vertFemto)

        ' Returns to the top, because appending leaves the view at the last line.
        boite.SelectionStart = 0
        boite.ScrollToCaret()
    End Sub

    ''' <summary>Phrase indiquant les étapes à reprendre d'après le bilan, dans
    ''' l'ordre recommandé. premiereEtape reçoit la première étape (1 ou plus)
    ''' à reprendre, indispensable indique un réglage obligatoire. Renvoie ""
    ''' si rien n'est à reprendre.</summary>
    Private Function TexteEtapesAReprendre(lignes As List(Of BilanInstallation.Ligne), ByRef premiereEtape As Integer, ByRef indispensable As Boolean) As String
        premiereEtape = 0
        indispensable = False
        If lignes Is Nothing Then Return ""

        Dim etapes As New SortedSet(Of Integer)
        Dim sujetsSansEtape As New List(Of String)
        Dim sujetsMateriel As New List(Of String)
        For Each ligne In lignes
            ' Lines read correctly and lines not measured never ask for a step.
            If ligne.Niveau < 1 Then Continue For
            If ligne.Niveau >= 2 Then indispensable = True
            If ConseilDeMateriel(ligne.Conseil) Then sujetsMateriel.Add(ligne.Sujet)
            Dim sujetEtapes = EtapesDuSujet(ligne)
            If sujetEtapes.Count = 0 Then sujetsSansEtape.Add(ligne.Sujet)
            For Each e In sujetEtapes : etapes.Add(e) : Next
        Next
        ' Si aucune étape n'est à reprendre, rien à ajouter au bilan.
        If etapes.Count = 0 AndAlso sujetsSansEtape.Count = 0 Then Return ""

        ' Liste des actions dans l'ordre recommandé : l'éclairage d'abord,
        ' puis les étapes dans l'ordre.
        Dim actions As New List(Of String)
        ' Step 0 stands for the lamp. It is listed first as an action but is not a numbered step,
        ' so it can never become premiereEtape.
        If etapes.Contains(0) Then _
            actions.Add("ajustez d'abord la lampe (un peu plus loin ou de biais) et reprenez une photo")
        ' The sorted set gives steps in ascending order, so the first entry is the earliest step.
        ' For example, {0, 2, 3} gives the lamp action, then steps 2 and 3, and premiereEtape = 2.
        Dim repriseEtapes = etapes.Where(Function(n) n >= 1).ToList()
        If repriseEtapes.Count > 0 Then
            premiereEtape = repriseEtapes(0)
            actions.Add("reprenez " &
                String.Join(", ", repriseEtapes.Select(
                    Function(n) $"l'étape {n} ({NomsEtapes(n)})")))
        End If
        If sujetsSansEtape.Count > 0 Then _
            actions.Add("suivez le conseil donné pour : " &
                String.Join(", ", sujetsSansEtape))

        Dim texte As String
        ' Redone steps always end with step 8 so that verification is run again.
        If indispensable Then
            texte = "Ce qu'il reste à faire : " & String.Join(", puis ", actions) &
                $", et terminez par l'étape {8} ({NomsEtapes(8)}). " &
                "Ce sont des réglages courants : le bouton en bas de la fenêtre vous y mène."
        Else
            texte = "Si vous voulez une lecture encore plus sûre (facultatif) : " & String.Join(", puis ", actions) &
                $", puis l'étape {8} ({NomsEtapes(8)})."
        End If
        If sujetsMateriel.Count > 0 Then texte &= " Inutile de changer de matériel" &
                If(indispensable, " pour l'instant : essayez d'abord ces étapes.", " : gardez le vôtre tant que Femto le lit bien pendant vos parties.")
        Return texte
    End Function

    ''' <summary>Vrai si le conseil du bilan propose de changer de matériel
    ''' (d'autres dés, un autre jeu de dames, une autre couleur).</summary>
    Private Shared Function ConseilDeMateriel(conseil As String) As Boolean
        ' Detection works by substring on the lowercased advice text, so rewording that advice
        ' changes the result.
        Dim c = If(conseil, "").ToLowerInvariant()

        Return c.Contains("prenez des dés") OrElse
               c.Contains("prenez un jeu") OrElse
               c.Contains("jeu de dames") OrElse
               c.Contains("autres dés") OrElse
               c.Contains("d'autres dames") OrElse
               c.Contains("d'une autre couleur")
    End Function

#End Region

    ' ========================================================================
    '  CAPTURE CAMÉRA ET ADRESSE IP
    ' ========================================================================

    ' -- Capture caméra ---------------------------------------------------------
#Region "Capture caméra"

    ''' <summary>Reporte dans l'étalonnage et la zone de saisie les nouvelles
    ''' adresses de la caméra.</summary>
    Private Sub ModuleCapture_AdressesCameraChangees(ByVal texteAdresses As String)

        ' Evite de modifier l'interface quand la fenêtre est fermée.
        If IsDisposed Then Return

        ' Repasse sur le thread de l'interface.
        If InvokeRequired Then
            ' The call is posted, not awaited. When it runs on the interface thread, the
            ' IsDisposed check is made again.
            BeginInvoke(New Action(Of String)(AddressOf ModuleCapture_AdressesCameraChangees), texteAdresses)
            Return
        End If

        ' Conserve la nouvelle adresse.
        _warpCalibration.CameraIpWebcamUrl = texteAdresses
        txtAdresse.Text = texteAdresses

    End Sub

    ''' <summary>Se désabonne des changements d'adresse de la caméra.</summary>
    Private Sub frmWarpCalibrationV2_FormClosed_Camera(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' The event belongs to a module. A handler left in place would keep the closed form
        ' referenced and still be called on it.
        RemoveHandler ModuleCapture.AdressesCameraChangees, AddressOf ModuleCapture_AdressesCameraChangees

    End Sub

    Private Sub txtAdresse_Leave(sender As Object, e As System.EventArgs) Handles txtAdresse.Leave

        ' Valide l'adresse IP.
        ValiderAdresseIP()

    End Sub

    Private Sub txtAdresse_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtAdresse.KeyDown

        ' Valide l'adresse IP.
        If e.KeyCode = Keys.Enter Then
            ' Stops Enter from being passed on to the text box once the address has been handled.
            e.SuppressKeyPress = True
            ValiderAdresseIP()
        End If

    End Sub

#End Region

    ' ========================================================================
    '  PHOTOS
    ' ========================================================================

    ' -- Photo source -----------------------------------------------------------
#Region "Téléobjectif"

    ''' <summary>
    ''' Ouvre la photo, la tourne selon l'étalonnage et l'affiche dans picSource.
    ''' À la première photo, ou si les rectangles sortent de la photo, ils sont
    ''' posés par défaut ; sur une nouvelle résolution, ils sont remis à l'échelle.
    ''' </summary>
    Private Sub AfficherPhotoSource(ByVal photoFileName As String)

        Using photo = ModuleCapture.OuvrirPhoto(photoFileName)
            Using photoTournee = _warpCalibration.PhotoSourceTournee(photo)

                ' The previous image is released before being replaced, so successive photos do
                ' not accumulate.
                If picSource.Image IsNot Nothing Then picSource.Image.Dispose()
                ' Cloned because photoTournee is disposed when its Using block ends.
                picSource.Image = CType(photoTournee.Clone(), Bitmap)

                Dim largeurPhoto = picSource.Image.Width
                Dim hauteurPhoto = picSource.Image.Height
                ' Computed before AdapterTailleSource is given the photo size, so it describes the
                ' profile as it was loaded.
                Dim _initial = (_warpCalibration.SourceWidth <= 0 OrElse
                                _warpCalibration.SourceHeight <= 0) AndAlso
                               Not _warpCalibration.SourceBoardCalibrated
                Dim _changed = _warpCalibration.AdapterTailleSource(largeurPhoto, hauteurPhoto)

                ' Rectangles lying outside the photo are replaced by the defaults, not rescaled,
                ' even when the profile was already calibrated.
                If _initial OrElse _warpCalibration.RectanglesSourceHorsPhoto(largeurPhoto, hauteurPhoto) Then
                    _warpCalibration.InitialiserRectanglesSourceParDefaut(largeurPhoto, hauteurPhoto)
                    ' The profile size follows the photo, so the canvas no longer keeps room for
                    ' an earlier, larger resolution.
                    _largeurSourceProfil = largeurPhoto
                    _hauteurSourceProfil = hauteurPhoto
                    _warpCalibration.AutoSaveCalibration()
                    AfficherStatut($"Rectangles GAUCHE et DROITE posés par défaut sur la photo {largeurPhoto} x {hauteurPhoto} " &
                                   "(bande du videau visible à droite du warp) : placez-les sur les deux moitiés du plateau.")
                ElseIf _changed Then
                    _largeurSourceProfil = largeurPhoto
                    _hauteurSourceProfil = hauteurPhoto
                    _warpCalibration.AutoSaveCalibration()
                    AfficherStatut($"Nouvelle résolution {largeurPhoto} x {hauteurPhoto} : " &
                                   "rectangles remis à l'échelle et enregistrés — vérifiez leur position.")
                End If
            End Using
        End Using

        ' Runs after the profile size is updated, and also when nothing changed, because the image
        ' itself was replaced.
        AjusterCanevasSource()
        picSource.Invalidate()

    End Sub

    ''' <summary>
    ''' Mémorise la taille source du profil (0 si elle est inconnue).
    ''' </summary>
    Private Sub MemoriserTailleSourceProfil()
        ' An unknown or negative size counts as 0, so the canvas then depends only on the photo.
        _largeurSourceProfil = Math.Max(0, _warpCalibration.SourceWidth)
        _hauteurSourceProfil = Math.Max(0, _warpCalibration.SourceHeight)
    End Sub

    ''' <summary>
    ''' Ajuste la taille du canevas source : la plus grande de la photo et du
    ''' profil, plus la marge des poignées, au zoom courant.
    ''' </summary>
    Private Sub AjusterCanevasSource()
        If _pnlDefilementSource Is Nothing OrElse picSource.Image Is Nothing Then Return
        ' The canvas covers the larger of the photo and the profile, plus the handle margin. A
        ' 1920 x 1080 photo with no profile gives 1960 x 1120, which is 980 x 560 at zoom 0.5.
        Dim largeur = Math.Max(picSource.Image.Width, _largeurSourceProfil) + MargeCanevasPoignees
        Dim hauteur = Math.Max(picSource.Image.Height, _hauteurSourceProfil) + MargeCanevasPoignees
        Dim zoom = ZoomSource()
        ' Rounding up keeps the margin from being cut. The minimum of 1 px keeps the size valid at
        ' very small zooms.
        picSource.Size = New Size(Math.Max(1, CInt(Math.Ceiling(largeur * zoom))),
                                  Math.Max(1, CInt(Math.Ceiling(hauteur * zoom))))
        CentrerPhotoSource()
        picSource.Invalidate()
    End Sub

#End Region


End Class
