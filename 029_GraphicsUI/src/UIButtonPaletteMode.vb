''' <summary>
''' Where a UIButton takes its colors from: the theme (Inherit), its own BackColor (UseBack) or none.
''' </summary>
Public Enum PaletteModes
    Inherit
    UseBack
    None
End Enum

Public Enum PaletteMode
    Inherit = PaletteModes.Inherit
    UseBack = PaletteModes.UseBack
    None = PaletteModes.None
End Enum

Public Enum UIButtonPaletteMode
    Inherit = PaletteModes.Inherit
    UseBack = PaletteModes.UseBack
    None = PaletteModes.None
End Enum
