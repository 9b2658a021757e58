Imports Femto.ImageOpenCV
Imports Femto.Modele
Imports Femto.Physique
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports Microsoft.Web.WebView2.Core
Imports Point = OpenCvSharp.Point
Imports Size = OpenCvSharp.Size
Imports Rect = OpenCvSharp.Rect
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports Femto.RuleManager
Imports OpenCvSharp
Imports System.IO
Imports System.Configuration
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button
Imports System.Xml.Serialization
Imports System.Text.Json
Imports Femto.ImageOpenCV.CouleursPlateau

Partial Public Class frmMatch
    Inherits Form

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19

    Private _controleCadresDepart As ControleCadres.Resultat

    ' Outils de calibration géométrique (warp fixe, logo de référence).

    ''' <summary>
    ''' Nothing means ZoneCameraDuPointErreurDepart falls back to _orientationRetournee.
    ''' </summary>
    Private _orientationNormaleErreursDepart As Boolean?

    ''' <summary>
    ''' Repère les objets CLAIREMENT posés sur le logo d'orientation (allumettes, dés,
    ''' dames), faute de quoi le choix d'orientation repose sur un fond souillé et
    ''' peut être erroné. Le logo tracé est immuable : toute différence entre le warp
    ''' et le logo de référence est soit un objet posé, soit un déréglage caméra.
    ''' On ne retient que la zone strictement couverte par le logo.
    ''' </summary>
    ''' <returns>Nombre de pixels retirés du masque valide.</returns>
    Private Function RetirerObjetsPosesDeLaReferenceLogo(warp As Mat, valide As Mat) As Integer

        Try
            Dim empreinte = CalibrationProfileStore.GetCurrentProfilePath()
            Dim cheminLogo = WarpCalibration.CheminReferenceLogo(empreinte)
            If Not File.Exists(cheminLogo) Then Return 0
            If Not _warpCalibration.ReferenceLogoValide(empreinte) Then Return 0

            ' Unchanged keeps the alpha channel. A 3-channel load would fail the 4-channel check
            ' below.
            Using referenceLogo = Cv2.ImRead(cheminLogo, ImreadModes.Unchanged)
                If referenceLogo Is Nothing OrElse referenceLogo.Empty() OrElse
                   referenceLogo.Channels() <> 4 OrElse
                   referenceLogo.Width <> warp.Width OrElse referenceLogo.Height <> warp.Height Then
                    Return 0
                End If

                Dim pixelsLogo = Cv2.CountNonZero(valide)
                ' Returning here also keeps the ratio at the later check from dividing by zero.
                If pixelsLogo = 0 Then Return 0

                Dim canauxReference As Mat() = Cv2.Split(referenceLogo)
                Try
                    Using bgrReference As New Mat(),
                          detailsWarp As New Mat(),
                          detailsReference As New Mat(),
                          ecart As New Mat(),
                          maxEcart As New Mat(),
                          seuille As New Mat(),
                          empreinteLogo As New Mat(),
                          base As New Mat()
                        ' Only BGR is compared. Alpha serves as the logo mask elsewhere.
                        Cv2.Merge({canauxReference(0), canauxReference(1), canauxReference(2)}, bgrReference)
                        DetailsLocauxReferenceLogo(warp, detailsWarp)
                        DetailsLocauxReferenceLogo(bgrReference, detailsReference)
                        Cv2.Absdiff(detailsWarp, detailsReference, ecart)

                        Dim canauxEcart = Cv2.Split(ecart)
                        Try
                            ' Per-pixel maximum over channels: a change in any single channel
                            ' counts as a difference.
                            Cv2.Max(canauxEcart(0), canauxEcart(1), maxEcart)
                            Cv2.Max(maxEcart, canauxEcart(2), maxEcart)
                        Finally
                            For Each canal In canauxEcart
                                canal.Dispose()
                            Next
                        End Try

                        Cv2.Threshold(maxEcart, seuille, 40, 255, ThresholdTypes.Binary)
                        ' Threshold keeps the float type. An 8-bit copy is needed for the
                        ' morphology and the AND with valide.
                        seuille.ConvertTo(empreinteLogo, MatType.CV_8UC1)

                        Using noyauNettoyage = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(5, 5)),
                              noyauExtension = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(DilatationDifferenceReferenceLogo, DilatationDifferenceReferenceLogo))
                            ' Opening drops specks smaller than the 5x5 kernel before dilation
                            ' grows what remains.
                            Cv2.MorphologyEx(empreinteLogo, empreinteLogo, MorphTypes.Open, noyauNettoyage)
                            ' Each remaining difference grows by about 9 px in every direction
                            ' (diameter 19), wider than the 9x9 used for the foreground mask.
                            Cv2.Dilate(empreinteLogo, empreinteLogo, noyauExtension)
                        End Using

                        Cv2.BitwiseAnd(empreinteLogo, valide, base)
                        Dim pixelsLogoChanges = Cv2.CountNonZero(base)

                        ' Déréglage caméra ou logo tapé et effacé à l'identique :
                        ' dans les deux cas le fond noir n'est pas fiable, n'exclut rien.
                        If pixelsLogoChanges = 0 Then Return 0
                        ' If more than a quarter of the logo differs, it is treated as camera
                        ' drift rather than objects, and nothing is removed. Example: with 10000
                        ' logo pixels, 2600 changed removes none.
                        If pixelsLogoChanges / pixelsLogo > 0.25 Then Return 0

                        ' Chaque composante est un objet posé dont on note la position physique.
                        Dim objetsPoses = New List(Of String)()
                        Using labels As New Mat(), stats As New Mat(), centroides As New Mat()
                            ' Label 0 is the background, so components start at 1.
                            For composante = 1 To Cv2.ConnectedComponentsWithStats(base, labels, stats, centroides, PixelConnectivity.Connectivity8) - 1
                                Dim surface = stats.At(Of Integer)(composante, ConnectedComponentsTypes.Area)
                                objetsPoses.Add(
                                    $"({centroides.At(Of Double)(composante, 0):F0};{centroides.At(Of Double)(composante, 1):F0}) {surface} px")
                            Next
                        End Using

                        ' Un objet posé sur le logo est noir comme ce qui l'a masqué :
                        ' invisible au fond. Il l'a masqué des deux configurations
                        ' d'orientation, donc il ne doit compter dans aucune.
                        valide.SetTo(Scalar.All(0), base)
                        ' The caller's valide mask has already been cleared in place over the
                        ' returned pixels.
                        Return pixelsLogoChanges
                    End Using
                Finally
                    For Each canal In canauxReference
                        canal.Dispose()
                    Next
                End Try
            End Using
        Catch ex As Exception
            ' Outil de calibration optionnel : en cas d'échec, rien n'est retiré.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Information de forme locale d'une image (valeur moins sa version très lissée),
    ''' indépendante du niveau d'éclairage : deux habillages de même motif localisent
    ''' ainsi leurs objets différents au même endroit.
    ''' </summary>
    Private Shared Sub DetailsLocauxReferenceLogo(src As Mat, details As Mat)
        Using lisse As New Mat(), grossier As New Mat(),
              flottant As New Mat(), flouFlottant As New Mat()
            Cv2.GaussianBlur(src, lisse, New Size(5, 5), 0)
            ' A size of 0 lets the kernel size follow sigma 15. This coarse blur keeps only the
            ' lighting, which the subtraction then removes.
            Cv2.GaussianBlur(src, grossier, New Size(0, 0), 15)
            ' Subtraction is done in float so negative details survive. Subtracting 8-bit images
            ' would saturate them to 0.
            lisse.ConvertTo(flottant, MatType.CV_32FC3)
            grossier.ConvertTo(flouFlottant, MatType.CV_32FC3)
            Cv2.Subtract(flottant, flouFlottant, details)
        End Using
    End Sub

    ''' <summary>
    ''' Ramène le logo de référence sur la position du logo du warp, qui varie de
    ''' quelques pixels selon conditions physiques et déplacements de la caméra.
    ''' Le décalage retenu est celui du meilleur accord de forme ; si l'accord n'est
    ''' pas convaincant, on ne touche à rien.
    ''' </summary>
    Private Sub RecalerReferenceLogo(src As Mat, fond As Mat, valide As Mat)

        If _warpCalibration Is Nothing Then Exit Sub
        Dim zoneCamera As New Rect(0, 0, src.Width, src.Height)
        Const recherche As Integer = 20

        Try
            Using grisWarp As New Mat(), grisFond As New Mat(),
                  fondRecale As Mat = fond.Clone(), valideRecale As Mat = valide.Clone()
                Cv2.CvtColor(src, grisWarp, ColorConversionCodes.BGR2GRAY)
                Cv2.CvtColor(fond, grisFond, ColorConversionCodes.BGR2GRAY)

                Dim caseRecalee = False
                For indexType = 0 To 1
                    Dim rectangleLogo = _warpCalibration.ZoneLogo(indexType)
                    'Ne garder que ce qui est visible par la caméra
                    Dim caseLogo = New Rect(CInt(Math.Floor(rectangleLogo.Left)), CInt(Math.Floor(rectangleLogo.Top)),
                                            CInt(Math.Ceiling(rectangleLogo.Width)), CInt(Math.Ceiling(rectangleLogo.Height))).Intersect(zoneCamera)

                    'L'accord est mesuré sur l'intérieur de la case, marge de recherche déduite
                    Dim repere = New Rect(caseLogo.X + recherche, caseLogo.Y + recherche, caseLogo.Width - 2 * recherche, caseLogo.Height - 2 * recherche)
                    ' Boxes under 60 px on a side leave a template too small to match reliably and
                    ' are skipped.
                    If repere.Width < 20 OrElse repere.Height < 20 Then Continue For

                    Dim fenetre = New Rect(repere.X - recherche, repere.Y - recherche, repere.Width + 2 * recherche, repere.Height + 2 * recherche).Intersect(zoneCamera)
                    ' MatchTemplate needs an image at least as large as the template. A window
                    ' clipped by the frame edge is skipped.
                    If fenetre.Width < repere.Width OrElse fenetre.Height < repere.Height Then Continue For

                    Dim decalageX = 0, decalageY = 0
                    Dim accord As Double = 0
                    Using motif As New Mat(grisFond, repere), image As New Mat(grisWarp, fenetre), resultat As New Mat()
                        ' The normalised correlation score lies in [-1, 1] and ignores brightness
                        ' and contrast differences between warp and reference.
                        Cv2.MatchTemplate(image, motif, resultat, TemplateMatchModes.CCoeffNormed)
                        Dim valeurMin As Double, valeurMax As Double, positionMin As Point, positionMax As Point
                        Cv2.MinMaxLoc(resultat, valeurMin, valeurMax, positionMin, positionMax)
                        accord = valeurMax
                        ' positionMax is relative to the search window, so adding fenetre.X gives
                        ' the absolute position of the match, and subtracting repere.X gives the
                        ' shift. Example: repere.X = 120, fenetre.X = 100, positionMax.X = 23
                        ' gives a shift of +3.
                        decalageX = fenetre.X + positionMax.X - repere.X
                        decalageY = fenetre.Y + positionMax.Y - repere.Y
                    End Using

                    ' Weak matches (below 0.5) and zero shifts leave this box as it is.
                    If accord < 0.5 OrElse (decalageX = 0 AndAlso decalageY = 0) Then Continue For

                    'La case du logo est d'abord invalidée, puis recopiée depuis sa position décalée
                    Using logoInvalide As New Mat(valideRecale, caseLogo)
                        logoInvalide.SetTo(Scalar.All(0))
                    End Using
                    Dim zoneWarp = New Rect(caseLogo.X + decalageX, caseLogo.Y + decalageY, caseLogo.Width, caseLogo.Height).Intersect(zoneCamera)
                    If zoneWarp.Width <= 0 OrElse zoneWarp.Height <= 0 Then Continue For
                    Dim zoneFond = New Rect(zoneWarp.X - decalageX, zoneWarp.Y - decalageY, zoneWarp.Width, zoneWarp.Height)
                    ' Sources are read from the original fond and valide, and results are written
                    ' only into the clones. The second logo box therefore never reads pixels
                    ' already moved for the first.
                    Using sourceFond As New Mat(fond, zoneFond),
                      destinationFond As New Mat(fondRecale, zoneWarp),
                      sourceValide As New Mat(valide, zoneFond),
                      destinationValide As New Mat(valideRecale, zoneWarp)
                        sourceFond.CopyTo(destinationFond)
                        sourceValide.CopyTo(destinationValide)
                    End Using
                    caseRecalee = True
                Next
                ' The caller's fond and valide are overwritten only when at least one box moved.
                ' An exception before this point leaves them untouched.
                If caseRecalee Then
                    fondRecale.CopyTo(fond)
                    valideRecale.CopyTo(valide)
                End If
            End Using
        Catch ex As Exception
            ' Réalignement facultatif : en cas d'échec la référence reste telle quelle.
        End Try
    End Sub

    ''' <summary>
    ''' Prépare seulement le masque "zones" à partir du warp.
    ''' Ne fait plus le choix couleur/noir dans cette fonction.
    ''' On retourne le masque brut zone_proche.
    ''' </summary>
    Private Function MasquePremierPlanFondPlateau(src As Mat, masqueZones As Mat) As Mat

        If src Is Nothing OrElse src.Empty() OrElse src.Channels() <> 3 Then Return Nothing

        Dim refLogo = ObtenirReferenceLogo(src.Width, src.Height)
        If refLogo Is Nothing Then Return Nothing

        Dim zone_proche As New Mat()
        Dim zone_proche_assignee = False
        Dim refs As Mat() = Nothing

        Try
            refs = Cv2.Split(refLogo)

            Using bgrReference As New Mat()
                Using valideReference As New Mat(), fondRecale As New Mat(),
                      warpFlou As New Mat(), fondFlou As New Mat(),
                      flottant_warp As New Mat(), flottant_fond As New Mat(),
                      ecartFlottant As New Mat(), ecartMaximal As New Mat(),
                      seuillageEcart As New Mat(), sureteLogo As New Mat()

                    'Hors logo = 0 / logo = 255
                    Cv2.Merge(New Mat() {refs(0), refs(1), refs(2)}, bgrReference)
                    ' Any non-zero alpha marks a logo pixel (255). Transparent pixels become 0.
                    Cv2.Threshold(refs(3), valideReference, 0, 255, ThresholdTypes.Binary)

                    ' Realignment must precede the pixel count and the comparisons so they use the
                    ' shifted logo and mask.
                    RecalerReferenceLogo(src, bgrReference, valideReference)

                    Dim pixelsLogo = Cv2.CountNonZero(valideReference)
                    'Sans logo à un endroit, l'orientation ne peut pas y être lue
                    If pixelsLogo = 0 Then Return Nothing

                    'Comparaison de zones estimées identiques mais avec un léger décalage
                    Cv2.GaussianBlur(src, warpFlou, New Size(5, 5), 0)
                    Cv2.GaussianBlur(bgrReference, fondFlou, New Size(5, 5), 0)
                    warpFlou.ConvertTo(flottant_warp, MatType.CV_32FC3)
                    fondFlou.ConvertTo(flottant_fond, MatType.CV_32FC3)

                    'Compensation du décalage moyen des couleurs
                    Dim couleurMoyenneSource = Cv2.Mean(warpFlou, valideReference)
                    Dim couleurMoyenneReference = Cv2.Mean(fondFlou, valideReference)
                    Using differenceCouleur As New Mat(flottant_fond.Size(), MatType.CV_32FC3,
                                                       New Scalar(couleurMoyenneSource.Val0 - couleurMoyenneReference.Val0,
                                                                  couleurMoyenneSource.Val1 - couleurMoyenneReference.Val1,
                                                                  couleurMoyenneSource.Val2 - couleurMoyenneReference.Val2))
                        Cv2.Add(flottant_fond, differenceCouleur, flottant_fond)
                    End Using

                    Cv2.Absdiff(flottant_warp, flottant_fond, ecartFlottant)
                    Dim canauxEcartFlottant = Cv2.Split(ecartFlottant)
                    Try
                        Cv2.Max(canauxEcartFlottant(0), canauxEcartFlottant(1), ecartMaximal)
                        Cv2.Max(ecartMaximal, canauxEcartFlottant(2), ecartMaximal)
                    Finally
                        For Each canal In canauxEcartFlottant
                            canal.Dispose()
                        Next
                    End Try
                    ' Same limit of 40 as for objects on the logo, here applied to smoothed
                    ' colours rather than local details.
                    Cv2.Threshold(ecartMaximal, seuillageEcart, 40, 255, ThresholdTypes.Binary)
                    seuillageEcart.ConvertTo(zone_proche, MatType.CV_8UC1)

                    'Nettoyage puis extension des différences
                    Using noyauLeger = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(5, 5)),
                          noyauLogo = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(9, 9))
                        Cv2.MorphologyEx(zone_proche, zone_proche, MorphTypes.Open, noyauLeger)
                        Cv2.Dilate(zone_proche, zone_proche, noyauLogo)
                    End Using

                    'Si plus de la moitié du logo diffère, la référence n'est pas fiable
                    Cv2.BitwiseAnd(zone_proche, valideReference, sureteLogo)
                    Dim pixelsLogoChanges = Cv2.CountNonZero(sureteLogo)
                    ' Example: with 10000 logo pixels, 5001 changed returns Nothing.
                    If pixelsLogoChanges / pixelsLogo > 0.5 Then Return Nothing

                    'Ajout des zones hors logo dans zone_proche
                    Cv2.BitwiseNot(valideReference, fondRecale)
                    ' The returned mask is 255 everywhere outside the logo plus wherever the logo
                    ' differs.
                    Cv2.BitwiseOr(zone_proche, fondRecale, zone_proche)
                    ' Set just before returning, so the Finally block hands zone_proche to the
                    ' caller instead of disposing it. Every other exit disposes it.
                    zone_proche_assignee = True

                    Return zone_proche
                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        Finally
            If refs IsNot Nothing Then
                For Each canal In refs
                    canal.Dispose()
                Next
            End If
            ' refLogo is always disposed here, whatever the exit path.
            refLogo.Dispose()
            If Not zone_proche_assignee Then zone_proche.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Point 1 (stable) : « il manque des dames sans qu'aucune zone ne soit détectée ».
    ''' L'attendu n'est que calculable à l'arrivée XGID, d'où ce contrôle au départ.
    ''' Le compte des dames jouables ne vaut que si la position du warp est correcte
    ''' (orientation normale ou retournée) ; une configuration aléatoire n'a pas
    ''' d'orientation, ses dames sont hors de portée du contrôle géométrique fin.
    ''' </summary>
    Private Function ControlerBarreEtManquantesDepart(
      zones As List(Of CheckerDetector.ZoneDetectionResult),
      analysisSrc As Mat,
      depart As DepartXgid,
      positionCorrecte As Boolean,
      ByRef message As String) As Boolean

        ' An incorrect position, or no zones, returns positionCorrecte unchanged and leaves
        ' message untouched.
        If Not positionCorrecte OrElse zones Is Nothing Then Return positionCorrecte

        Dim manquantes = 0
        Dim details As New List(Of String)

        For ens As Integer = 1 To 24
            Dim cpl = ens
            Dim attendu = AttenduDepartZone(depart, cpl)
            If attendu.Item1 = 0 AndAlso attendu.Item2 = 0 Then Continue For

            'Zone détectée correspondant à la case attendue
            Dim zoneAttendue = zones.FirstOrDefault(Function(z) z.NumeroZone = cpl)
            Dim vusNormaux = 0
            Dim vusRetournes = 0
            Dim dameSansCouleur = 0
            If zoneAttendue IsNot Nothing Then
                vusNormaux = zoneAttendue.Slots.Where(Function(sl) sl.Etat = 1).Count()
                vusRetournes = zoneAttendue.Slots.Where(Function(sl) sl.Etat = 2).Count()
                dameSansCouleur = zoneAttendue.Slots.Where(Function(sl)
                                                               ' A circle of unknown colour counts only when it was
                                                               ' not already read as state 1 or 2.
                                                               Return sl.Etat = 3 OrElse (sl.CercleCouleurInconnue AndAlso sl.Etat <> 1 AndAlso sl.Etat <> 2)
                                                           End Function).Count()
            End If

            ' A zone whose gap TrouDePileExpliqueParAttendu accepts is not counted as missing.
            If zoneAttendue IsNot Nothing AndAlso TrouDePileExpliqueParAttendu(zoneAttendue, attendu, vusNormaux, vusRetournes, zoneAttendue.Slots.Where(Function(sl) sl.Etat = 3).Count()) Then Continue For

            'Manquants: absents, ni lus sur fond souillé, ni hypothétisable sur le fond de référence, ni dame sans couleur
            Dim ecart = Math.Max(0, attendu.Item1 - vusNormaux) + Math.Max(0, attendu.Item2 - vusRetournes)
            Dim manquantesZone = Math.Max(0, ecart - dameSansCouleur)
            If manquantesZone > 0 Then
                manquantes += manquantesZone
                ' The point is stored in board numbering. ZoneCameraDuPointErreurDepart applies
                ' the same mirror to get the zone back, so 25 - x is its own inverse.
                NoterPointErreurDepart(If(_orientationRetournee, cpl, 25 - cpl), 1)
                details.Add($"zone {cpl} : attendu {attendu.Item1} / {attendu.Item2}, vu {vusNormaux} / {vusRetournes}" & If(dameSansCouleur > 0, $" + {dameSansCouleur} sans couleur", "") & $" -> {manquantesZone} dame(s) sans aucun cercle")
            End If
        Next

        If manquantes > 0 Then
            message = $"Il manque {manquantes} dame(s) sur le plateau (aucun cercle à l'endroit attendu)." & vbCrLf &
                      "Vérifiez qu'aucune dame n'est restée sur la barre ou hors du plateau."

            ' Frame analysis below runs only when no checker is missing.
            Return False
        End If

        _controleCadresDepart = Nothing
        ' A failure of the frame analysis leaves the result as Nothing and does not fail the start
        ' check.
        Try
            _controleCadresDepart = ControleCadres.Analyser(_warpCalibration, zones)
        Catch
            _controleCadresDepart = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Zone du warp où l'orientation retenue attend la dame à ce point du damier.
    ''' </summary>
    Private Function ZoneCameraDuPointErreurDepart(point As Integer) As Integer
        ' Without a stored orientation, the current one is used. Normal orientation mirrors point
        ' 1 to zone 24, 24 to 1.
        If Not If(_orientationNormaleErreursDepart, Not _orientationRetournee) Then Return point
        Return 25 - point
    End Function

End Class
