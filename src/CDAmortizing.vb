' Implements the amortization document as a COM-visible ISAFObject wrapper. The SAFConnect setter
' obtains an inner object from the connection and builds its field list, and nearly every other
' member forwards to that inner object, so the connection must be assigned before anything else is
' touched. Update and Delete add document rules around the inner calls: saves are routed through a
' GDocument object, and certified or superseded documents are refused. CreateCDAmortizing, reached
' through Execute, deletes the document's rows and regenerates one amortization row per capital
' asset per month from the history in CADocRow. Text comparison mode makes every string comparison
' here case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' Exposed to COM under its ProgId with no generated class interface, so COM clients see the object
''' only through ISAFObject, which is declared as the default interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ProgId("CDAmortizing_NET.CDAmortizing")> _
Public Class CDAmortizing
	Implements ISAFObject

	''' <summary>
	''' Connection used for SQL execution, translation, object creation and the current user's ID.
	''' The first time it is assigned, it also supplies the inner object.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner generic object that stores the fields and records. Nearly every ISAFObject member here
	''' only forwards to it, so it must exist before any such call, and only the SAFConnect setter
	''' creates it.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Held only so the Parent property can return it; no other member of this class reads it.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Keeps its initial value until IsValid fails, which is the only place that assigns it.
	''' Attributes(SAFErrorDescription) returns it.
	''' </summary>
	Private mErrorDescription As String = ""

    ''' <summary>
    ''' Called by AddNew after the inner record has been created, so these assignments land on the
    ''' new record.
    ''' </summary>
    Private Sub OnAddNew()
        ' DocName is assigned as a plain value through let_Field, while REFTYPE goes through the
        ' default Field property. Both values are fixed, so every new record starts with the
        ' DocName that the select query in InitFields and the SQL in CreateCDAmortizing filter on.
        mData.let_Field("DocName", "CDAmortizing")
        mData.Field("REFTYPE") = "CADocument"
    End Sub

    ''' <summary>
    ''' Runs before the inner Delete and stops it by raising an error, so a refused deletion never
    ''' reaches the inner object. It applies two rules: a certified document cannot be deleted, and
    ''' a document cannot be deleted while any amortization document in GDocument has a strictly
    ''' later DocDate. Amortization documents can therefore be removed only from the newest
    ''' backwards.
    ''' </summary>
    Private Sub OnDelete()
        ' The field value itself is the condition, so a certified document raises at once and the
        ' later-document query never runs.
        If mData.Field("ISCertified") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 612)
        End If
		
		Dim rs As ISAFObject
		' TOP 1 is enough because only existence matters. The comparison is strict, so another
		' amortization document dated the same day does not block deletion. CreateCDAmortizing
		' uses an inclusive comparison for its own check.
		rs = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID FROM GDocument A " & "WHERE DocName = 'CDAmortizing' AND DocDate > " & SQLDate(mData.Field("DocDate"), False, True), "", "", "", SAFRecordSetType.saftypeDefault)
		If Not rs.EOF Then
			' The recordset is released before raising, because the raise leaves the method and
			' the release after the If would not run.
			rs = Nothing
			Err.Clear()
			Err.Source = "SAFServer"
			Err.Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & mSAFConnect.Parent.Translate("CADocRow", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
			Err.Raise(vbObjectError + 525)
		End If
		rs = Nothing
	End Sub
	
	''' <summary>
	''' Saving has two phases. First, GDocument's DocUpdate handler receives the inner data object
	''' under the DocObj key. Only when it reports success is the inner record written. A failed
	''' DocUpdate rolls back the pending edit through CancelUpdate, resets
	''' censorSimultaneousUpdatingFlag to False and returns False without calling the inner Update.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        With mData
            If .Attributes(ISAFObjectAttributeEnum.SAFIsNew) Then
                ' Only new documents are touched. An empty PartnerName becomes a single space, so
                ' the field is not empty, as the fieldNotEmpty attribute on PARTNERNAME in
                ' InitFields requires.
                If CStr(.Field("PartnerName")) = "" Then
                    .let_Field("PartnerName", " ")
                End If
            End If
        End With
		
		Dim lGDocument As ISAFObject = mSAFConnect.Parent.NewObject("GDocument")
		Dim lParams As ISAFParams = mSAFConnect.Parent.newISAFParams
		
		' The inner object, not this wrapper, is handed over under the DocObj key of a new
		' parameter set.
		ParamsValue(lParams, "DocObj") = mData
		
		' CBool is applied because Execute returns Object. If the result cannot be converted, this
		' line raises and Update leaves by exception instead of returning False.
		If Not CBool(lGDocument.Execute("DocUpdate", lParams, 0)) Then
			ISAFObject_CancelUpdate()
			mData.let_Attributes(ISAFObjectAttributeEnum.censorSimultaneousUpdatingFlag, False)
			ISAFObject_Update = False
			Exit Function
		End If
		
		lParams = Nothing
		lGDocument = Nothing
		
		' A GUID is generated only when DocGUID is still empty and only after DocUpdate has
		' succeeded, so a rejected save does not assign one. A document that already has a GUID
		' keeps it on every later save.
		If CStr(mData.Field("DocGUID")) = "" Then
            mData.let_Field("DocGUID", System.Guid.NewGuid.ToString())
        End If

        ' The inner Update's result becomes the result of the whole save.
        ISAFObject_Update = mData.Update
	End Function
	
	''' <summary>
	''' OnDelete raises when it refuses, so the inner Delete runs only when both of its checks pass.
	''' </summary>
	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		OnDelete()
		ISAFObject_Delete = mData.Delete
	End Function
	
    ''' <summary>
    ''' Completes a save by passing the parameters to GDocument's AfterUpdate handler. If the
    ''' parameters carry no DocObj, this type is loaded by the first ID value and stored there
    ''' first, so the handler always receives a document object. The function never assigns a
    ''' result, so it returns Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        Dim DocObj As ISAFObject
        ' Reading a missing key may raise, so errors are ignored for this single read only. DocObj
        ' then stays Nothing, which triggers the load below.
        On Error Resume Next
        DocObj = ParamsValue(pParams, "DocObj")
        On Error GoTo 0
        If DocObj Is Nothing Then
            ' The loaded object is stored in the parameters, not in DocObj, because DocObj is
            ' reused straight afterwards for the GDocument instance.
            ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "ID=" & CStr(ParamsValue(pParams, "ID", "1")), "", SAFRecordSetType.saftypeKeySet)
        End If

        ' DocObj now holds a new GDocument, which receives the same parameter set, including any
        ' document stored above.
        DocObj = mSAFConnect.Parent.NewObject("GDocument")
        DocObj.Execute("AfterUpdate", pParams, 0)
        DocObj = Nothing
    End Function

    ''' <summary>
    ''' Regenerates the amortization rows of one CDAmortizing document. It validates the document,
    ''' works out PrevDocDate (the first date to amortize), deletes the document's existing rows,
    ''' and then walks a recordset ordered by asset, date and ID. Values are accumulated month by
    ''' month, and one CADocRow row is inserted per asset and month whose computed amount is
    ''' positive. Returns True on success, and Nothing on any refusal or error, because every error
    ''' jumps to the shared cleanup at Err1 and is not rethrown.
    ''' </summary>
    Public Function CreateCDAmortizing(ByRef pParams As ISAFParams) As Object
        Dim CADocument As ISAFObject
        Dim CADocumentRowRS As ISAFObject
        Dim AccountingYearRS As ISAFObject
        ' Rate is the latest rate seen on a row and takes effect from the next month. DRate is the
        ' rate applied to the month being closed. Rows whose DepreciationBegin is C also set DRate
        ' directly, so their rate applies in their own month.
        Dim Rate As Double
        ' Running totals after every row consumed so far; each Ref variable is the same total
        ' taken from the Ref columns. DepreciatedCost is reduced by every month's amortization, so
        ' it holds the value still left to amortize.
        Dim BasicCost As Decimal
        Dim BasicCostRef As Decimal
        Dim DepreciatedCost As Decimal
        Dim DepreciatedCostRef As Decimal
        ' The Before totals are the base for the current month. They are copied from the running
        ' totals when a month closes. Rows with DepreciationBegin C also add to them at once, so
        ' only those rows count in the month they are posted.
        Dim BasicCostBefore As Decimal
        Dim BasicCostBeforeRef As Decimal
        Dim DepreciatedCostBefore As Decimal
        Dim DepreciatedCostBeforeRef As Decimal
        ' Remaining value before the month's deduction. It is written to IDepreciatedCost of the
        ' inserted row.
        Dim OpeningDepreciatedCost As Decimal
        Dim OpeningDepreciatedCostRef As Decimal
        Dim BQ As Double
        Dim DRate As Double
        ' When True, the main amount is rounded to the nearest 0.05. The Ref amount is never
        ' rounded this way.
        Dim IsApproximated As Boolean
        ' When True, the check for another amortization document dated on or after this one is
        ' skipped.
        Dim NoCheck As Boolean

        ' Amounts to post for the month being closed. Both are cleared after each insert, so they
        ' do not carry into the next month's row.
        Dim QTotalAmount As Decimal
        Dim QTotalAmountRef As Decimal

        ' Names of per-user work tables. They stay empty unless the branch that creates the tables
        ' runs, and the cleanup at Err1 drops a table only when its name is set.
        Dim CPMovementTable As String = ""
        Dim BalanceTable As String = ""
        Dim ActionsTable As String = ""

        Dim IDCADocument As Integer
        Dim DocDate As Date
        Dim PrevDocDate As Date
        ' Derived from the accounting-year table below. PrevDocDate is moved forward to it when it
        ' lies after PrevDocDate and before DocDate.
        Dim AccBookingDate As Date
        Dim RowDate As Date
        Dim PeriodBegin As Date
        Dim PeriodEnd As Date
        Dim IDCRCapitalAssets As Integer
        Dim LastID As Integer
        ' IDCRCapitalAssets is the asset being processed. IsFirst means the current row starts a
        ' new asset. Done means the current asset has no unconsumed rows left. NeedAlert means the
        ' pending dimension IDs should be copied into the ones that inserts use.
        Dim NeedAlert As Boolean
        Dim IsFirst As Boolean
        Dim Done As Boolean
        Dim i As Integer

        ' The Q variables hold dimension IDs taken from the most recent receipt or movement row.
        ' The Cur variables hold the IDs that inserted rows actually use. Q is copied to Cur only
        ' when NeedAlert is set, and that timing decides whether a change applies to the current
        ' month or to the next.
        Dim QIDBRAccount, QIDCACat1, QIDCACat2, QIDWorker, QIDWorker2, QIDStore1, QIDStore2, QIDProject1, QIDProject2, QIDDepartment1, QIDDepartment2, QIDArticle1, QIDArticle2, QIDUnit, QIDPartner As Integer
        Dim CurIDBRAccount, CurIDCACat1, CurIDCACat2, CurIDWorker, CurIDWorker2, CurIDStore1, CurIDStore2, CurIDProject1, CurIDProject2, CurIDDepartment1, CurIDDepartment2, CurIDArticle1, CurIDArticle2, CurIDUnit, CurIDPartner As Integer
        ' The register arrays are sized by the ReDim statements further down and used at indexes 1
        ' to 5 only.
        Dim QIDGARegister1(), QIDGARegister2(), QIDGBRegister1(), QIDGBRegister2() As Integer
        Dim CurIDGARegister1(), CurIDGARegister2(), CurIDGBRegister1(), CurIDGBRegister2() As Integer

        Dim CallBack As ISAFCallback = Nothing

        CreateCDAmortizing = Nothing
        ' From here on, any runtime error jumps to Err1. Err1 drops the work tables and returns
        ' whatever result has been set, which is Nothing unless the run completed.
        On Error GoTo Err1

        ' Each optional flag is read with errors suppressed, so a value that CBool cannot convert
        ' leaves the flag False instead of aborting the run.
        If pParams.Exists("IsApproximated") Then
            On Error Resume Next
            IsApproximated = CBool(ParamsValue(pParams, "IsApproximated"))
            On Error GoTo Err1
        End If

        If pParams.Exists("NoCheck") Then
            On Error Resume Next
            NoCheck = CBool(ParamsValue(pParams, "NoCheck"))
            On Error GoTo Err1
        End If

        ' CallBack is optional. Every progress call and message box below is guarded by a Nothing
        ' check, so the run also works without a user interface.
        If pParams.Exists("CallBack") Then
            CallBack = ParamsValue(pParams, "CallBack")
        End If

        If Not CallBack Is Nothing Then
            ' Init notify
            CallBack.Notify(1001, enuSAFNotifies.notifyAddBarStripsCount, "", 6)
        End If

        ' Without an ID parameter there is nothing to process, and the function returns Nothing
        ' before any work table exists.
        If ParamsCount(pParams, "ID") < 1 Then
            Exit Function
        End If

        ' Only the first ID value is read, even when the ID parameter holds several.
        IDCADocument = ParamsValue(pParams, "ID", "1")

        CADocument = mSAFConnect.Parent.InitObject("CDAmortizing", "", "ID=" & CStr(IDCADocument), "", SAFRecordSetType.saftypeKeySet)
        ' Both Or operands are evaluated, so a Nothing document raises on EOF. The active handler
        ' then sends that error to Err1 as well, and both cases end the same way.
        If CADocument Is Nothing Or CADocument.EOF Then
            GoTo Err1
        End If

        ' Certified documents are never recalculated. The user is told why only when a callback is
        ' available.
        If CBool(CADocument.Field("IsCertified")) Then
            If Not CallBack Is Nothing Then
                CallBack.MsgBox(0, mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.msgboxExclamation, "", "", 0)
            End If
            GoTo Err1
        End If

        If Not NoCheck Then
            ' Only the latest amortization document may be recalculated. Any other CDAmortizing
            ' document dated on or after this one blocks the run unless NoCheck is set.
            CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID FROM CADocument A " & "WHERE DocName='CDAmortizing' AND ID<>" & CStr(IDCADocument) & " AND DocDate>=" & SQLDate(CADocument.Field("DocDate"), False, False), "", "", "", SAFRecordSetType.saftypeDefault)
            If Not CADocumentRowRS.EOF Then
                CADocumentRowRS = Nothing
                If Not CallBack Is Nothing Then
                    CallBack.MsgBox(0, mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & mSAFConnect.Parent.Translate("CDAmortizing", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.msgboxExclamation, "", "", 0)
                End If
                GoTo Err1
            Else
                CADocumentRowRS = Nothing
            End If
        End If

        If Not CallBack Is Nothing Then
            ' Init notify
            CallBack.Notify(1001, enuSAFNotifies.notifyInitDocProgress, "", Nothing)
        End If

        ' DocDate is the last date the run amortizes up to. Rows dated after it are never read.
        DocDate = CADocument.Field("DocDate")

        ' PrevDocDate is the first date to amortize. When earlier amortization rows exist, it is
        ' the day after the latest one. Because inserted rows are dated on a month's last day,
        ' this is normally the first of the month after the last run.
        CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(DocDate) AS DDate FROM CADocRow WHERE DocName = 'CDAmortizing' AND DocDate < " & SQLDate(DocDate, False, False), "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        If CInt(CADocumentRowRS.Field("C")) = 0 Then
            CADocumentRowRS = Nothing
            ' With no earlier amortization, the start is the earliest row of any other document up
            ' to DocDate, ignoring consumptions. Rows whose DepreciationBegin is N count from one
            ' month later. A row dated the 17th with N gives the 17th of the next month, and the
            ' truncation below turns that into the 1st of that month.
            CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT count(*) as C, min(DateAdd(m, case when DepreciationBegin='N' then 1 else 0 end, DocDate)) AS DDate" & vbCrLf & "FROM CADocRow" & vbCrLf & "WHERE IDCADocument<>" & CStr(IDCADocument) & " AND DocDate<=" & SQLDate(DocDate, False, False) & " AND DocName<>'CDConsumption'", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
            If CInt(CADocumentRowRS.Field("C")) = 0 Then
                CADocumentRowRS = Nothing
                ' As a last resort, a same-day amortization row supplies the date. With none at
                ' all there is nothing to amortize, and the run ends at Err1.
                CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(DocDate) AS DDate FROM CADocRow WHERE DocName = 'CDAmortizing' AND DocDate = " & SQLDate(DocDate, False, False), "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
                If CInt(CADocumentRowRS.Field("C")) = 0 Then
                    GoTo Err1
                Else
                    ' The same field is read again right after the If, where the date is also
                    ' truncated to the first of its month.
                    PrevDocDate = CADocumentRowRS.Field("DDate")
                End If
            End If
            PrevDocDate = CADocumentRowRS.Field("DDate")
            ' Truncates to the first of the month: AddDays(1 - Day) takes the 17th back 16 days to
            ' the 1st.
            PrevDocDate = PrevDocDate.AddDays(1 - PrevDocDate.Day)
            CADocumentRowRS = Nothing
        Else
            ' The day after the latest earlier amortization row; a row dated on a month's last day
            ' gives the next month's 1st.
            PrevDocDate = CDate(CADocumentRowRS.Field("DDate")).AddDays(1)
        End If

        ' Runs the same three-step lookup again with unchanged inputs, so PrevDocDate comes out as
        ' in the first pass.
        CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(DocDate) AS DDate FROM CADocRow WHERE DocName = 'CDAmortizing' AND DocDate < " & SQLDate(DocDate, False, False), "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        If CInt(CADocumentRowRS.Field("C")) = 0 Then
            CADocumentRowRS = Nothing
            CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT count(*) as C, min(DateAdd(m, case when DepreciationBegin='N' then 1 else 0 end, DocDate)) AS DDate" & vbCrLf & "FROM CADocRow" & vbCrLf & "WHERE IDCADocument<>" & CStr(IDCADocument) & " AND DocDate<=" & SQLDate(DocDate, False, False) & " AND DocName<>'CDConsumption'", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
            If CInt(CADocumentRowRS.Field("C")) = 0 Then
                CADocumentRowRS = Nothing
                CADocumentRowRS = mSAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(DocDate) AS DDate FROM CADocRow WHERE DocName = 'CDAmortizing' AND DocDate = " & SQLDate(DocDate, False, False), "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
                If CInt(CADocumentRowRS.Field("C")) = 0 Then
                    GoTo Err1
                Else
                    PrevDocDate = CADocumentRowRS.Field("DDate")
                End If
            End If
            PrevDocDate = CADocumentRowRS.Field("DDate")
            PrevDocDate = PrevDocDate.AddDays(1 - PrevDocDate.Day)
            CADocumentRowRS = Nothing
        Else
            PrevDocDate = CDate(CADocumentRowRS.Field("DDate")).AddDays(1)
        End If

        If Not CallBack Is Nothing Then
            ' Init notify
            CallBack.Notify(1001, enuSAFNotifies.notifyInitDocProgress, "", Nothing)
        End If

        ' An upper bound of 5 gives six slots. The loops below use indexes 1 to 5, matching the
        ' field suffixes Register1 to Register5.
        ReDim QIDGARegister2(5)
        ReDim QIDGBRegister2(5)
        ReDim QIDGARegister1(5)
        ReDim QIDGBRegister1(5)
        ReDim CurIDGARegister2(5)
        ReDim CurIDGBRegister2(5)
        ReDim CurIDGARegister1(5)
        ReDim CurIDGBRegister1(5)

        ' Years are read newest first. The first row is skipped, the second sets AccBookingDate to
        ' its start plus one day, and a third row, if present, overwrites it. With three or more
        ' years the result is the third-newest start plus one day; with exactly two, the
        ' second-newest. With fewer, it stays at Date's minimum value, so the adjustment further
        ' down can never apply.
        AccountingYearRS = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        With AccountingYearRS
            If Not .EOF Then
                .NextRec()
                If Not .EOF Then
                    AccBookingDate = .Field("AccYearBegin")
                    AccBookingDate = AccBookingDate.AddDays(1)
                    .NextRec()
                    If Not .EOF Then
                        AccBookingDate = .Field("AccYearBegin")
                        AccBookingDate = AccBookingDate.AddDays(1)
                    End If
                End If
            End If
        End With
        AccountingYearRS = Nothing

        ' The document's own rows are removed before anything else is read, so the counts and
        ' recordsets below never include the rows this run is about to regenerate.
        mSAFConnect.ExecuteSQL("DELETE FROM CADocRow WHERE IDCADocument = " & CStr(IDCADocument), SQLExecuteEnum.saExecNoLogs)

        ' AccountingYearRS is reused here for CADocRow data. It chooses between two sources. With
        ' no earlier amortization, every row up to DocDate is replayed from the beginning.
        ' Otherwise, each asset starts from an opening balance computed in SQL, followed by its
        ' rows from PrevDocDate to DocDate.
        AccountingYearRS = mSAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(DocDate) AS DDate FROM CADocRow WHERE DocName = 'CDAmortizing' AND DocDate < " & SQLDate(DocDate, False, False), "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        If CInt(AccountingYearRS.Field("C")) = 0 Then
            AccountingYearRS = Nothing
            ' In this branch, DName and DRate are aliases of DocName and DepreciationRate, which
            ' gives both recordset shapes the column names the loop reads.
            AccountingYearRS = mSAFConnect.Parent.InitObject("SELECT R.*, R.DocName AS DName, R.DepreciationRate AS DRate FROM CADocRow R " & "WHERE R.DocDate <= " & SQLDate(DocDate, False, False) & " ORDER BY R.IDCRCapitalAssets, R.DocDate, R.ID", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        Else
            ' Same rule as the earlier lookup: the day after the latest earlier amortization row.
            PrevDocDate = AccountingYearRS.Field("DDate")
            PrevDocDate = PrevDocDate.AddDays(1)
            ' Moves the start forward to AccBookingDate only when that date lies after PrevDocDate
            ' and before DocDate. The skipped months get no amortization rows, because the opening
            ' balance below already sums every row before the new start.
            If PrevDocDate < AccBookingDate Then
                If AccBookingDate < DocDate Then
                    PrevDocDate = AccBookingDate
                End If
            End If

            ' Work tables are named after the user ID, so runs by different users do not share
            ' tables. A table left from an earlier run is dropped first, with errors ignored.
            CPMovementTable = "tmpCPReport3_" & CStr(mSAFConnect.UserID)
            On Error Resume Next
            ' If the drop fails silently and the table is still there, the CREATE below raises and
            ' the run ends at Err1.
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & CPMovementTable & "', N'U') IS NOT NULL DROP TABLE " & CPMovementTable, SQLExecuteEnum.saExecNoLogs)
            On Error GoTo Err1
            mSAFConnect.ExecuteSQL("CREATE TABLE " & CPMovementTable & " (IDCRCapitalAssets int, DocDate datetime, RateDate datetime)", SQLExecuteEnum.saExecNoLogs)
            ' Covers each asset with receipts, movements or rebuildings before PrevDocDate.
            ' RateDate is the latest date among those three kinds. DocDate is the latest date
            ' among receipts and movements only, taken through the self-join on the same row ID.
            mSAFConnect.ExecuteSQL("INSERT INTO " & CPMovementTable & "(IDCRCapitalAssets, RateDate, DocDate) SELECT R.IDCRCapitalAssets, Max(R.DocDate), Max(R2.DocDate) FROM CADocRow R  left join ( select * from cadocrow rx where rx.docname in ('CDReceipts', 'CDMovement') and rx.docdate < " & SQLDate(PrevDocDate, False, False) & ") R2 on R2.ID=R.ID WHERE R.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') AND R.DocDate < " & SQLDate(PrevDocDate, False, False) & " GROUP BY R.IDCRCapitalAssets", SQLExecuteEnum.saExecNoLogs)
            mSAFConnect.ExecuteSQL("CREATE INDEX IDCRCapitalAssets ON " & CPMovementTable & " (IDCRCapitalAssets)", SQLExecuteEnum.sqlexecIndex)
            mSAFConnect.ExecuteSQL("CREATE INDEX DocDate ON " & CPMovementTable & " (DocDate)", SQLExecuteEnum.sqlexecIndex)

            ActionsTable = "tmpCPReport4_" & CStr(mSAFConnect.UserID)
            On Error Resume Next
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & ActionsTable & "', N'U') IS NOT NULL DROP TABLE " & ActionsTable, SQLExecuteEnum.saExecNoLogs)
            On Error GoTo Err1
            mSAFConnect.ExecuteSQL("CREATE TABLE " & ActionsTable & " (IDCRCapitalAssets int, ID int, RateID int)", SQLExecuteEnum.saExecNoLogs)
            ' For each asset, ID becomes the highest receipt or movement row ID on that asset's
            ' latest receipt or movement date. RateID becomes the highest receipt, movement or
            ' rebuilding row ID on its RateDate. ID later selects the row whose fields and
            ' dimensions seed the asset, and RateID selects the row whose rate is carried into the
            ' opening balance.
            mSAFConnect.ExecuteSQL("INSERT INTO " & ActionsTable & "(IDCRCapitalAssets, ID, RateID) " & vbCrLf & "SELECT A.IDCRCapitalAssets, Max(A.ID), Max(R.ID) " & vbCrLf & "FROM (CADocRow A INNER JOIN " & CPMovementTable & " X ON A.DocDate = X.DocDate)  inner join (select cx.docdate, cx.id, cx.IDCRCapitalAssets from cadocrow cx inner join " & CPMovementTable & " y on y.ratedate=cx.docdate WHERE cx.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') and cx.IDCRCapitalAssets = y.IDCRCapitalAssets ) R on R.docdate=X.ratedate " & vbCrLf & "WHERE A.DocName IN ('CDReceipts', 'CDMovement') AND A.IDCRCapitalAssets = X.IDCRCapitalAssets and A.IDCRCapitalAssets = R.IDCRCapitalAssets " & vbCrLf & "GROUP BY A.IDCRCapitalAssets", SQLExecuteEnum.saExecNoLogs)
            mSAFConnect.ExecuteSQL("CREATE INDEX IDCRCapitalAssets ON " & ActionsTable & " (IDCRCapitalAssets)", SQLExecuteEnum.sqlexecIndex)
            mSAFConnect.ExecuteSQL("CREATE INDEX ID ON " & ActionsTable & " (ID)", SQLExecuteEnum.sqlexecIndex)

            ' Builds one opening row per asset, labelled CDAmortizing, summing every row before
            ' PrevDocDate. Movements contribute nothing. Consumptions subtract quantity and costs.
            ' Amortizations subtract only from the DepreciatedCost columns, which therefore hold
            ' the value still to amortize. For example, a receipt with DepreciatedCost 1200 and an
            ' amortization row with 100 give an opening DepreciatedCost of 1100. The inner join
            ' limits opening rows to assets present in ActionsTable.
            BalanceTable = "( " & _
                "SELECT 'CDAmortizing' as DocName, T4.ID as IDCADocRow, sum(case when R.ID=T4.RateID then R.DepreciationRate else 0 end) as DRate" & _
                ", R.IDCRCapitalAssets" & _
                ", Sum(case when R.DocName = 'CDMovement' then 0 else case when R.DocName = 'CDConsumption' then -R.BaseQuantity else R.BaseQuantity end end) as BaseQuantity" & _
                ", Sum(case when R.DocName = 'CDMovement' then 0 else case when R.DocName = 'CDConsumption' then -R.BasicCost else R.BasicCost end end) as BasicCost" & _
                ", Sum(case when R.DocName = 'CDMovement' then 0 else case when R.DocName = 'CDConsumption' then -R.BasicCostRef else R.BasicCostRef end end) as BasicCostRef" & _
                ", Sum(case when R.DocName = 'CDMovement' then 0 else case when R.DocName In ('CDAmortizing', 'CDConsumption') then -R.DepreciatedCost else R.DepreciatedCost end end) as DepreciatedCost" & _
                ", Sum(case when R.DocName = 'CDMovement' then 0 else case when R.DocName In ('CDAmortizing', 'CDConsumption') then -R.DepreciatedCostRef else R.DepreciatedCostRef end end) as DepreciatedCostRef" & _
                " FROM CADocRow R " & _
                " inner join " & ActionsTable & " T4 on T4.IDCRCapitalAssets = R.IDCRCapitalAssets " & _
                " WHERE R.DocDate < " & SQLDate(PrevDocDate, False, False) & _
                " GROUP BY R.IDCRCapitalAssets, T4.ID)"

            AccountingYearRS = Nothing
            ' The union puts each asset's opening row first. That row carries the fields of the
            ' row chosen by ActionsTable, including its DocDate from before PrevDocDate, so it
            ' sorts ahead of the asset's rows from PrevDocDate to DocDate, whose balance columns
            ' are zero. Its DocName stays that of the real receipt or movement, while DName says
            ' CDAmortizing. This lets the loop read the balance by DName and the dimensions by
            ' DocName from the same record.
            AccountingYearRS = mSAFConnect.Parent.InitObject("" & _
                "SELECT Y.* FROM (" & _
                "SELECT X.*, S.DocName AS DName, S.DRate AS DRate, S.BaseQuantity AS BQ, S.BasicCost AS BasicCostB, S.BasicCostRef AS BasicCostR, " & _
                "S.DepreciatedCost AS DepreciatedCostB, S.DepreciatedCostRef AS DepreciatedCostR " & _
                "FROM CADocRow X right JOIN " & BalanceTable & " S ON S.IDCADocRow = X.ID " & _
                "UNION ALL " & _
                "SELECT R.*, R.DocName AS DName, R.DepreciationRate AS DRate, 0, 0, 0, 0, 0  FROM CADocRow R " & _
                " WHERE R.DocDate >= " & SQLDate(PrevDocDate, False, False) & _
                " AND R.DocDate <= " & SQLDate(DocDate, False, False) & ") Y" & _
                " ORDER BY Y.IDCRCapitalAssets, Y.DocDate, Y.ID", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)

        End If

        If Not CallBack Is Nothing Then
            ' A False return from the callback cancels the run through Err1.
            If Not CallBack.Notify(1001, enuSAFNotifies.notifyInitDocProgress, "", Nothing) Then
                GoTo Err1
            End If
        End If

        ' IsFirst starts True so the first pass initialises the first asset, and Done starts True
        ' so nothing is consumed before that.
        IsFirst = True

        Done = True

        With AccountingYearRS
            ' The loop runs until the recordset is exhausted and no asset is open. An asset whose
            ' last row has already been read keeps looping to close its remaining months up to
            ' DocDate. An empty recordset skips the loop entirely.
            Do While Not (.EOF And IsFirst)
                If IsFirst Then
                    ' The asset ID stays fixed for the whole asset; a following row with a
                    ' different ID ends it through Done.
                    IDCRCapitalAssets = .Field("IDCRCapitalAssets")

                    ' For an opening-balance row, the first month is the one before PrevDocDate
                    ' and RowDate is the day before PrevDocDate, so the balance is absorbed into a
                    ' month that closes without posting. Otherwise the first month is the one
                    ' containing the row. With PrevDocDate on the 1st of a month, PeriodBegin
                    ' becomes the 1st of the previous month and PeriodEnd equals PrevDocDate.
                    If CStr(.Field("DName")) = "CDAmortizing" Then
                        RowDate = PrevDocDate.AddDays(-1)
                        PeriodBegin = PrevDocDate.AddMonths(-1)
                    Else
                        RowDate = .Field("DocDate")
                        PeriodBegin = RowDate.AddDays(-RowDate.Day + 1)
                    End If

                    ' Every total and base restarts at zero, so nothing carries over from the
                    ' previous asset. The opening-balance case then overwrites them with the SQL
                    ' totals.
                    BasicCost = 0
                    BasicCostRef = 0
                    DepreciatedCost = 0
                    DepreciatedCostRef = 0

                    BQ = 0

                    BasicCostBefore = 0
                    BasicCostBeforeRef = 0
                    DepreciatedCostBefore = 0
                    DepreciatedCostBeforeRef = 0

                    PeriodEnd = PeriodBegin.AddMonths(1)

                    Done = False

                    IsFirst = False

                    ' Raised so that the first row's dimension IDs are copied into the current
                    ' ones straight after that row is consumed.
                    NeedAlert = True
                End If

                ' The current row is consumed while it falls before the end of the open month and
                ' still belongs to this asset. Otherwise the month is closed.
                If RowDate < PeriodEnd And Not Done Then
                    ' Change settings
                    Select Case CStr(.Field("DName"))
                        Case "CDAmortizing"
                            ' An opening-balance row sets the rates and totals outright, and also
                            ' makes them the current month's base.
                            DRate = CDec(.Field("DRate"))
                            Rate = CDec(.Field("DRate"))

                            ' BasicCostB and the other balance columns are non-zero only on
                            ' opening rows; real rows in the union carry zeros there.
                            BasicCost = CDec(.Field("BasicCostB"))
                            BasicCostRef = CDec(.Field("BasicCostR"))
                            DepreciatedCost = CDec(.Field("DepreciatedCostB"))
                            DepreciatedCostRef = CDec(.Field("DepreciatedCostR"))

                            BQ = CDec(.Field("BQ"))
                            BasicCostBefore = BasicCost
                            BasicCostBeforeRef = BasicCostRef
                            DepreciatedCostBefore = DepreciatedCost
                            DepreciatedCostBeforeRef = DepreciatedCostRef
                        ' Receipts and rebuildings add to the running totals. With
                        ' DepreciationBegin C, they also join the current month's base and switch
                        ' DRate, so they amortize in the month they are posted. Otherwise they
                        ' join the base only when the month closes, and they start amortizing the
                        ' following month.
                        Case "CDReceipts", "CDRebuilding"
                            BasicCost = BasicCost + CDec(.Field("BasicCost"))
                            BasicCostRef = BasicCostRef + CDec(.Field("BasicCostRef"))
                            DepreciatedCost = DepreciatedCost + CDec(.Field("DepreciatedCost"))
                            DepreciatedCostRef = DepreciatedCostRef + CDec(.Field("DepreciatedCostRef"))
                            BQ = BQ + CDec(.Field("BaseQuantity"))

                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                BasicCostBefore = BasicCostBefore + CDec(.Field("BasicCost"))
                                BasicCostBeforeRef = BasicCostBeforeRef + CDec(.Field("BasicCostRef"))
                                DepreciatedCostBefore = DepreciatedCostBefore + CDec(.Field("DepreciatedCost"))
                                DepreciatedCostBeforeRef = DepreciatedCostBeforeRef + CDec(.Field("DepreciatedCostRef"))
                                DRate = CDec(.Field("DepreciationRate"))
                                NeedAlert = True
                            End If
                            ' Rate follows every receipt or rebuilding, with or without C, and
                            ' DRate picks it up when the month closes.
                            Rate = CDec(.Field("DepreciationRate"))
                        ' Consumptions mirror receipts with subtraction, including the C rule for
                        ' the current month's base and rate.
                        Case "CDConsumption"
                            BasicCost = BasicCost - CDec(.Field("BasicCost"))
                            BasicCostRef = BasicCostRef - CDec(.Field("BasicCostRef"))
                            DepreciatedCost = DepreciatedCost - CDec(.Field("DepreciatedCost"))
                            DepreciatedCostRef = DepreciatedCostRef - CDec(.Field("DepreciatedCostRef"))

                            BQ = BQ - CDec(.Field("BaseQuantity"))

                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                BasicCostBefore = BasicCostBefore - CDec(.Field("BasicCost"))
                                BasicCostBeforeRef = BasicCostBeforeRef - CDec(.Field("BasicCostRef"))
                                DepreciatedCostBefore = DepreciatedCostBefore - CDec(.Field("DepreciatedCost"))
                                DepreciatedCostBeforeRef = DepreciatedCostBeforeRef - CDec(.Field("DepreciatedCostRef"))
                                DRate = CDec(.Field("DepreciationRate"))
                                NeedAlert = True
                            End If

                            Rate = CDec(.Field("DepreciationRate"))
                        ' Movements leave the amounts alone and change only the rate, at once when
                        ' DepreciationBegin is C.
                        Case "CDMovement"
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                DRate = CDec(.Field("DepreciationRate"))
                                NeedAlert = True
                            End If

                            Rate = CDec(.Field("DepreciationRate"))
                    End Select


                    ' Receipt and movement rows supply the dimension IDs. Sender-side IDs
                    ' (Worker2, Store2, Project2, Department2 and the register 2 arrays) are the
                    ' row's receiver fields. Receiver-side IDs take the document header's field
                    ' when it is non-zero and otherwise the row's receiver field. Category,
                    ' article and unit always come from the row.
                    Select Case CStr(.Field("DocName"))
                        Case "CDReceipts", "CDMovement"
                            ' CInt of the header field picks the source, and a header value of 0
                            ' counts as unset. With header IDBRAccount 0 and row IDBRAccount 31,
                            ' the account is 31; with header 12, it is 12.
                            QIDBRAccount = CInt(If(CInt(CADocument.Field("IDBRAccount")) = 0, .Field("IDBRAccount"), CADocument.Field("IDBRAccount")))
                            QIDCACat1 = CInt(.Field("IDReceiverCACat"))
                            QIDCACat2 = CInt(.Field("IDReceiverCACat"))

                            QIDWorker2 = CInt(.Field("IDReceiverWorker"))
                            QIDWorker = CInt(If(CInt(CADocument.Field("IDWorker")) = 0, .Field("IDReceiverWorker"), CADocument.Field("IDWorker")))
                            QIDStore2 = CInt(.Field("IDReceiverStore"))
                            QIDStore1 = CInt(If(CInt(CADocument.Field("IDDRStore")) = 0, .Field("IDReceiverStore"), CADocument.Field("IDDRStore")))
                            QIDProject2 = CInt(.Field("IDReceiverProject"))
                            QIDProject1 = CInt(If(CInt(CADocument.Field("IDGRProject")) = 0, .Field("IDReceiverProject"), CADocument.Field("IDGRProject")))
                            QIDDepartment2 = CInt(.Field("IDReceiverDepartment"))
                            QIDDepartment1 = CInt(If(CInt(CADocument.Field("IDGRDepartment")) = 0, .Field("IDReceiverDepartment"), CADocument.Field("IDGRDepartment")))
                            ' Partner comes from the header IDPartner when that is set, and
                            ' otherwise from the row's IDGRCompany rather than from a receiver
                            ' field.
                            QIDPartner = CInt(If(CInt(CADocument.Field("IDPartner")) = 0, .Field("IDGRCompany"), CADocument.Field("IDPartner")))
                            QIDArticle2 = CInt(.Field("IDReceiverArticle"))
                            QIDArticle1 = CInt(.Field("IDReceiverArticle"))
                            QIDUnit = CInt(.Field("IDGRUnit"))

                            ' Registers follow the same header-or-row pattern for indexes 1 to 5,
                            ' building each field name from the index; for i = 3 the names are
                            ' IDReceiverGARegister3 and the header's IDGARegister3.
                            For i = 1 To 5
                                QIDGARegister2(i) = CInt(.Field("IDReceiverGARegister" & CStr(i)))
                                QIDGBRegister2(i) = CInt(.Field("IDReceiverGBRegister" & CStr(i)))
                                QIDGARegister1(i) = CInt(If(CInt(CADocument.Field("IDGARegister" & CStr(i))) = 0, .Field("IDReceiverGARegister" & CStr(i)), CADocument.Field("IDGARegister" & CStr(i))))
                                QIDGBRegister1(i) = CInt(If(CInt(CADocument.Field("IDGBRegister" & CStr(i))) = 0, .Field("IDReceiverGBRegister" & CStr(i)), CADocument.Field("IDGBRegister" & CStr(i))))
                            Next
                        ' Any other row clears NeedAlert. A consumption or rebuilding with
                        ' DepreciationBegin C therefore does not push the pending IDs into the
                        ' current ones.
                        Case Else
                            NeedAlert = False
                    End Select


                    LastID = CInt(.Field("ID"))
                    .NextRec()

                    ' After advancing, the asset continues only if the next row belongs to it, and
                    ' that row's date then decides whether it joins this month or waits for a
                    ' later one. When the asset changes, the new asset's first row stays current
                    ' until IsFirst is set again.
                    Done = True

                    If Not .EOF Then
                        ' Comparing the next row's asset with the stored ID is what separates
                        ' assets. The recordset's ordering by asset keeps each asset's rows
                        ' together.
                        If IDCRCapitalAssets = CInt(.Field("IDCRCapitalAssets")) Then
                            Done = False
                            RowDate = .Field("DocDate")
                        End If
                    End If
                Else


                    ' Amortization is posted only for months starting on or after PrevDocDate.
                    ' Earlier months, such as the opening-balance month, only roll the totals
                    ' forward.
                    If PeriodBegin >= PrevDocDate Then
                        OpeningDepreciatedCost = DepreciatedCost
                        ' Computed only while both the month's base remaining value and the
                        ' current one are positive, so a fully amortized or fully consumed asset
                        ' posts nothing.
                        If DepreciatedCostBefore > 0 And DepreciatedCost > 0 Then
                            ' Monthly share of DRate percent of the base, rounded to cents:
                            ' BasicCostBefore 12000 at DRate 10 gives 12000 × 10 / 1200 = 100.00.
                            QTotalAmount = CDec(Round(BasicCostBefore * DRate / 1200, 2))
                            If IsApproximated Then
                                ' Rounds to the nearest 0.05: 100.03 × 20 = 2000.6, which rounds
                                ' to 2001, and 2001 / 20 = 100.05.
                                QTotalAmount = CDec(Round(QTotalAmount * 20, 0)) / 20
                            End If
                            ' The two caps keep the deduction within both the base-month remaining
                            ' value and the current one. With DepreciatedCostBefore 80,
                            ' DepreciatedCost 60 and a computed 100, the amount becomes 80 and
                            ' then 60, leaving DepreciatedCost at 0.
                            If QTotalAmount > DepreciatedCostBefore Then
                                QTotalAmount = DepreciatedCostBefore
                            End If
                            If QTotalAmount > DepreciatedCost Then
                                QTotalAmount = DepreciatedCost
                            End If
                            DepreciatedCost = DepreciatedCost - QTotalAmount
                        End If

                        OpeningDepreciatedCostRef = DepreciatedCostRef
                        If DepreciatedCostBeforeRef > 0 And DepreciatedCostRef > 0 Then
                            ' Same formula on the Ref base with the same DRate, but without the
                            ' 0.05 rounding.
                            QTotalAmountRef = CDec(Round(BasicCostBeforeRef * DRate / 1200, 2))
                            If QTotalAmountRef > DepreciatedCostBeforeRef Then
                                QTotalAmountRef = DepreciatedCostBeforeRef
                            End If
                            If QTotalAmountRef > DepreciatedCostRef Then
                                QTotalAmountRef = DepreciatedCostRef
                            End If
                            DepreciatedCostRef = DepreciatedCostRef - QTotalAmountRef
                        End If


                        ' A row is written only when either amount is positive, so a month at zero
                        ' rate or with nothing left to amortize leaves no row. The row is dated on
                        ' the month's last day, which is PeriodEnd minus one day.
                        If QTotalAmount > 0 Or QTotalAmountRef > 0 Then
                            ' Sender and receiver columns are filled in pairs. The sender side
                            ' gets the row-derived IDs and the receiver side the
                            ' header-overridable ones, and CNullStr writes zero IDs as SQL null.
                            ' IBasicCost takes the current BasicCost, and IDepreciatedCost takes
                            ' the value before this month's deduction.
                            mSAFConnect.ExecuteSQL("INSERT INTO CADocRow (IDCADocument, IDCRCapitalAssets, DocName, DepreciationRate, " & _
                                "DocDate, DepreciatedCost, DepreciatedCostRef, IBasicCost, IBasicCostRef, " & _
                                "IDepreciatedCost, IDepreciatedCostRef, " & _
                                "IDSenderCACat, IDReceiverCACat, IDSenderWorker, IDReceiverWorker, " & _
                                "IDSenderStore, IDReceiverStore, IDSenderProject, IDReceiverProject, IDSenderDepartment, IDReceiverDepartment, " & _
                                "IDSenderGARegister1, IDReceiverGARegister1, IDSenderGARegister2, IDReceiverGARegister2, IDSenderGARegister3, IDReceiverGARegister3, " & _
                                "IDSenderGARegister4, IDReceiverGARegister4, IDSenderGARegister5, IDReceiverGARegister5, " & _
                                "IDSenderGBRegister1, IDReceiverGBRegister1, IDSenderGBRegister2, IDReceiverGBRegister2, IDSenderGBRegister3, IDReceiverGBRegister3, " & _
                                "IDSenderGBRegister4, IDReceiverGBRegister4, IDSenderGBRegister5, IDReceiverGBRegister5, " & _
                                "IDGRUnit, IDSenderArticle, IDReceiverArticle, IDGRCompany, IDBRAccount) VALUES (" & _
                                CStr(IDCADocument) & "," & _
                                CStr(IDCRCapitalAssets) & ", " & _
                                "'CDAmortizing'," & _
                                SQLDouble(CDbl(DRate)) & "," & _
                                SQLDate(PeriodEnd.AddDays(-1), False, False) & "," & _
                                SQLDouble(QTotalAmount) & "," & _
                                SQLDouble(QTotalAmountRef) & "," & _
                                SQLDouble(BasicCost) & "," & _
                                SQLDouble(BasicCostRef) & "," & _
                                SQLDouble(OpeningDepreciatedCost) & "," & _
                                SQLDouble(OpeningDepreciatedCostRef) & "," & _
                                CNullStr(CurIDCACat1) & "," & _
                                CNullStr(CurIDCACat2) & "," & _
                                CNullStr(CurIDWorker2) & "," & _
                                CNullStr(CurIDWorker) & "," & _
                                CNullStr(CurIDStore2) & "," & _
                                CNullStr(CurIDStore1) & "," & _
                                CNullStr(CurIDProject2) & "," & _
                                CNullStr(CurIDProject1) & "," & _
                                CNullStr(CurIDDepartment2) & "," & _
                                CNullStr(CurIDDepartment1) & "," & _
                                CNullStr(CurIDGARegister2(1)) & "," & CNullStr(CurIDGARegister1(1)) & "," & _
                                CNullStr(CurIDGARegister2(2)) & "," & CNullStr(CurIDGARegister1(2)) & "," & _
                                CNullStr(CurIDGARegister2(3)) & "," & CNullStr(CurIDGARegister1(3)) & "," & _
                                CNullStr(CurIDGARegister2(4)) & "," & CNullStr(CurIDGARegister1(4)) & "," & _
                                CNullStr(CurIDGARegister2(5)) & "," & CNullStr(CurIDGARegister1(5)) & "," & _
                                CNullStr(CurIDGBRegister2(1)) & "," & CNullStr(CurIDGBRegister1(1)) & "," & _
                                CNullStr(CurIDGBRegister2(2)) & "," & CNullStr(CurIDGBRegister1(2)) & "," & _
                                CNullStr(CurIDGBRegister2(3)) & "," & CNullStr(CurIDGBRegister1(3)) & "," & _
                                CNullStr(CurIDGBRegister2(4)) & "," & CNullStr(CurIDGBRegister1(4)) & "," & _
                                CNullStr(CurIDGBRegister2(5)) & "," & CNullStr(CurIDGBRegister1(5)) & "," & _
                                CNullStr(CurIDUnit) & "," & _
                                CNullStr(CurIDArticle2) & "," & CNullStr(CurIDArticle1) & "," & CNullStr(CurIDPartner) & "," & _
                                CNullStr(CurIDBRAccount) & ")", SQLExecuteEnum.saExecNoLogs)

                            ' Cleared after the insert so the next month starts from zero amounts.
                            QTotalAmount = 0
                            QTotalAmountRef = 0
                        End If
                    End If

                    ' The month is closed. The latest rate becomes the next month's rate, and the
                    ' running totals become its base, so a receipt posted this month without C
                    ' starts amortizing next month. NeedAlert is raised so that dimension IDs
                    ' gathered this month apply to rows from the next month on.
                    DRate = Rate

                    BasicCostBefore = BasicCost
                    BasicCostBeforeRef = BasicCostRef
                    DepreciatedCostBefore = DepreciatedCost
                    DepreciatedCostBeforeRef = DepreciatedCostRef

                    PeriodBegin = PeriodEnd

                    ' PeriodBegin now equals the old PeriodEnd, so consecutive months follow each
                    ' other without gaps or overlaps.
                    PeriodEnd = PeriodEnd.AddMonths(1)

                    NeedAlert = True
                End If

                ' Copies the pending IDs into the ones used by inserts. At month close the row is
                ' written before this copy. A plain receipt or movement therefore changes the
                ' posted dimensions from the following month, while one with DepreciationBegin C,
                ' which raises NeedAlert itself, changes them for its own month.
                If NeedAlert Then
                    CurIDBRAccount = QIDBRAccount
                    CurIDCACat1 = QIDCACat1
                    CurIDCACat2 = QIDCACat2
                    CurIDWorker2 = QIDWorker2
                    CurIDWorker = QIDWorker
                    CurIDStore2 = QIDStore2
                    CurIDStore1 = QIDStore1
                    CurIDProject2 = QIDProject2
                    CurIDProject1 = QIDProject1
                    CurIDDepartment2 = QIDDepartment2
                    CurIDDepartment1 = QIDDepartment1
                    CurIDPartner = QIDPartner
                    CurIDArticle2 = QIDArticle2
                    CurIDArticle1 = QIDArticle1
                    CurIDUnit = QIDUnit

                    For i = 1 To 5
                        CurIDGARegister2(i) = QIDGARegister2(i)
                        CurIDGBRegister2(i) = QIDGBRegister2(i)
                        CurIDGARegister1(i) = QIDGARegister1(i)
                        CurIDGBRegister1(i) = QIDGBRegister1(i)
                    Next
                    ' Cleared so later rows in the same month do not copy their IDs unless they
                    ' raise the flag again.
                    NeedAlert = False
                End If

                ' Once the open month starts after DocDate, every row of this asset has been
                ' consumed, because no row is dated after DocDate, so the next pass starts the
                ' next asset. With DocDate on the 15th, the month containing it is still closed
                ' and posted on its last day before this test ends the asset.
                If DocDate < PeriodBegin Then
                    IsFirst = True
                End If
            Loop
        End With

        If Not CallBack Is Nothing Then
            ' A cancel here skips AfterUpdate and ReturnID, but the rows already inserted remain.
            If Not CallBack.Notify(1001, enuSAFNotifies.notifyInitDocProgress, "", Nothing) Then
                GoTo Err1
            End If
        End If

        AccountingYearRS = Nothing

        With CADocument
            ' A freshly loaded copy of the document, read after the rows were rewritten, is passed
            ' as DocObj to the AfterUpdate call below.
            ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject("CDAmortizing", "", "ID = " & CStr(IDCADocument), "", SAFRecordSetType.saftypeKeySet)
            .Execute("AfterUpdate", pParams, 0)
            ' The processed ID is written into the caller's parameter set as ReturnID.
            ParamsValue(pParams, "ReturnID") = IDCADocument
        End With

        If Not CallBack Is Nothing Then
            If Not CallBack.Notify(1001, enuSAFNotifies.notifyInitDocProgress, "", Nothing) Then
                GoTo Err1
            End If
        End If

        ' Falls through into the cleanup. The result stays True, because the block below only
        ' drops tables and sends notifications.
        CreateCDAmortizing = True

