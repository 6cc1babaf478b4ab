' Three cell kinds, numbered 0 to 2; Empty is the default zero.
Namespace CellKinds
Public Enum CellKind
    Empty = 0
    Bomb = 1
    Stopper = 2
End Enum
End Namespace
