' Log levels: each enum is the level argument of modFileFormatTools.AddLog(String, Integer), under
' the names the formats use. The numbers follow the levels the code passes as plain integers:
' 1 error, 2 warning, 3 information, 4 intermediate trace, 5 detailed trace, 6 debug and SQL text.

Public Enum EDILogType
    logWarning = 2
    logMonitor = 3
    logDetailed = 5
    logDebug = 6
End Enum

Public Enum tLogType
    LOG_TYPE_ERROR = 1
    LOG_TYPE_DEBUG = 5
    LOG_TYPE_SQL = 6
End Enum

Public Enum en_LogType
    LightTrace = 3
    IntermediaryTrace = 4
    FullTrace = 5
    DeepTrace = 6
End Enum

Public Enum ec_Tracelevel
    tlError = 1
    tlTimeStampSub = 4
    tlTimeStampSubSub = 5
    tlTimeStampSubSubSub = 6
End Enum

Public Enum PanelLogLevel
    Full = 6
End Enum

Public Enum en_MsgType
    Warning = 2
    Info = 3
    Verbose = 5
    Debug = 6
End Enum
