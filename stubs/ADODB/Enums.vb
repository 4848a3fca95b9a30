' Stands in for the ADODB COM library's enumerations (ADO's documented numeric values).
Namespace ADODB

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

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
        adStateConnecting = 2
        adStateExecuting = 4
        adStateFetching = 8
    End Enum

    Public Enum ParameterDirectionEnum
        adParamUnknown = 0
        adParamInput = 1
        adParamOutput = 2
        adParamInputOutput = 3
        adParamReturnValue = 4
    End Enum

    Public Enum FilterGroupEnum
        adFilterNone = 0
        adFilterPendingRecords = 1
        adFilterAffectedRecords = 2
        adFilterFetchedRecords = 3
        adFilterConflictingRecords = 5
    End Enum

    ''' <summary>
    ''' Like SchemaEnum, this holds only some of ADO's members, so code naming another one, such as
    ''' adVarChar, will not compile against this stub.
    ''' </summary>
    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adVariant = 12
        adDecimal = 14
        adBigInt = 20
        adLongVarBinary = 205
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
        adCmdText = 1
        adCmdTable = 2
        adCmdStoredProc = 4
        adCmdUnknown = 8
    End Enum

    Public Enum AffectEnum
        adAffectCurrent = 1
        adAffectGroup = 2
        adAffectAll = 3
    End Enum

    Public Enum SchemaEnum
        adSchemaColumns = 4
        adSchemaTables = 20
    End Enum

    Public Enum ConnectOptionEnum
        adConnectUnspecified = -1
        adAsyncConnect = 16
    End Enum

End Namespace
