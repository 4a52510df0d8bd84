''' <summary>
''' No member has value 0, so a default-initialized variable holds an unnamed value rather than
''' WinAppInHouse.
''' </summary>
Public Enum LoggingOptionsTypes
    WinAppInHouse = 1   'THIS IS THE DEFAULT
    WinAppAtClient = 2
    ConsoleAppInHouse = 3
End Enum

Public Enum AppUiModes
    Manned = 1
    Unmanned = 2
End Enum

Public Enum AppLogDeliveryMethods   'How did the log file(s) get to my location?
    None
    SMTP
    AzCloud
End Enum

''' <summary>
''' Exception is 0, so an unset value reads as Exception.
''' </summary>
Public Enum AppLogMessageTypes
    Exception = 0
    ProcessStep = 1
    FunctionDetail = 2
End Enum

Public Enum AppLogMessageLevels
    Level_0 = 0
    Level_1 = 1
    Level_2 = 2
    Level_3 = 3
    Level_4 = 4
    Level_5 = 5
End Enum

Public Enum AppLogResultTypes
    Processing = 0
    Success = 1
    Failure = 2
End Enum
