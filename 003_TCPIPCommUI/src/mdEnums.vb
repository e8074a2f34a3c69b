''' <summary>
''' Shared enumerations: log verbosity levels from none to all, and a three-state usage flag.
''' </summary>
Public Module mdEnums

    Public Enum ServiceLogLevel
        NONE = 0
        ERRORS = 1
        MESSAGES = 2
        ALL = 3
    End Enum


    Public Enum PC_CADDIE_ID_USAGETYPE
        NotUsed = 0
        PropertySet = 1
        PropertyUnset = 2
    End Enum

End Module
