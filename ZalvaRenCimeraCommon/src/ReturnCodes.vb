''' <summary>
''' Return-code names used across Common, the server and the UI. Every vocabulary means the levels
''' ErrorInfo uses: 0 ok, 4 warning, above 4 failure (8 error or access denied, 12 severe).
''' </summary>
Public Module ReturnCodeLevels
    Public Const RC_SUCCESS As Integer = 0
    Public Const RC_NON_CRITICAL_ERROR As Integer = 4
    Public Const cintCimeraSystemMaxErrorLevel As Integer = 4
End Module

Public Enum RC
    OK = 0
    OKWarn = 4
End Enum

Public Enum ReturnCode
    Success = 0
    Warning = 4
End Enum

Public Enum eReturnCodes
    NoError = 0
    Warning = 4
End Enum

''' <summary>
''' Failure is the access-denied level: only codes above it are errors that end the caller.
''' </summary>
Public Enum ge_ReturnCode
    Success = 0
    Warning = 4
    Failure = 8
End Enum

Public Enum ge_ReturnCodes
    NO_ERROR_OCCURRED = 0
    WARNING_OCCURRED = 4
    NO_ACCESS_TO_RESOURCE = 8
End Enum

Public Enum ErrorCodes
    NoError = 0
    NotFound = 4
    Unauthorized = 8
    EC_FAILURE = 8
End Enum

''' <summary>
''' Kinds of publishable item; UserQuery and Dashboard are stored as PUBType "QRY" and "DSH".
''' </summary>
<Flags()>
Public Enum PublishableItemTypeFlags
    UserQuery = 1
    Dashboard = 2
    eAction = 4
    eBroadcast = 8
End Enum
