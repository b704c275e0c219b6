''' <summary>
''' Where an armor carries its weapons; NONE keeps the darts on their own bones.
''' </summary>
Public Enum eWeaponSet
    NONE = 0
End Enum
