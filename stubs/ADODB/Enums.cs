// Stand-in for the ADO 2.x COM library (ADODB): its enumerations, with ADO's documented values.
namespace ADODB
{
    public enum DataTypeEnum
    {
        adEmpty = 0, adTinyInt = 16, adSmallInt = 2, adInteger = 3, adBigInt = 20, adUnsignedTinyInt = 17,
        adUnsignedSmallInt = 18, adUnsignedInt = 19, adUnsignedBigInt = 21, adSingle = 4, adDouble = 5,
        adCurrency = 6, adDecimal = 14, adNumeric = 131, adBoolean = 11, adError = 10, adUserDefined = 132,
        adVariant = 12, adIDispatch = 9, adIUnknown = 13, adGUID = 72, adDate = 7, adDBDate = 133,
        adDBTime = 134, adDBTimeStamp = 135, adBSTR = 8, adChar = 129, adVarChar = 200, adLongVarChar = 201,
        adWChar = 130, adVarWChar = 202, adLongVarWChar = 203, adBinary = 128, adVarBinary = 204,
        adLongVarBinary = 205, adChapter = 136, adFileTime = 64, adPropVariant = 138, adVarNumeric = 139,
        adArray = 0x2000
    }

    public enum CommandTypeEnum
    {
        adCmdUnspecified = -1, adCmdText = 1, adCmdTable = 2, adCmdStoredProc = 4, adCmdUnknown = 8,
        adCmdFile = 256, adCmdTableDirect = 512
    }

    public enum ParameterDirectionEnum
    {
        adParamUnknown = 0, adParamInput = 1, adParamOutput = 2, adParamInputOutput = 3, adParamReturnValue = 4
    }

    public enum ParameterAttributesEnum
    {
        adParamSigned = 16, adParamNullable = 64, adParamLong = 128
    }

    public enum CursorLocationEnum
    {
        adUseNone = 1, adUseServer = 2, adUseClient = 3, adUseClientBatch = 3
    }

    public enum CursorTypeEnum
    {
        adOpenUnspecified = -1, adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3
    }

    public enum LockTypeEnum
    {
        adLockUnspecified = -1, adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3,
        adLockBatchOptimistic = 4
    }

    public enum ExecuteOptionEnum
    {
        adOptionUnspecified = -1, adAsyncExecute = 16, adAsyncFetch = 32, adAsyncFetchNonBlocking = 64,
        adExecuteNoRecords = 128, adExecuteStream = 1024, adExecuteRecord = 2048
    }

    public enum FieldAttributeEnum
    {
        adFldUnspecified = -1, adFldMayDefer = 2, adFldUpdatable = 4, adFldUnknownUpdatable = 8,
        adFldFixed = 16, adFldIsNullable = 32, adFldMayBeNull = 64, adFldLong = 128, adFldRowID = 256,
        adFldRowVersion = 512, adFldCacheDeferred = 4096, adFldIsChapter = 8192, adFldNegativeScale = 16384,
        adFldKeyColumn = 32768, adFldIsRowURL = 65536, adFldIsDefaultStream = 131072, adFldIsCollection = 262144
    }

    public enum PersistFormatEnum
    {
        adPersistADTG = 0, adPersistXML = 1
    }

    public enum ObjectStateEnum
    {
        adStateClosed = 0, adStateOpen = 1, adStateConnecting = 2, adStateExecuting = 4, adStateFetching = 8
    }

    public enum SearchDirectionEnum
    {
        adSearchForward = 1, adSearchBackward = -1
    }

    public enum BookmarkEnum
    {
        adBookmarkCurrent = 0, adBookmarkFirst = 1, adBookmarkLast = 2
    }

    public enum FilterGroupEnum
    {
        adFilterNone = 0, adFilterPendingRecords = 1, adFilterAffectedRecords = 2, adFilterFetchedRecords = 3,
        adFilterPredicate = 4, adFilterConflictingRecords = 5
    }

    public enum StreamTypeEnum
    {
        adTypeBinary = 1, adTypeText = 2
    }

    public enum ConnectModeEnum
    {
        adModeUnknown = 0, adModeRead = 1, adModeWrite = 2, adModeReadWrite = 3, adModeShareDenyRead = 4,
        adModeShareDenyWrite = 8, adModeShareExclusive = 12, adModeShareDenyNone = 16, adModeRecursive = 0x400000
    }

    public enum StreamOpenOptionsEnum
    {
        adOpenStreamUnspecified = -1, adOpenStreamAsync = 1, adOpenStreamFromRecord = 4
    }

    public enum SaveOptionsEnum
    {
        adSaveCreateNotExist = 1, adSaveCreateOverWrite = 2
    }

    public enum StreamReadEnum
    {
        adReadAll = -1, adReadLine = -2
    }

    public enum StreamWriteEnum
    {
        adWriteChar = 0, adWriteLine = 1
    }

    public enum EventReasonEnum
    {
        adRsnAddNew = 1, adRsnDelete = 2, adRsnUpdate = 3, adRsnUndoUpdate = 4, adRsnUndoAddNew = 5,
        adRsnUndoDelete = 6, adRsnRequery = 7, adRsnResynch = 8, adRsnClose = 9, adRsnMove = 10,
        adRsnFirstChange = 11, adRsnMoveFirst = 12, adRsnMoveNext = 13, adRsnMovePrevious = 14, adRsnMoveLast = 15
    }

    public enum EventStatusEnum
    {
        adStatusOK = 1, adStatusErrorsOccurred = 2, adStatusCantDeny = 3, adStatusCancel = 4,
        adStatusUnwantedEvent = 5
    }

    public enum AffectEnum
    {
        adAffectCurrent = 1, adAffectGroup = 2, adAffectAll = 3, adAffectAllChapters = 4
    }

    public enum CursorOptionEnum
    {
        adHoldRecords = 0x100, adMovePrevious = 0x200, adAddNew = 0x1000400, adDelete = 0x1000800,
        adUpdate = 0x1008000, adBookmark = 0x2000, adApproxPosition = 0x4000, adUpdateBatch = 0x10000,
        adResync = 0x20000, adNotify = 0x40000, adFind = 0x80000, adSeek = 0x400000, adIndex = 0x800000
    }

    public enum PositionEnum
    {
        adPosUnknown = -1, adPosBOF = -2, adPosEOF = -3
    }

    public enum PositionEnum_Param
    {
        adPosUnknown = -1, adPosBOF = -2, adPosEOF = -3
    }

    public enum EditModeEnum
    {
        adEditNone = 0, adEditInProgress = 1, adEditAdd = 2, adEditDelete = 4
    }

    public enum ConnectOptionEnum
    {
        adConnectUnspecified = -1, adAsyncConnect = 16
    }

    public enum LineSeparatorEnum
    {
        adLF = 10, adCR = 13, adCRLF = -1
    }
}
