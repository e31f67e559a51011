' The value sets of the enum-typed EXIF properties (EXIF 2.3 tag values).

Public Enum EXIF_ORIENTATION
    Undefined = 0
    TopLeft = 1
    TopRight = 2
    BottomRight = 3
    BottomLeft = 4
    LeftTop = 5
    RightTop = 6
    RightBottom = 7
    LeftBottom = 8
End Enum

Public Enum EXPOSURE_PROGRAM
    NotDefined = 0
    Manual = 1
    NormalProgram = 2
    AperturePriority = 3
    ShutterPriority = 4
    CreativeProgram = 5
    ActionProgram = 6
    PortraitMode = 7
    LandscapeMode = 8
End Enum

Public Enum SENSITIVITY_TYPE
    Unknown = 0
    StandardOutputSensitivity = 1
    RecommendedExposureIndex = 2
    ISOSpeed = 3
    SOSAndREI = 4
    SOSAndISOSpeed = 5
    REIAndISOSpeed = 6
    SOSAndREIAndISOSpeed = 7
End Enum

Public Enum METERING_MODE
    Unknown = 0
    Average = 1
    CenterWeightedAverage = 2
    Spot = 3
    MultiSpot = 4
    Pattern = 5
    PartialMetering = 6
    Other = 255
End Enum

Public Enum LIGHT_SOURCE
    Unknown = 0
    Daylight = 1
    Fluorescent = 2
    Tungsten = 3
    Flash = 4
    FineWeather = 9
    CloudyWeather = 10
    Shade = 11
    DaylightFluorescent = 12
    DayWhiteFluorescent = 13
    CoolWhiteFluorescent = 14
    WhiteFluorescent = 15
    WarmWhiteFluorescent = 16
    StandardLightA = 17
    StandardLightB = 18
    StandardLightC = 19
    D55 = 20
    D65 = 21
    D75 = 22
    D50 = 23
    ISOStudioTungsten = 24
    Other = 255
End Enum

Public Enum SENSING_METHOD
    NotDefined = 1
    OneChipColorArea = 2
    TwoChipColorArea = 3
    ThreeChipColorArea = 4
    ColorSequentialArea = 5
    Trilinear = 7
    ColorSequentialLinear = 8
End Enum

Public Enum FILE_SOURCE
    Others = 0
    ScannerOfTransparentType = 1
    ScannerOfReflexType = 2
    DSC = 3
End Enum

Public Enum SCENE_TYPE
    Unknown = 0
    DirectlyPhotographed = 1
End Enum

Public Enum EXPOSURE_MODE
    AutoExposure = 0
    ManualExposure = 1
    AutoBracket = 2
End Enum

Public Enum SCENE_CAPTURE_TYPE
    Standard = 0
    Landscape = 1
    Portrait = 2
    NightScene = 3
End Enum