' Shared exit for success, refusal and error. Errors are ignored from here on, so a failing drop
' cannot change the result or escape the function.
Err1:
        On Error Resume Next
        ' The names are set only in the branch that created the tables, so a run that replays the
        ' history from the beginning skips both drops.
        If Trim(CPMovementTable) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & CPMovementTable & "', N'U') IS NOT NULL DROP TABLE " & CPMovementTable, SQLExecuteEnum.saExecNoLogs)
        End If
        If Trim(ActionsTable) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & ActionsTable & "', N'U') IS NOT NULL DROP TABLE " & ActionsTable, SQLExecuteEnum.saExecNoLogs)
        End If

        CADocument = Nothing

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.notifyInitDocProgress, "", Nothing)
            ' Removes the progress bar added at the start, on every path that reaches this label.
            CallBack.Notify(1001, enuSAFNotifies.notifyDelBarStrip, "", Nothing)
        End If

    End Function

    ''' <summary>
    ''' Formats an ID for the INSERT statement. Zero becomes the SQL literal null, and any other
    ''' value becomes its decimal text through implicit conversion, so 0 gives null and 57 gives 57.
    ''' </summary>
    Private Function CNullStr(ByRef LVal As Integer) As String
        On Error Resume Next
        If LVal = 0 Then
            CNullStr = "null"
            Exit Function
        End If
        CNullStr = LVal
    End Function

    ''' <summary>
    ''' Dispatches named operations: AfterUpdate and CreateCDAmortizing run here, and every other
    ''' name goes to the inner object. When no parameters are supplied, a new set is created and a
    ''' non-zero pID becomes its first ID value. When parameters are supplied, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If

        ' Text comparison mode makes these Case matches ignore letter case, so afterupdate also
        ' reaches AfterUpdate.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateCDAmortizing"
                Return CreateCDAmortizing(params)
            Case Else
                ' Forwarded names receive the parameter set built or passed in, and always a pID
                ' of 0.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Declares the inner object's field list: plain columns first, then link fields of type
    ''' dtExternType. Each link field names a related object and a LinkQuery with a placeholder. Its
    ''' LinkProperty pairs the related object's field (Name) with this object's field (Value).
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields
        Dim Field As ISAFField

        Fields = mData.Fields

        ' Clearing first makes the list depend only on the code below, whatever the inner object
        ' held before.
        Fields.Clear()

        Field = Fields.newField

        With Field
            .Name = "ID"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField

        With Field
            ' Update puts a single space here for new documents when it is empty, because this
            ' field carries fieldNotEmpty.
            .Name = "PARTNERNAME"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.fieldNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField

        With Field
            .Name = "PARTNERADDR"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.fieldNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "FILESOURCE"
            .FType = SAFDataType.dtString
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DELIVERYDATE"
            .FType = SAFDataType.dtDateTime
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "COMPANYNAME"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.fieldNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "COMPANYADDR"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.fieldNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TS"
            .FType = SAFDataType.dtDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' SOURCEDOCNO, REFERENCENO, DOCNAME, DOCGUID, DOCDATE, DEALDATE and several ID fields
            ' request non-unique indexes. Of these, only IDSDINVOICE, IDPDINVOICE and IDGRARTICLE
            ' are listed again in the SafObjectClusteredDef attribute.
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.fieldNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "REXCHANGERATEREF"
            .FType = SAFDataType.dtRate
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.dtRate
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "REFERENCENO"
            .FType = SAFDataType.dtString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PROMPTDATE"
            .FType = SAFDataType.dtDateTime
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.SAFPercent
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "ISCHANGED"
            .FType = SAFDataType.dtBoolean
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' The flag that OnDelete and CreateCDAmortizing check before deleting or
            ' recalculating. It is given fieldDefaultValue before its type is set.
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum.fieldDefaultValue) = True
            .FType = SAFDataType.dtBoolean
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.dtBoolean
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GROSS_NET"
            .FType = SAFDataType.dtBoolean
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "EXTERNALID"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.fieldNotEmpty) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "EXPLANATION"
            .FType = SAFDataType.dtLongText
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.dtRate
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.dtRate
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DOCSTATE"
            .FType = SAFDataType.dtString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DOCNO"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DOCNAME"
            .FType = SAFDataType.dtString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Non-null; Update assigns a new GUID string when this field is empty.
            .Name = "DOCGUID"
            .FType = SAFDataType.dtID
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Drives every date comparison in OnDelete and CreateCDAmortizing, including the
            ' choice of the last month to amortize.
            .Name = "DOCDATE"
            .FType = SAFDataType.dtDateTime
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DESCRIPTION"
            .FType = SAFDataType.dtLongText
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DEALSTATE"
            .FType = SAFDataType.dtString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DEALDATE"
            .FType = SAFDataType.dtDateTime
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BOOKSTATE"
            .FType = SAFDataType.dtString
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.dtDouble
            .Attributes(ISAFFieldAttributeEnum.fieldNoSave) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' IDSDINVOICE and IDPDINVOICE feed the SDINVOICE and PDINVOICE links further down,
            ' which match on the related object's IDREF rather than its ID.
            .Name = "IDSDINVOICE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDPDINVOICE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        ' Unique index. It is also the clustered and primary key named in the SafObjectClusteredDef
        ' attribute.
        Field = Fields.newField
        With Field
            .Name = "IDREF"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFPrimary
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GDOCUMENT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldReadOnly) = True
            ' Read-only single-record link resolved by query, pairing GDocument's ID with this
            ' object's IDREF.
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkSingleRecord Or LinkAttributeEnum.lnkReadOnly
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "CADOCROW"
            .FType = SAFDataType.dtExternType
            .LinkObject = "CADOCROW"
            ' Read-only link resolved by query that still allows child updates. It selects the
            ' CADocRow rows whose IDCADOCUMENT equals IDREF, in the same table CreateCDAmortizing
            ' rewrites.
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkReadOnly Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SDINVOICE"
            .FType = SAFDataType.dtExternType
            .LinkObject = "SDINVOICE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDSDINVOICE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PDINVOICE"
            .FType = SAFDataType.dtExternType
            .LinkObject = "PDINVOICE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDPDINVOICE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRTERMPAYMENT"
            .FType = SAFDataType.dtExternType
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRTERMDELIVERY"
            .FType = SAFDataType.dtExternType
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GDPROMPTDATE"
            .FType = SAFDataType.dtExternType
            .LinkObject = "GDPROMPTDATE"
            ' Like CADOCROW, this link matches child rows on IDCADOCUMENT through IDREF, but
            ' without the read-only flag.
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDataType.dtExternType
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRARTICLE"
            .FType = SAFDataType.dtExternType
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDDRSTORE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRTAX"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDOWNER"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDPARTNER"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDWORKER"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFFILE"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "REFTYPE"
            .FType = SAFDataType.dtString
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.sqlNonUnique
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' From here on, most link fields match on this object's ID instead of IDREF; here it
            ' selects VDVoucherRow rows whose IDSOURCEDOC equals ID.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PARTNERBACC"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "OWNERBACC"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCOMMENT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVDOCREL"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GDTAX"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "BBOOKING"
            ' A single-record link resolved by query, like GDOCUMENT, but matched through ID.
            .LinkAttributes = LinkAttributeEnum.lnkSingleRecord Or LinkAttributeEnum.lnkByQuery
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GAREGISTER1"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GAREGISTER2"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GAREGISTER3"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GAREGISTER4"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GAREGISTER5"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GBREGISTER1"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GBREGISTER2"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GBREGISTER3"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GBREGISTER4"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GBREGISTER5"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DRSTORE"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRPROJECT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRTAX"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCURRENCY"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SAFUSER"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' OWNER, PARTNER and GRCOMPANY all link to GRCOMPANY, each through its own ID field;
            ' WORKER and EREMPLOYEE likewise both reach EREMPLOYEE.
            .Name = "OWNER"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PARTNER"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCOMPANY"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "WORKER"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GDCONTRACT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.lnkByQuery Or LinkAttributeEnum.lnkAllowUpdateChilds Or LinkAttributeEnum.lnkReadOnly
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SAFFILE"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdateChilds
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BRACCOUNT"
            .FType = SAFDataType.dtExternType
            .Attributes(ISAFFieldAttributeEnum.fieldNoTransfer) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.lnkAllowUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        Fields.Add(Field)

        ' Restricts the select to CADocument rows whose DocName is CDAmortizing, the value
        ' OnAddNew stamps on new records.
        mData.Attributes(ISAFObjectAttributeEnum.SAFSelectQuery) = "SELECT * FROM CADocument WHERE DocName='CDAmortizing'"
        ' Query names CDAMORTIZING separately from the select attribute set just above.
        mData.Query = "SELECT * FROM CDAMORTIZING"
    End Sub
	
	''' <summary>
	''' Returned as the type name. AfterUpdate passes it to InitObject when it has to load a missing
	''' document.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "CDAmortizing"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        ' The inner AddNew's result is returned, and OnAddNew runs whatever that result is.
        ISAFObject_AddNew = mData.AddNew
        OnAddNew()
    End Function

    ''' <summary>
    ''' Also used by Update to discard the pending edit when DocUpdate fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' This member and the navigation, count, query and structure members after it forward their
    ''' arguments to the inner object unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads pass straight through. Writes choose an assignment by the kind of value: non-string
    ''' object references use property assignment, and dotted names write into a linked object.
    ''' Everything else uses let_Field. For PARTNER.ID, InStr finds the dot at position 8, Left
    ''' gives PARTNER and Mid gives ID.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                Dim Pos As Integer = InStr(1, pIndex, ".")
                ' Left and Mid split at the first dot only, so a name with two dots passes
                ' everything after the first dot, including the second dot, to the linked object.
                CType(mData.Field(Left(pIndex, Pos - 1)), ISAFObject).Field(Mid(pIndex, Pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' On failure, the inner error text is kept so that Attributes(SAFErrorDescription) can
            ' return it.
            Dim _IsValid As Boolean = mData.IsValid
            ' The EOF branch also returns True, so the result depends only on the inner IsValid.
            If Not _IsValid Then
                ' The inner error text is read straight after the failed check and kept for the
                ' SAFErrorDescription attribute.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            End If
            Return _IsValid
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Answers a few attributes itself and forwards the rest. The setter forwards every index, so
    ''' values written for the overridden ones are not read back from here.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the three non-unique indexes, each as a named entry with its column
                ' under Field_1, and names IDREF as both the clustered and the primary key.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    Dim Params As ISAFParams
                    Params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(Params, "I_CDAmortizing_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    ParamsValue(Params, "I_CDAmortizing_IDPDINVOICE", "Field_1") = "IDPDINVOICE"
                    ParamsValue(Params, "I_CDAmortizing_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(Params, "Clustered") = "IDREF"
                    ParamsValue(Params, "Primary") = "IDREF"
                    Return Params
                ' Returns a table of related object, linking field and a boolean flag. Some
                ' objects appear two or three times, each with a different linking field.
                Case ISAFObjectAttributeEnum.SAFDependencies
                    Dim Childs(,) As Object
                    ' Upper bounds 37 and 2 give 38 rows of three cells, matching the entries
                    ' filled below.
                    ReDim Childs(37, 2)
                    Childs(0, 0) = "CADocRow" : Childs(0, 1) = "IDCADOCUMENT" : Childs(0, 2) = False
                    Childs(1, 0) = "GDPromptDate" : Childs(1, 1) = "IDCADOCUMENT" : Childs(1, 2) = False
                    Childs(2, 0) = "CPMovementRow" : Childs(2, 1) = "IDCADOCUMENT" : Childs(2, 2) = False
                    Childs(3, 0) = "VDVoucherRow" : Childs(3, 1) = "IDSOURCEDOC" : Childs(3, 2) = True
                    Childs(4, 0) = "GRComment" : Childs(4, 1) = "IDGDOCUMENT" : Childs(4, 2) = False
                    Childs(5, 0) = "GDocRel" : Childs(5, 1) = "IDPREVDOC" : Childs(5, 2) = False
                    Childs(6, 0) = "GDocRel" : Childs(6, 1) = "IDNEXTDOC" : Childs(6, 2) = False
                    Childs(7, 0) = "GDTax" : Childs(7, 1) = "IDGDOCUMENT" : Childs(7, 2) = False
                    Childs(8, 0) = "BBooking" : Childs(8, 1) = "IDDOC" : Childs(8, 2) = False
                    Childs(9, 0) = "BDBookingO" : Childs(9, 1) = "IDSOURCEDOC" : Childs(9, 2) = True
                    Childs(10, 0) = "BTBooking" : Childs(10, 1) = "IDDOC" : Childs(10, 2) = False
                    Childs(11, 0) = "BPBookingRow" : Childs(11, 1) = "IDDOC" : Childs(11, 2) = False
                    Childs(12, 0) = "BPDaybookRow" : Childs(12, 1) = "IDGDOCUMENT" : Childs(12, 2) = False
                    Childs(13, 0) = "VPBalanceVoucher" : Childs(13, 1) = "IDGDOCUMENT" : Childs(13, 2) = False
                    Childs(14, 0) = "VPBalanceDoc" : Childs(14, 1) = "IDGDOCUMENT" : Childs(14, 2) = False
                    Childs(15, 0) = "VPIBalanceRow" : Childs(15, 1) = "IDGDOCUMENT" : Childs(15, 2) = False
                    Childs(16, 0) = "VPIBalanceDoc" : Childs(16, 1) = "IDGDOCUMENT" : Childs(16, 2) = False
                    Childs(17, 0) = "VPIBalanceDoc" : Childs(17, 1) = "IDSOURCEDOC" : Childs(17, 2) = False
                    Childs(18, 0) = "VPIBalanceDoc" : Childs(18, 1) = "IDSDINVOICE" : Childs(18, 2) = False
                    Childs(19, 0) = "VPIMadeOutVoucher" : Childs(19, 1) = "IDGDOCUMENT" : Childs(19, 2) = False
                    Childs(20, 0) = "VPIMadeOutDoc" : Childs(20, 1) = "IDGDOCUMENT" : Childs(20, 2) = False
                    Childs(21, 0) = "VPIMadeOutPenalty" : Childs(21, 1) = "IDGDOCUMENT" : Childs(21, 2) = False
                    Childs(22, 0) = "VPFlowRow" : Childs(22, 1) = "IDGDOCUMENT" : Childs(22, 2) = False
                    Childs(23, 0) = "VPFlowDoc" : Childs(23, 1) = "IDGDOCUMENT" : Childs(23, 2) = False
                    Childs(24, 0) = "VPSettlVoucher" : Childs(24, 1) = "IDGDOCUMENT" : Childs(24, 2) = False
                    Childs(25, 0) = "VPSettlDoc" : Childs(25, 1) = "IDGDOCUMENT" : Childs(25, 2) = False
                    Childs(26, 0) = "SAFBTransaction" : Childs(26, 1) = "IDSOURCEDOC" : Childs(26, 2) = False
                    Childs(27, 0) = "SAFBTransaction" : Childs(27, 1) = "IDGDOCUMENT" : Childs(27, 2) = False
                    Childs(28, 0) = "VPTelebankRow" : Childs(28, 1) = "IDGDOCUMENT" : Childs(28, 2) = False
                    Childs(29, 0) = "DOPosition" : Childs(29, 1) = "IDGDOCUMENT" : Childs(29, 2) = True
                    Childs(30, 0) = "DDStoreDRow" : Childs(30, 1) = "IDGDOCUMENT" : Childs(30, 2) = False
                    Childs(31, 0) = "DDStoreDRow" : Childs(31, 1) = "IDDOC" : Childs(31, 2) = False
                    Childs(32, 0) = "SAFNoteRow" : Childs(32, 1) = "IDGDOCUMENT" : Childs(32, 2) = False
                    Childs(33, 0) = "SAFNote" : Childs(33, 1) = "IDGDOCUMENT" : Childs(33, 2) = False
                    Childs(34, 0) = "GDDraft" : Childs(34, 1) = "IDCREATEDDOC1" : Childs(34, 2) = False
                    Childs(35, 0) = "GDDraft" : Childs(35, 1) = "IDCREATEDDOC2" : Childs(35, 2) = False
                    Childs(36, 0) = "BPGLedgerRow" : Childs(36, 1) = "IDGDOCUMENT" : Childs(36, 2) = False
                    Childs(37, 0) = "VPIKMDInf" : Childs(37, 1) = "IDGDOCUMENT" : Childs(37, 2) = False
                    Return Childs
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Both censor flags are answered False here, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.censorDeleteChildsFlag
                    Return False
                Case ISAFObjectAttributeEnum.censorSoftDelete
                    Return False
                Case ISAFObjectAttributeEnum.censorInternalObjType
                    Return 3055
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Object references are stored by property assignment and other values through
            ' let_Attributes, following COM's split between Set and Let.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates the inner object, links it back to this wrapper
            ' and builds its fields. Later assignments replace mSAFConnect alone, so the inner
            ' object keeps the connection it received first.
            mSAFConnect = value
            If mData Is Nothing Then
                ' The inner object is created by the connection itself and then given this wrapper
                ' as its parent.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Fields are built only after the inner object has its connection, and only once
                ' per wrapper.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' Stored as given; this class itself does nothing else with it.
            mParent = value
        End Set
    End Property
End Class
