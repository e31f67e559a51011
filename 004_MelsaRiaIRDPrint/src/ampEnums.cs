// Paper, font, alignment, scale, position, rotation, compression and duplex values of the IRD
// renderer and its outputs (x9Out), in the global namespace where the callers name them.

public enum ampALIGNMENT
{
    Near = 0,
    Center = 1,
    Far = 2
}

public enum ampSCALE
{
    /// <summary>Fit the canvas, keeping the aspect ratio.</summary>
    OS_BEST_FIT = 0,
    /// <summary>The given horizontal and vertical factors.</summary>
    NS_CUSTOM,
    ampSCALE_X_Y,
    ampSCALE_CUSTOM
}

public enum ampPOSITION
{
    UpperLeft = 0,
    Center,
    LowerRight
}

/// <summary>
/// Counter-clockwise rotation in degrees.
/// </summary>
public enum ampROTATION
{
    Angle0 = 0,
    Angle90 = 90,
    Angle180 = 180,
    Angle270 = 270
}

public enum ampCOMPRESSION
{
    None = 0,
    G4TIFF
}

public enum ampDUPLEX
{
    Simplex = 0,
    LongEdge,
    ShortEdge
}

public enum ampFONT_STROKE
{
}

public enum ampFONT_STYLE
{
}

public enum ampFONT_SPACING
{
}

public enum ampFONT_ORIENTATION
{
}

/// <summary>
/// IRD paper stocks the file devices offer.
/// </summary>
public enum ampPAPER
{
    Wide_IRD_Overet = 0,
    Wide_IRD_Rolled,
    Wide_IRD_Blank,
    Narrow_IRD_One_Up_Overet,
    Narrow_IRD_Overet,
    Narrow_IRD_Rolled,
    NarrowRL_One_Up_Overet,
    NarrowRL_Overet,
    NarrowRL_Rolled,
    Narrow_CustomRL_Light_Overet,
    Yellow_Overet_Narrow,
    Letter_104_Overet,
    Letter_57_Overet,
    Letter_262_Overet,
    Letter_262_Rolled,
    Halfletter_Qr_Overet,
    Halfletter_Qr_Rolled,
    Laser_Letter_1up_SkipControl,
    Laser_Letter_2up,
    Laser_Letter_2up_With_IRDEL,
    Laser_Letter_3up_SkipControl
}

/// <summary>
/// PCL page size codes.
/// </summary>
public enum pclPAPER
{
    Letter = 2
}

/// <summary>
/// Windows DMPAPER_* paper numbers, as the spooler reports them.
/// </summary>
public enum gdiPAPER : short
{
    DMPAPER_LETTER = 1
}
