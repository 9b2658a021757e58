' Reads a rectified board photo and rebuilds the match board from it.
' SynchroniserPlateauDepuisPhotoAsync runs CheckerDetector on the image off the UI thread and
' counts each player's checkers per point from the slot states. It then derives borne-off counts
' from the missing checkers and writes the result into _boardManager and boardPanel before
' refreshing the display. Outcomes, anomalies and errors are all reported through RefreshStatus
' with text from Traduction.Tr. With appliquerAffichage False the same analysis runs but only the
' status message is produced.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports System.Drawing.Imaging
Imports Femto.BackgammonTypes


Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' pipValues holds the dice read from the photo; only its first two entries are used, and a
    ''' missing entry becomes a die value of 0. seulementDes has an effect only when
    ''' appliquerAffichage is also True.
    ''' </summary>
    Private Async Function SynchroniserPlateauDepuisPhotoAsync(
        warpFileName As String,
        pipValues As List(Of Integer),
        Optional appliquerAffichage As Boolean = True,
        Optional seulementDes As Boolean = False) As Task

        Try
            ' Dice-only mode returns before any image is read, so warpFileName is not used and no
            ' status message is written.
            If appliquerAffichage AndAlso seulementDes Then

                ' Seuls les dés sont concernés : on les reprend de la photo sans toucher
                ' à l'état saisi des dames.
                boardPanel.Dice1Value = If(pipValues.Count >= 1, pipValues(0), 0)
                boardPanel.Dice2Value = If(pipValues.Count >= 2, pipValues(1), 0)
                RefreshBoardUI()
                Return
            End If

            ' Étape asynchrone : la détection des dames par CheckerDetector est lancée
            ' en arrière-plan pour laisser l'interface réactive.
            Dim resultats As List(Of CheckerDetector.ZoneDetectionResult) = Nothing
            ' The lambda assigns resultats on the background thread, and it is read only after the
            ' Await completes; an exception thrown inside surfaces at the Await and reaches the
            ' Catch below.
            Await Task.Run(Sub()
                               ' Both Mats are disposed as soon as the analysis returns; annote is
                               ' a clone, so whatever AnalyserPlateau draws on it leaves the
                               ' source image unchanged.
                               Using warp As Mat = LireWarp(warpFileName), annote As Mat = warp.Clone()
                                   resultats = CheckerDetector.AnalyserPlateau(_warpCalibration, warp, annote)
                               End Using
                           End Sub)

            ' A Nothing result ends the method silently: the board is left unchanged and no status
            ' is posted.
            If resultats Is Nothing Then
                Return
            End If

            ' Comptage par zone selon l'état renvoyé par CheckerDetector :
            ' 1 → dames propres, 2 → dames du joker.
            Dim damesParPointPropres As New Dictionary(Of Integer, Integer)()
            Dim damesParPointJoker As New Dictionary(Of Integer, Integer)()
            Dim totalDamesPropresDown As Integer = 0
            Dim totalDamesPropresUp As Integer = 0

            For Each res As CheckerDetector.ZoneDetectionResult In resultats
                ' Slot states other than 1 and 2 are counted for neither player.
                Dim damesPropres As Integer = res.Slots.Where(Function(s) s.Etat = 1).Count()
                Dim damesJoker As Integer = res.Slots.Where(Function(s) s.Etat = 2).Count()

                ' ZoneJeuCamera converts the detector's zone number into the board point key used
                ' by both dictionaries.
                damesParPointPropres(ZoneJeuCamera(res.NumeroZone)) = damesPropres
                damesParPointJoker(ZoneJeuCamera(res.NumeroZone)) = damesJoker
                ' Down totals feed White and Up totals feed Black in every message and setter
                ' below.
                totalDamesPropresDown += damesPropres
                totalDamesPropresUp += damesJoker
            Next

            ' La barre n'est pas détectée sur la photo : elle reste à zéro.
            Dim damesBarreDown As Integer = 0
            Dim damesBarreUp As Integer = 0

            ' The anomaly checks only warn; the detected counts are still applied afterwards.
            If CInt(totalDamesPropresDown) + damesBarreDown > PasAngleModeleVideau Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.AnomalieDamesDetecteesSurPlateau",
                    "Anomalie : {0} dames de {1} détectées sur le plateau, plus de 15 impossible.", CInt(totalDamesPropresDown) + damesBarreDown, NomJoueurCouleur(PlayerColor.White)))
            End If
            If CInt(totalDamesPropresUp) + damesBarreUp > PasAngleModeleVideau Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.AnomalieDamesDetecteesSurPlateau", "Anomalie : {0} dames de {1} détectées sur le plateau, plus de 15 impossible.", CInt(totalDamesPropresUp) + damesBarreUp, NomJoueurCouleur(PlayerColor.Black)))
            End If

            ' Calcul des sorties : aucune sortie tant qu'il reste des dames hors de
            ' la maison du joueur.
            Dim sortieLoisDown As Integer = 0
            Dim sortieLoisUp As Integer = 0

            ' White's home is keys 1 to 6, so any own checker on a higher key forces zero borne
            ' off. Otherwise the missing checkers count as borne off. For instance, with
            ' PasAngleModeleVideau at 15 and 12 checkers detected, all on keys 1 to 6,
            ' sortieLoisDown becomes 3. Math.Max keeps the result at 0 when more checkers than the
            ' limit were detected.
            If damesParPointPropres.Where(Function(kvp) kvp.Key > 6).Select(Function(kvp) kvp.Value).Sum() > 0 Then
                sortieLoisDown = 0
            Else
                sortieLoisDown = Math.Max(0, PasAngleModeleVideau - totalDamesPropresDown - damesBarreDown)
            End If

            ' Black mirrors the rule: any joker checker on a key below
            ' DilatationDifferenceReferenceLogo forces zero borne off.
            If damesParPointJoker.Where(Function(kvp) kvp.Key < DilatationDifferenceReferenceLogo).Select(Function(kvp) kvp.Value).Sum() > 0 Then
                sortieLoisUp = 0
            Else
                sortieLoisUp = Math.Max(0, PasAngleModeleVideau - totalDamesPropresUp - damesBarreUp)
            End If

            ' Des dames manquent alors que d'autres sont encore hors de la maison :
            ' ce n'est pas une sortie légale, probablement un défaut de détection.
            If sortieLoisDown = 0 AndAlso damesParPointPropres.Where(Function(kvp) kvp.Key > 6).Select(Function(kvp) kvp.Value).Sum() > 0 AndAlso PasAngleModeleVideau - totalDamesPropresDown - damesBarreDown > 0 Then
                ' Reached only when checkers are missing but the home rule forced zero borne off,
                ' so the gap is reported instead of being applied.
                RefreshStatus(Traduction.Tr("frmMatch.etat.SortieIgnoreeManquanteMaisPion", "Sortie(s) de {0} ignorée(s) : {1} manquante(s) mais {2} pion(s) encore hors de la zone maison (1-6) — pas une sortie légale, probablement un défaut de détection.", NomJoueurCouleur(PlayerColor.White), CInt(PasAngleModeleVideau - totalDamesPropresDown - damesBarreDown), damesParPointPropres.Where(Function(kvp) kvp.Key > 6).Select(Function(kvp) kvp.Value).Sum()))
            End If
            If sortieLoisUp = 0 AndAlso damesParPointJoker.Where(Function(kvp) kvp.Key < DilatationDifferenceReferenceLogo).Select(Function(kvp) kvp.Value).Sum() > 0 AndAlso PasAngleModeleVideau - totalDamesPropresUp - damesBarreUp > 0 Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.SortieIgnoreeManquanteMaisPion2", "Sortie(s) de {0} ignorée(s) : {1} manquante(s) mais {2} pion(s) encore hors de la zone maison (19-24) — pas une sortie légale, probablement un défaut de détection.", NomJoueurCouleur(PlayerColor.Black), CInt(PasAngleModeleVideau - totalDamesPropresUp - damesBarreUp), damesParPointJoker.Where(Function(kvp) kvp.Key < DilatationDifferenceReferenceLogo).Select(Function(kvp) kvp.Value).Sum()))
            End If

            If appliquerAffichage Then
                ' Resynchronisation du plateau avec la photo : dames propres et dames
                ' du joker par point, puis barres, sorties et dés.
                For Each kvpPoint As KeyValuePair(Of Integer, Integer) In damesParPointPropres
                    ' Only keys present in damesParPointPropres are written, so points without a
                    ' detected zone keep their previous counts. Each key also exists in
                    ' damesParPointJoker because both dictionaries are filled together. The joker
                    ' count is passed before the own count.
                    _boardManager.SetPointCount(kvpPoint.Key, damesParPointJoker(kvpPoint.Key), kvpPoint.Value)
                Next
                _boardManager.SetBarCount(PlayerColor.White, damesBarreDown)
                _boardManager.SetBarCount(PlayerColor.Black, damesBarreUp)
                _boardManager.SetOffCount(PlayerColor.White, sortieLoisDown)
                _boardManager.SetOffCount(PlayerColor.Black, sortieLoisUp)
                boardPanel.Dice1Value = If(pipValues.Count >= 1, pipValues(0), 0)
                boardPanel.Dice2Value = If(pipValues.Count >= 2, pipValues(1), 0)
                ' The panel receives the updated manager before RefreshBoardUI redraws it.
                boardPanel.BoardManager = _boardManager
                RefreshBoardUI()
            End If

            ' In diagnostic mode the summary is prefixed to show that nothing was applied to the
            ' board.
            Dim prefixeDiagnostic As String = If(appliquerAffichage, "", "[Diagnostic, non appliqué] ")
            ' With two or more dice, only the first two are shown. This text is built directly and
            ' does not go through Traduction.Tr.
            Dim numeroDes As String = If(pipValues.Count = 0, "aucun dé lu", If(pipValues.Count = 1, $"1 dé lu ({pipValues(0)})", $"dés lus : {pipValues(0)}-{pipValues(1)}"))

            ' The bar figures here are always 0 because the bar is not read from the photo.
            RefreshStatus(Traduction.Tr("frmMatch.etat.PlateauResynchroniseFlecheBarreSortie", "{0}Dés : {1}. Plateau resynchronisé : {2} {3} flèche(s) + {4} barre + {5} sortie(s), {6} {7} flèche(s) + {8} barre + {9} sortie(s).", prefixeDiagnostic, numeroDes, NomJoueurCouleur(PlayerColor.White), CInt(totalDamesPropresDown), damesBarreDown, sortieLoisDown, NomJoueurCouleur(PlayerColor.Black), CInt(totalDamesPropresUp), damesBarreUp, sortieLoisUp))

        Catch ex As Exception
            ' Any failure during reading, detection or the board update becomes a status message
            ' instead of reaching the caller.
            RefreshStatus(Traduction.Tr("frmMatch.etat.ErreurPendantSynchronisationPlateau", "Erreur pendant la synchronisation du plateau : {0}", ex.Message))
        End Try

    End Function

End Class
