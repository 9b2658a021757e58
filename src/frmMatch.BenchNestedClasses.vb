Imports Femto.BackgammonTypes
Imports OpenCvSharp

Partial Public Class frmMatch
  Inherits Form

  ''' <summary>
  ''' Le fichier mat actuellement chargé dans l'éditeur.
  ''' </summary>
  Private _fichierMatEdite As String

#Region "Correction des dés"

#End Region

#Region "Videau - recherche par modèle"

  ''' <summary>
  ''' Cherche le modèle d'une face du Videau dans la bande, en gris et en contours,
  ''' pour chaque angle de rotation du modèle.
  ''' </summary>
  Private Shared Sub ChercherFaceVideau(modele As Mat, bandeGris As Mat, bandeContours As Mat, origine As OpenCvSharp.Point, ByRef parGris As ResultatModeleVideau, ByRef parContours As ResultatModeleVideau)

    ' -1 is the lowest CCoeffNormed value, so any real maximum above it replaces it. A score still
    ' at -1 means no angle was measured, and TexteScore shows that as a dash.
    parGris = New ResultatModeleVideau With {.Score = -1}
    parContours = New ResultatModeleVideau With {.Score = -1}

    Dim cote As Integer = Math.Min(modele.Width, modele.Height)
    ' The centre is cut to 70% of the square side because a square turned by 45° only covers an
    ' inner square of about 0.707 of its side. The cut then stays inside the template's own pixels
    ' at every angle. Example: a 40×50 template gives cote 40, taille 28 and decalage 6.
    Dim taille As Integer = Math.Max(8, CInt(cote * 0.7))

    ' MatchTemplate needs the image to be at least as large as the template. Returning here leaves
    ' both scores at -1 and Trouve false.
    If bandeGris.Width < taille OrElse bandeGris.Height < taille Then Return

    Dim decalage As Integer = (cote - taille) \ 2

    ' The loop tries 24 orientations, 0 to 345. Each angle costs two MatchTemplate calls, so a
    ' smaller step slows the diagnostic in proportion.
    For angle As Integer = 0 To 359 Step PasAngleModeleVideau

      Using tourne As New Mat()

        ' The rotation keeps scale 1 about the square's centre. Replicate fills the corners with
        ' edge pixels instead of black, and those corners are cut away at the next step anyway.
        Using rotation As Mat = Cv2.GetRotationMatrix2D(New Point2f(cote / 2.0F, cote / 2.0F), angle, 1)
          Cv2.WarpAffine(modele, tourne, rotation, New OpenCvSharp.Size(cote, cote), InterpolationFlags.Linear, BorderTypes.Replicate)
        End Using

        Using centre As New Mat(tourne, New Rect(decalage, decalage, taille, taille))

          Using resultatGris As New Mat()
            Cv2.MatchTemplate(bandeGris, centre, resultatGris, TemplateMatchModes.CCoeffNormed)
            Dim minGris, maxGris As Double
            Dim minLocGris, maxLocGris As OpenCvSharp.Point
            Cv2.MinMaxLoc(resultatGris, minGris, maxGris, minLocGris, maxLocGris)
            ' A NaN maximum is never taken as the best score.
            If Not Double.IsNaN(maxGris) AndAlso maxGris > parGris.Score Then
              parGris.Score = maxGris
              parGris.Angle = angle
              ' The stored point is the centre of the matched window in full-image coordinates.
              ' Example: origin (100;200), best location (5;7) and taille 28 give (119;221).
              parGris.X = origine.X + maxLocGris.X + taille / 2
              parGris.Y = origine.Y + maxLocGris.Y + taille / 2
            End If
          End Using

          Using contoursModele As Mat = ContoursVideau(centre)
            Using resultatContours As New Mat()
              ' A template with no edge pixels is skipped, so that angle cannot set the contour
              ' result.
              If Cv2.CountNonZero(contoursModele) > 0 Then
                Cv2.MatchTemplate(bandeContours, contoursModele, resultatContours, TemplateMatchModes.CCoeffNormed)
                Dim minContours, maxContours As Double
                Dim minLocContours, maxLocContours As OpenCvSharp.Point
                Cv2.MinMaxLoc(resultatContours, minContours, maxContours, minLocContours, maxLocContours)
                If Not Double.IsNaN(maxContours) AndAlso maxContours > parContours.Score Then
                  parContours.Score = maxContours
                  parContours.Angle = angle
                  parContours.X = origine.X + maxLocContours.X + taille / 2
                  parContours.Y = origine.Y + maxLocContours.Y + taille / 2
                End If
              End If
            End Using
          End Using

        End Using

      End Using

    Next

    ' The 0.6 threshold applies to the best score over all angles. The same value is printed in
    ' the diagnostic text, so both must change together.
    parGris.Trouve = parGris.Score >= 0.6
    parContours.Trouve = parContours.Score >= 0.6

  End Sub

  Private Shared Function TexteScore(r As ResultatModeleVideau) As String

    ' Any score below -0.5 is treated as unmeasured, which covers the -1 start value. Otherwise
    ' the output reads like "0.73 (119;221, 45°)".
    If r.Score < -0.5 Then
      Return "—"
    End If

    Return String.Format("{0:F2} ({1:F0};{2:F0}, {3}°)", r.Score, r.X, r.Y, r.Angle)

  End Function

  ''' <summary>
  ''' Mesure, dans la zone du Videau, la face attendue et la meilleure autre face par leurs modèles,
  ''' puis mémorise le modèle de la face si la bande est trouvée.
  ''' </summary>
  Private Sub DiagnosticVideauParModele(src As Mat, bande As VideauBande, warpFileName As String, valeurVideau As Integer)

    ' This is reset first, so an early exit or a swallowed exception leaves Mesuree false and no
    ' stale measure is kept.
    _faceAttendueVue = New FaceAttendueVue With {.Mesuree = False}

    Try

      ChargerModelesVideau()

      Dim face As Integer = FaceVideau(valeurVideau)

      Dim texteBande As String
      If Not bande.Trouve Then
        texteBande = String.Format("bande : {0}", If(bande.Place, "non mesurée"))
      Else
        texteBande = String.Format("bande : {0} ({1:F0};{2:F0})", bande.Place, bande.X, bande.Y)
      End If

      If _modelesVideau.Count <> 0 AndAlso src IsNot Nothing AndAlso Not src.Empty() Then

        Dim zone As Rect = GetZoneVideauRect(src.Width, src.Height)
        ' The zone is clipped to the image. An empty intersection skips the whole search.
        zone = zone.Intersect(New Rect(0, 0, src.Width, src.Height))

        If zone.Width > 0 AndAlso zone.Height > 0 Then

          Using couleur As New Mat(src, zone)
            Using gris As New Mat()

              ' This conversion expects a three-channel BGR source.
              Cv2.CvtColor(couleur, gris, ColorConversionCodes.BGR2GRAY)

              Using contours As Mat = ContoursVideau(gris)

                Dim lignes As New List(Of String)
                Dim meilleureAutre As String = "aucune autre face connue"
                Dim meilleurAutreScore As Double = -2
                Dim parGris As ResultatModeleVideau
                Dim parContours As ResultatModeleVideau

                ' Faces are taken in key order so the text is stable. The expected face is
                ' inserted at the head whatever its key.
                For Each modele As KeyValuePair(Of Integer, Mat) In _modelesVideau.OrderBy(Function(k) k.Key)

                  ChercherFaceVideau(modele.Value, gris, contours, New OpenCvSharp.Point(zone.X, zone.Y), parGris, parContours)

                  If modele.Key = face Then
                    _faceAttendueVue.Mesuree = True
                    _faceAttendueVue.Face = face
                    _faceAttendueVue.ScoreGris = parGris.Score
                    _faceAttendueVue.ScoreContours = parContours.Score
                    ' The position and place come from the contour match, not from the grey match.
                    _faceAttendueVue.X = parContours.X
                    _faceAttendueVue.Y = parContours.Y
                    _faceAttendueVue.Place = PlaceDansBande(parContours.Y, src.Height)
                    _faceAttendueVue.DetailBande = If(bande.Detail, "")
                    _faceAttendueVue.Heure = DateTime.Now
                    lignes.Insert(0, String.Format("face attendue {0} : gris {1}, contours {2}", face, TexteScore(parGris), TexteScore(parContours)) &
                                     String.Format(" — {0} par les contours (seuil {1:F2})", If(parContours.Trouve, "TROUVÉE", "non trouvée"), 0.6))
                  ElseIf parContours.Score > meilleurAutreScore Then
                    meilleurAutreScore = parContours.Score
                    meilleureAutre = String.Format("meilleure autre face {0} : gris {1}, contours {2}", modele.Key, TexteScore(parGris), TexteScore(parContours))
                  End If

                Next

                ' Without a template for the expected face, Mesuree stays false and only this line
                ' reports it.
                If Not _modelesVideau.ContainsKey(face) Then
                  lignes.Insert(0, String.Format("face attendue {0} : pas encore de modèle", face))
                End If

                lignes.Add(meilleureAutre)

                Trace.WriteLine(texteBande & " — " & String.Join(" ; ", lignes))

                ' This is recorded only with a measured expected face. If no other template
                ' exists, the value stays at -2.
                If _faceAttendueVue.Mesuree Then
                  _faceAttendueVue.MeilleurAutreContours = meilleurAutreScore
                End If

              End Using

            End Using
          End Using

        End If

      End If

      ' Storing happens after the search, so a template taken from this frame is never matched
      ' against the same frame. It also runs when the zone search was skipped.
      If bande.Trouve Then
        MemoriserModeleVideau(src, bande, face, warpFileName)
      End If

    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "Annulation d'un coup"

  ''' <summary>
  ''' La cible d'une annulation de coup.
  ''' </summary>
  Private Class CibleAnnulation

    Public Coup As CoupMemorise
    Public Joueur As PlayerColor
    Public Ligne As ListViewItem
    Public Blanc As Boolean
    Public Texte As String
    Public Couleur As Integer
    Public De1 As Integer
    Public De2 As Integer
    Public EnDiffere As Boolean

  End Class

