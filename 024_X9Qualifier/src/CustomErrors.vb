''' <summary>
''' Exit codes of the program itself (the command-line functions exit with their own codes).
''' </summary>
Public Enum CustomErrors
    SuccessAndExitApp = 0
End Enum
