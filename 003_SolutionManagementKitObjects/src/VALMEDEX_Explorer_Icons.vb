''' <summary>
''' Places of the icons in the image list that VALMEDEX_Explorer.LoadImageList builds.
''' </summary>
Public Enum VALMEDEX_Explorer_Icons
    User = 20
    Users = 21
End Enum