#End Region

#Region "Banc - compensation automatique des erreurs"

  ''' <summary>
  ''' Le contexte nécessaire pour activer une reconnaissance fictive une fois compensées automatiquement
  ''' d'éventuelles erreurs sur la lecture des jets ou sur leur effectivité de l'un de ces jeux.
  ''' </summary>
  Private Class ContexteCorrectionAutoBanc

    ''' <summary>
    ''' Les compensations proposées par ordre de vraisemblance décroissant
    ''' </summary>
    Public Property Alternatives As List(Of JeuCandidat)

    ''' <summary>
    ''' Les changements du dernier état enregistré du jeu requis pour le passer à son état effectif
    ''' </summary>
    ''' <returns></returns>
    Public Property EtatInscrit As EtatJeu

    ''' <summary>
    ''' Les changement du dernier état enregistré du jeu requis pour le passer à l'état déterminé par le calcul.
    ''' </summary>
    ''' <returns></returns>
    Public Property EtatTenu As EtatJeu

    ''' <summary>
    ''' Exprime s'il s'agit de simplement actualiser le banc sans le livrer au match.
    ''' </summary>
    ''' <returns></returns>
    Public Property EssaiSeulement As Boolean

    ''' <summary>
    ''' Exprime s'il faut tenter d'interpréter la construction ou le résultat
    ''' d'un jet de la couleur donnée après une régression.
    ''' </summary>
    ''' <returns></returns>
    Public Property ApresRegression As Boolean

    ''' <summary>
    ''' La couleur de la ligne problématique, construite ou résultat selon ApresRegression
    ''' </summary>
    Public Property Couleur As Integer

    ''' <summary>
    ''' Le numéro de la partie dont la ligne donnée est incluse dans les logs
    ''' </summary>
    Public Property Manche As Integer

    ''' <summary>
    ''' Décrire ce qui est inattendu dans le non-dit (EtatInscrit) au regard du tenu (EtatTenu)
    ''' </summary>
    Public Property Attendu As String = ""

    ''' <summary>
    ''' La version de la reconnaissance du banc compatible avec Attendu
    ''' </summary>
    Public Property TexteBanc As String = ""

  End Class

