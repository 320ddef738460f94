' Stand-in for the host's type library: its enums. Where the files in src/ name a member in their
' own ways, the aliases share its value.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFDataType
        SAFFlags = 3
        atInteger = 4
        db_Long = 4
        dtInteger = 4
        IT_I4 = 4
        la_int = 4
        SAFInteger = 4
        saFld_INT = 4
        SAFLong = 4
        SAFNumericType = 4
        saftINTEGER = 4
        db_Double = 5
        dtRate = 5
        la_float = 5
        SAFDouble = 5
        SAFNumeric = 5
        db_Float = 6
        dtDouble = 6
        IT_CY = 6
        la_money = 6
        SAFCurrency = 6
        SAFFloat = 6
        SAFFloatType = 6
        saftCURRENCY = 6
        TYPE_FLOAT8 = 6
        atDateTime = 7
        db_DateTime = 7
        dtDateTime = 7
        IT_DATE = 7
        la_date = 7
        SAFDate = 7
        saFld_DATE = 7
        saftDATE = 7
        TYPE_TIMESTAMP = 7
        atString = 8
        db_Text = 8
        dtString = 8
        IT_STR = 8
        la_text = 8
        SAFString = 8
        SAFText = 8
        SAFWChar = 8
        TYPE_STRING = 8
        db_Memo = 9
        dtLongText = 9
        IT_STR_MEMO = 9
        la_memo = 9
        SAFMemo = 9
        TYPE_MEMO = 9
        db_Boolean = 11
        dtBoolean = 11
        la_boolean = 11
        SAFBool = 11
        SAFBoolean = 11
        SAFPercent = 13
        IT_NUMERIC = 14
        saftFLOAT = 14
        db_Binary = 72
        dtID = 72
        IT_BIN_GUID = 72
        la_guid = 72
        SAFGUID = 72
        adVariant = 1000
        atTable = 1000
        dtExternType = 1000
        IT_OBJECT = 1000
        la_object = 1000
        saFld_RECORD = 1000
        SAFObject = 1000
        SAFObjectType = 1000
        saftREFERENCE = 1000
        TYPE_DATAOBJECT = 1000
    End Enum

    Public Enum ISAFFieldAttributeEnum
        SAFPrimaryKey = 2
        SAFNotNull = 3
        SAFForeignKey = 4
        ATT_SYSTEM = 5
        fieldNoSave = 5
        FilterSQL = 5
        HideNullValue = 5
        la_UFormat = 5
        SAFApplicationDefined = 5
        SAFDBSaveChanges = 5
        SAFFieldAttrEditable = 5
        SAFFlagIsUpdateable = 5
        safFldNOUPDATE = 5
        SafProtected = 5
        sSYSTEM_DEFINED = 5
        ATT_CASEINSENSITIVE = 6
        CodeData = 6
        fieldNotEmpty = 6
        la_NotNull = 6
        SafBaseRef = 6
        SAFFlagFieldSearchable = 6
        SAFNullable = 6
        SAFNullableField = 6
        sREQUIRED = 6
        fieldNoTransfer = 7
        la_Hidden = 7
        SAFFlagNotNull = 7
        SAFFormulaField = 7
        SAFNotEmpty = 7
        fieldDefaultValue = 8
        la_IsCalculated = 8
        SAFFlagFieldCustom = 8
        SAFIsCertified = 8
        SAFNoCopy = 8
        fieldReadOnly = 9
        la_Calculated = 9
        SAFFlagFieldInUpdate = 9
        SAFIsArray = 9
        SAFLinkField = 9
    End Enum

    Public Enum IndexTypeEnum
        AllowDuplicates = 1
        INDEX_INDEXED = 1
        itSECONDARY = 1
        la_indexNORMAL = 1
        NoneUnique = 1
        safIdxSECONDARYKEY = 1
        SAFIndexed = 1
        SAFNonUnique = 1
        SAFSimpleIndex = 1
        saNONUniqueIndex = 1
        sqlNonUnique = 1
        INDEX_PRIMARY = 2
        IsPrimaryKey = 2
        itPRIMARY = 2
        SAFClusteredIndexed = 2
        safIdxPRIMARYKEY = 2
        SAFPrimary = 2
        UnivocalIndex = 2
        INDEX_UNIQUE = 3
        itUNIQUESECONDARY = 3
    End Enum

    Public Enum LinkAttributeEnum
        la_link1N = 1
        lnkAllowUpdateChilds = 1
        Members = 1
        SAFCalculatedLink = 1
        SAFOwnership = 1
        la_Clustered = 2
        lnkByQuery = 2
        PermanentLink = 2
        SAFCluster = 2
        SAFDeleteCascade = 2
        CleanOnNullPK = 4
        la_Primary = 4
        lnkReadOnly = 4
        SAFDeleteDeep = 4
        SAFExcludeCount = 4
        la_link1 = 8
        lnkSingleRecord = 8
        SAFManualUpdate = 8
        SAFStaticLink = 8
        SmartLink = 8
        [Optional] = 16
        Outer = 32
        SafFetch = 64
        SafAutoCreate = 128
        saAutoInit = 256
        saLinkParent = 512
        altKeyNotNull = 1024
        la_LinkForUpdate = 16384
        LATT_SINGLEROW = 16384
        lnkAllowUpdate = 16384
        SAFAttachedObject = 16384
        SAFDeleteFree = 16384
        SafIsInternal = 16384
        safLinkNOUPDATE = 16384
        SAFLockData = 16384
        TryLink = 16384
    End Enum

    Public Enum ISAFObjectAttributeEnum
        ATT_UPDATING = 3
        censorDeleteChildsFlag = 3
        la_BHasMultiOwners = 3
        MultiEditable = 3
        SAFDBDeleteWProc = 3
        SAFHasOrder = 3
        SAFObjectAttrReadOnly = 3
        SafObjectEOF = 3
        safObjMASTERLOCK = 3
        SAFRequerySupport = 3
        sfoChangesPending = 3
        sFROZEN = 3
        ATT_RECINERROR = 6
        censorSoftDelete = 6
        la_HasRels = 6
        SAFDBInsertWProc = 6
        SAFDeferredDeleteFlag = 6
        SAFHasCycle = 6
        SAFObjectAttrHandlerEvent = 6
        SafObjectIsDeleted = 6
        safObjMEMBERLOCK = 6
        SelectDistinct = 6
        sfoUpdatePending = 6
        sIS_DOCUMENT = 6
        SAFObjectSplitFields = 7
        SAFErrorDescription = 37
        SafObjectClusteredDef = 55
        SAFDependencies = 56
        ATT_VTABLEID = 57
        censorInternalObjType = 57
        FlatObjectFields = 57
        la_ObjectStructureCache = 57
        SAFHelpContextID = 57
        SAFNaturalTable = 57
        SafObjectLastControllerDefined = 57
        SAFThisClassId = 57
        sSUBTYPE = 57
        SAFIsNew = 58
        ATT_ISSILENT = 59
        censorSimultaneousUpdatingFlag = 59
        la_WasErrorOnUpdate = 59
        SAFFlagNotValid = 59
        SAFIsRollBack = 59
        sCANCELED = 59
        SAFSelectQuery = 60
        SAFSelectTarget = 61
    End Enum

    Public Enum ISAFConnectAttributeEnum
        Clustered = 1
    End Enum

    Public Enum SAFRecordSetType
        la_OpenForUpdate = 1
        SAFRSObject = 1
        saftypeKeySet = 1
        SAFUserOnline = 1
        saRecOpenDynamicReadOnly = 1
        la_ForwardOnly = 2
        SAFNonUpdateable = 2
        SAFRSKeyset = 2
        la_Snapshot = 3
        Pessimistic = 3
        SAFForwardOnly = 3
        SAFRSStatic = 3
        saftypeDefault = 3
        saRecOpenForwardOnly = 4
        Activate = 5
        [Create] = 6
        [Update] = 7
        rsDocument = 8
        SAFReadOnly = 9
    End Enum

    Public Enum SAFLanguageEnum
        lDefault = 1
        lUser = 2
    End Enum

    Public Enum SAFFindDirectionEnum
        foEqual = 0
        SAF_Forward = 0
        SAFFindFirst = 0
        SAFFindFromBeginning = 0
        safFindNEXT = 0
        saFindDefault = 0
    End Enum

    Public Enum SQLExecuteEnum
        sqlexecIndex = 0
        saExecNoLogs = 1
        la_ExecuteNoRecs = 2
        SQLNoRecords = 2
        la_ExecuteMacros = 3
        SQLDefault = 3
        ExecuteNone = 4
        SQLExecuteDefault = 5
        SQLExecuteDuplicateKeyIgnore = 6
    End Enum

    Public Enum SAFMsgBoxStyle
        la_OKOnly = 0
        SAFOKOnly = 0
        la_YesNo = 4
        SAFYesNo = 4
        YesNo = 4
        la_Question = 32
        Question = 32
        SAFQuestion = 32
        Exclamation = 48
        la_Exclamation = 48
        msgboxExclamation = 48
        SAFExclamation = 48
        DefaultButton2 = 256
        la_DefaultButton2 = 256
        SAFDefaultButton2 = 256
    End Enum

    Public Enum SAFMsgBoxResult
        la_Yes = 6
        SAFMsgYes = 6
        SAFYes = 6
    End Enum

    Public Enum enuSAFNotifies
        notifyAddBarStripsCount = 1
        notifyInitDocProgress = 2
        SAFNotifyStatus = 2
        notifyDelBarStrip = 3
        SAFNotifyEndOfTask = 3
    End Enum

    Public Enum OptionSectionEnum
        osSystem = 0
    End Enum

    Public Enum LogActionEnum
        aUpdate = 4
    End Enum

    ''' <summary>The bare constants CDMovement.vb and CPReport.vb use unqualified.</summary>
    Public Module SAFConstants
        Public Const SAFDT_LONG As SAFDataType = 4
        Public Const SAFDT_STRING As SAFDataType = 8
        Public Const SAFDT_DATE As SAFDataType = 7
        Public Const SAFDT_CURRENCY As SAFDataType = 6
        Public Const SAFDT_DOUBLE As SAFDataType = 5
        Public Const SAFDT_LOGICAL As SAFDataType = 11
        Public Const SAFDT_TEXT As SAFDataType = 9
        Public Const SAFDT_GUID As SAFDataType = 72
        Public Const SAFDT_OBJECT As SAFDataType = 1000
        Public Const SAFFA_CANCOPY As ISAFFieldAttributeEnum = 7
        Public Const SAFFA_ALLOWZEROLENGTH As ISAFFieldAttributeEnum = 6
        Public Const SAFFA_NOSAVETOLIB As ISAFFieldAttributeEnum = 5
        Public Const SAFFA_RESULTFIELD As ISAFFieldAttributeEnum = 8
        Public Const SAFFA_LINKCHILDFIELD As ISAFFieldAttributeEnum = 9
        Public Const SAFIDX_NORMAL As IndexTypeEnum = 1
        Public Const SAFIDX_PRIMARY As IndexTypeEnum = 2
        Public Const LF_AUTOINSERT As LinkAttributeEnum = 8
        Public Const LF_AUTOUPDATE As LinkAttributeEnum = 2
        Public Const LF_LINKLEFT As LinkAttributeEnum = 4
        Public Const LF_SIMPLEQUERY As LinkAttributeEnum = 1
        Public Const LF_READONLY As LinkAttributeEnum = 16384
        Public Const SAFCanSave As ISAFObjectAttributeEnum = 59
        Public Const SAFOA_HASHELP As ISAFObjectAttributeEnum = 3
        Public Const SAFOA_NODEFAULTEDIT As ISAFObjectAttributeEnum = 6
        Public Const SAFOA_LOCATION As ISAFObjectAttributeEnum = 57
        Public Const NOTIFY_BEGIN As enuSAFNotifies = 1
        Public Const NOTIFY_PROGRESS As enuSAFNotifies = 2
        Public Const NOTIFY_END As enuSAFNotifies = 3
    End Module
End Namespace
