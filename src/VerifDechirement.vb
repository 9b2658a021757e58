''' <summary>
''' Interface extensible pour déterminer si un décor sur un pion est intact.
''' Le principe est : JugeDecorIntact.Ouvrir(calibration) crée une session avec
''' un modèle ; SessionJugeDecor.DecorIntact(...) interroge cette session.
''' </summary>
Public MustInherit Class JugeDecorIntact
    ''' <summary>
    ''' Ouvre une session d'analyse de décors à partir d'un modèle de
    ''' calibration et de l'image warpée du plateau.
    ''' Retourne Nothing si le modèle n'est pas exploitable.
    ''' </summary>
    Public MustOverride Function Ouvrir(ByVal warpCalibration As WarpCalibration, ByVal warp As OpenCvSharp.Mat) As SessionJugeDecor
End Class

''' <summary>
''' Session d'analyse de décors ouverte par un JugeDecorIntact.
''' </summary>
Public MustInherit Class SessionJugeDecor
    ''' <summary>
    ''' Détermine si le décor sur un pion est intact.
    ''' Paramètres :
    '''  - warp : image warpée du plateau (fournie par l'appelant).
    '''  - centre/rayon et numéros zone/slot : disques de calibration.
    '''  - couleur : couleur du pion à vérifier.
    ''' Retourne True si le décor de la couleur demandée est intact.
    ''' Remplit 'fraction' avec la mesure obtenue et 'seuil' avec le seuil
    ''' appliqué.
    ''' </summary>
    Public MustOverride Function DecorIntact(ByVal warp As OpenCvSharp.Mat, ByVal numeroZone As Integer,
                                             ByVal numeroSlot As Integer, ByVal centreX As Double, ByVal centreY As Double,
                                             ByVal rayon As Double, ByVal couleur As Integer, ByRef fraction As Double,
                                             ByRef seuil As Double) As Boolean

End Class