#End Region

#Region "Banc - enregistrement de la trace du programme"

  ''' <summary>
  ''' Recueil des traces émises, ligne par ligne et horodatées, jusqu'à une capacité maximale.
  ''' </summary>
  Private NotInheritable Class RecueilTraceBanc

    Inherits TraceListener

    ''' <summary>
    ''' Write and WriteLine share the partial line, so both take the same lock. Trace may call them
    ''' from several threads.
    ''' </summary>
    Private ReadOnly _verrou As New Object

    ''' <summary>
    ''' Les lignes terminées, conservées dans leur intégralité, du début jusqu'à la capacité maximale.
    ''' </summary>
    Private ReadOnly _lignes As New List(Of String)

    ''' <summary>
    ''' La ligne en cours de construction, à partir des émissions partielles de Trace.Write et de Trace.WriteLine.
    ''' </summary>
    Private ReadOnly _enCours As New System.Text.StringBuilder

    Public Const LignesMax As Integer = 20000

    Public Overrides Sub Write(message As String)

      SyncLock _verrou
        _enCours.Append(message)
      End SyncLock

    End Sub

    Public Overrides Sub WriteLine(message As String)

      SyncLock _verrou
        _enCours.Append(message)

        ' Once the cap is reached, later lines are dropped rather than the oldest ones. The trace
        ' keeps its start.
        If _lignes.Count < LignesMax Then
          ' The timestamp is taken when the line ends, not when its first fragment was written.
          _lignes.Add(DateTime.Now.ToString("HH:mm:ss:fff") & vbTab & _enCours.ToString)
        End If

        ' The buffer is cleared even when the line is dropped, so it cannot grow past the cap.
        _enCours.Clear()
      End SyncLock

    End Sub

    ''' <summary>
    ''' Prend un instantané de la trace au sein du verrou.
    ''' </summary>
    ''' <returns>Les lignes terminées de la trace, et la ligne en cours de
    ''' construction, même si Trace.WriteLine n'a pas encore été émis.</returns>
    Public Function Lignes() As List(Of String)

      SyncLock _verrou

        ' A copy is returned so the caller can read it outside the lock while tracing goes on.
        Dim lignesEtLigneEnCours As New List(Of String)(_lignes)

        If _enCours.Length > 0 Then
          lignesEtLigneEnCours.Add(_enCours.ToString)
        End If

        ' The list can hold up to two entries beyond LignesMax: the partial line and this marker.
        If _lignes.Count >= LignesMax Then
          lignesEtLigneEnCours.Add(String.Format("(trace coupée à {0} lignes)", LignesMax))
        End If

        Return lignesEtLigneEnCours

      End SyncLock

    End Function

  End Class

