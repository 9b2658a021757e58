''' <summary>
''' Enumerates five reasons, implicitly valued 0 through 4 in declaration order.
''' </summary>
Public Enum RaisonDiffere
    AucunCoupLegal
    DesIllisibles
    PositionIllisible
    PendantDiffere
    AucunDeplacementVu
End Enum
