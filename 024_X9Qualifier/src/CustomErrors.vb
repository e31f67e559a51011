''' <summary>
''' Exit codes of the program itself (the command-line functions exit with their own codes).
''' </summary>
Public Enum CustomErrors
    SuccessAndExitApp = 0
End Enum

''' <summary>
''' The imaging (AMPLib) licence tiers that GetAMPLibLicenses derives from the licence bits; AMPLib
''' is the full library (MICR read, E13B and field parse).
''' </summary>
Public Enum LicAMPLibrary
    None = 0
    Basic = 1
    Speed = 2
    TIFFQualifier = 4
    ImageRepair = 8
    AMPLib = 16
End Enum
