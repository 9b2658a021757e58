' Declares two states, ARetraiter (value 0) and Retraite (value 1).
Option Explicit On

Public Enum EtatDiffere

    ARetraiter
    Retraite

End Enum