#End Region

#Region "Banc - suivi des photos de reconnaissance"

  ''' <summary>
  ''' Une photo prise par la webcam pour la reconnaissance : son numéro de coup et si
  ''' elle est inscrite.
  ''' </summary>
  Private Class PhotoBanc

    Public Property Heure As String = ""
    Public Property Fichier As String = ""
    Public Property Statut As String = ""
    Public Property NumeroCoup As Integer
    Public Property Inscrite As Boolean
    Public Property Moteur As String = ""
    Public Property Annulee As Boolean

  End Class

#End Region

#Region "Banc - voisinage des cadres XGID"

  ''' <summary>
  ''' Une entrée XGID d'un coup
  ''' </summary>
  Private Class EntreeXgidBanc

    Public Property Numero As Integer
    Public Property Blanc As Boolean
    Public Property Manche As Integer
    Public Property Notation As String = ""

    ''' <summary>
    ''' XGID avant le coup du numéro donné
    ''' </summary>
    Public Property Avant As String = ""

    ''' <summary>
    ''' XGID après le coup du numéro donné
    ''' </summary>
    Public Property Apres As String = ""

    Public Property PremierDeManche As Boolean

  End Class

  ''' <summary>
  ''' Une proposition de numéro de coup pour positionner un XGID non reconnu.
  ''' </summary>
  Private Class PropositionSuiviBanc

    ''' <summary>
    ''' Le coup dont le jeu identifié correspond à celui lu
    ''' à la photo donnée par EcartPhoto.
    ''' </summary>
    Public Entree As EntreeXgidBanc
    Public Proposee As String = ""
    Public EcartPhoto As Integer = -1
    Public EcartSuivante As Integer = -1

    ''' <summary>
    ''' Le nombre de jets complets à valider pour passer à Proposee
    ''' </summary>
    Public PenaliteJet As Integer

    ''' <summary>
    ''' Une ambiguité entre deux coups sur un même dé.
    ''' </summary>
    Public AmbiguIci As Boolean

    ''' <summary>
    ''' Une ambiguité sur la suite.
    ''' </summary>
    Public AmbiguChemin As Boolean

    ''' <summary>
    ''' Le chemin est issu de l'ancre plutôt que du chemin sous-jacent.
    ''' </summary>
    Public DepuisAncre As Boolean

    ''' <summary>
    ''' Le nombre de photos qui sont apparues après la photo dans la liste historique.
    ''' </summary>
    Public PhotosApres As Integer

  End Class

#End Region

#Region "Banc - analyse des verdicts défavorables"

  ''' <summary>
  ''' Une plage de temps pendant laquelle un coup a été reconnu et ajouté au banc.
  ''' </summary>
  Private Class PeriodeCauseBanc
    Public Property Heure As String = ""
    Public Property Photo As String = ""

    ''' <summary>
    ''' Le signe de coup sur la ligne « Coup nn ».
    ''' </summary>
    ''' <returns></returns>
    Public Property Coup As String = ""

    ''' <summary>
    ''' Une description de la cause de la clôture de la période
    ''' </summary>
    Public Property Cause As String = ""

    ''' <summary>
    ''' Exprime qu'on a lu un XGID à la photo qui clôt le coup.
    ''' </summary>
    ''' <returns></returns>
    Public Property UnLu As Boolean

    ''' <summary>
    ''' Le déplacement seul dans la plage qui précède le jet complet ou sa clôture
    ''' </summary>
    ''' <returns></returns>
    Public Property DeplacementSeul As String = ""

    ''' <summary>
    ''' Le nombre de coups reconnus dans la plage.
    ''' </summary>
    ''' <returns></returns>
    Public Property Coups As Integer

    ''' <summary>
    ''' Le nombre de jets reconnus comparés aux observations.
    ''' </summary>
    ''' <returns></returns>
    Public Property JetsCompares As Integer

    ''' <summary>
    ''' Le nombre de jet de cet effectif pour lesquels la lecture est erronée.
    ''' </summary>
    ''' <returns></returns>
    Public Property JetsFaux As Integer

    ''' <summary>
    ''' Le nombre de jet de cet effectif pour lesquels la lecture est inconnue.
    ''' </summary>
    ''' <returns></returns>
    Public Property JetsIllisibles As Integer

    Public Property Fin As String = ""

  End Class

  ''' <summary>
  ''' Bilan des causes d'échec de la reconnaissance du banc, période par période.
  ''' </summary>
  Partial Private Class BilanCausesBanc

    ''' <summary>
    ''' Les périodes relevées
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Periodes As New List(Of PeriodeCauseBanc)

    ''' <summary>
    ''' La période en cours
    ''' </summary>
    ''' <returns></returns>
    Public Property PeriodeCourante As PeriodeCauseBanc

    ''' <summary>
    ''' Les confusions relevées dans la lecture du banc
    ''' </summary>
    Private ReadOnly _confusions As New Dictionary(Of String, Integer)

    Private _comparesDirect As Integer
    Private _fauxDirect As Integer
    Private _comparesDiffere As Integer
    Private _fauxDiffere As Integer

    Private _illisibles As Integer

    Private _unsLus As Integer

  End Class

#End Region

End Class
