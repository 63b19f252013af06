' Stand-in for ActiveX Data Objects (ADODB): the enums the code and this stand-in use, with ADO's values.

Public Enum DataTypeEnum
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adDate = 7
    adBoolean = 11
    adVariant = 12
    adDecimal = 14
    adUnsignedTinyInt = 17
    adUnsignedSmallInt = 18
    adBigInt = 20
    adGUID = 72
    adChar = 129
    adWChar = 130
    adNumeric = 131
    adDBDate = 133
    adDBTime = 134
    adDBTimeStamp = 135
    adVarNumeric = 139
    adVarChar = 200
    adLongVarChar = 201
    adVarWChar = 202
    adLongVarWChar = 203
    adLongVarBinary = 205
End Enum

Public Enum CursorLocationEnum
    adUseServer = 2
    adUseClient = 3
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum IsolationLevelEnum
    adXactReadCommitted = 4096
    adXactRepeatableRead = 65536
    adXactSerializable = 1048576
End Enum

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockPessimistic = 2
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

''' <summary>
''' Only adCmdText and adCmdTable exist here; ADO's CommandTypeEnum also has adCmdStoredProc (4),
''' adCmdUnknown (8), adCmdFile and adCmdTableDirect.
''' </summary>
Public Enum CommandTypeEnum
    adCmdText = 1
    adCmdTable = 2
End Enum
