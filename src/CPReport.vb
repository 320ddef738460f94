' Builds and serves a capital-asset depreciation report record for a COM host, and hands every
' ordinary record operation to a generic object obtained from the connection. Setting SAFConnect
' creates that object and defines the header's fields. Callers must set SAFConnect first, because
' every other member goes through the object it creates. Execute routes the names MakeReport,
' AfterUpdate and SwitchBaseRefFields to this class and all other names to the generic object.
' MakeReport turns the header's selections into SQL filters and stages per-asset data in per-user
' work tables. It then replays each asset's movements month by month and writes one CPReportRow
' per asset.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only the
''' ISAFObject members. The public methods below are therefore reached through Execute by name, not
''' called directly.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("CPReport_NET.CPReport")> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class CPReport
    Implements ISAFObject


#Region "Member Variables"
    ''' <summary>
    ''' Connection used for every SQL statement, recordset and parameter object. It is set only
    ''' through the SAFConnect property, whose first assignment also creates mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Generic implementation behind nearly every ISAFObject member. It is created once, in the
    ''' SAFConnect setter, and it holds the field list that InitFields builds.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when mData fails validation, and returned by
    ''' Attributes(SAFErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

#End Region

    ''' <summary>
    ''' Reads pParams "ID" (the report header) and an optional "CallBack". It clears and rebuilds
    ''' that header's CPReportRow rows, sets "ReturnID" and returns True. It returns Nothing on
    ''' error, on a missing header, or when the callback refuses. A refused progress step also sets
    ''' "Cancelled".
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams) As Object
        Dim R As Integer
        ' TCA/CA are the cost bases that the current month's charge is computed from (base and
        ' reference side). TCA_B/CA_B are the running basic costs. TCA_Ref_B/CA_Ref_B are the
        ' running depreciated costs, which monthly charges reduce.
        Dim TCA, CA, TCA_B, CA_B As Decimal
        ' BegDate and ToDate bound the simulated month as BegDate <= date < ToDate. CurDate is the
        ' date of the row the cursor is on, and it decides whether that row still falls in the
        ' month.
        Dim CurDate, BegDate, ToDate As Date
        ' R_TCA/R_CA hold the depreciated cost as it stood at the start of the month, which caps
        ' that month's charge. TCA_Ref_B/CA_Ref_B are the running depreciated cost that the charge
        ' is taken from.
        Dim R_TCA, R_CA, TCA_Ref_B, CA_Ref_B As Decimal
        Dim AccBookingDate As Date
        Dim BRAccountID, CRCAssetsCatID, DRStoreID, WorkerID As Integer
        Dim GRArticleID, GRCompanyID, GRDepartmentID, GRProjectID As Integer
        Dim PrevCRCAssets As Integer
        ' AmortVal accumulates BaseQuantity and is written as Quantity. DepLevel is the rate
        ' applied when the current month closes. MinAmortVal is the latest rate seen, which
        ' becomes next month's DepLevel and is written as DepreciationRate.
        Dim AmortVal, DepLevel, MinAmortVal As Double
        Dim CurCRCADocRow As Integer
        Dim FromDate As Date
        Dim TCA_Ref, CA_Ref, R_TCA_Ref, R_CA_Ref As Decimal
        ' AssetFilter (alias R) and AssetFilterX (alias X) are used in the staging queries that
        ' pick each asset's latest rows. ReceiverFilter is applied only where CADocument D is
        ' joined, in the tmpCPReport1 insert.
        Dim AssetFilter As String = ""
        Dim AssetFilterX As String = ""
        Dim LastRec As Boolean
        Dim Callback As ISAFCallback
        Dim DateFilter As String = ""
        Dim DateFilterX As String = ""
        ' Becomes the value of the DocDate column. It holds an empty string, a date or the text
        ' NULL, and finally an SQL literal, so it is typed Object.
        Dim R_LValue As Object
        Dim LastDate As Date
        Dim IDs As String
        Dim NewRec As Boolean
        Dim FieldName As String
        Dim Buf As String
        Dim MonthsLeft As Double
        Dim CADocRowRS As ISAFObject
        Dim Fld As ISAFField
        Dim Flds As ISAFFields
        Dim ReportRS As ISAFObject
        ' The work table names start empty so that the cleanup at PErr drops only the tables whose
        ' names were actually assigned.
        Dim tmpCPReport1 As String = ""
        Dim tmpCPReport2 As String = ""
        Dim tmpCPReport3 As String = ""
        Dim tmpCPReport4 As String = ""
        Dim ReceiverFilter As String = ""
        Dim AmortAmount As Decimal
        Dim BuildLastAmortDate As String = ""

        Callback = Nothing

        MakeReport = Nothing
        ' From here on any run-time error jumps to PErr, which drops the work tables and leaves
        ' the result as Nothing.
        On Error GoTo PErr

        If pParams.Exists("CallBack") Then
            Callback = ParamsValue(pParams, "CallBack")
        End If

        If Callback IsNot Nothing Then
            ' Refusing the begin notification ends the call before anything is changed. It does
            ' not set "Cancelled".
            If Not Callback.Notify(1001, NOTIFY_BEGIN, "", 10) Then
                Exit Function
            End If
        End If

        'Init IDCPReport
        If ParamsCount(pParams, "ID") < 1 Then
            ' Without an ID parameter there is no header to report on, so the result stays
            ' Nothing.
            Exit Function
        End If
        'get report
        ReportRS = mSAFConnect.Parent.InitObject("CPReport", "", "ID=" & ParamsValue(pParams, "ID", "1"), "", SAFRecordSetType.saRecOpenDynamicReadOnly)
        ' The header ID matched no record, so nothing is deleted or built.
        If ReportRS.EOF Then
            ReportRS = Nothing
            Exit Function
        End If

        With ReportRS

            ' A header date after 1900 acts as a cut-off, and rows after it are ignored in SQL. An
            ' earlier or default date leaves DateFilter empty and lets the replay run up to today.
            If CDate(.Field("DocDate")) > #1/1/1900# Then
                DateFilter = " AND R.DocDate<=" & SQLDate(.Field("DocDate"), False, False)
                DateFilterX = " AND X.DocDate<=" & SQLDate(.Field("DocDate"), False, False)
                BuildLastAmortDate = " AND YEAR(X.DocDate)<=" & CDate(.Field("DocDate")).Year
                ' LastDate is the last day the replay covers. Months keep being closed until the
                ' month being processed starts after it.
                LastDate = CDate(.Field("DocDate"))
            Else
                LastDate = Today
            End If

            'List
            Flds = .Fields
            For Each Fld In Flds
                ' The name is uppercased, and Option Compare Text makes every comparison below
                ' case-insensitive. So mixed-case literals such as "CRCAssetsIDs" still match the
                ' uppercase names set in InitFields.
                FieldName = UCase(Fld.Name)
                ' Record links and system fields are skipped. Every other field whose name ends in IDs
                ' is normalized by IDList; the rest, and an empty list, add no filter.
                If (Fld.FType <> SAFDataType.saFld_RECORD) And Not (FieldName = "ID") And Not (FieldName = "SYS_FLAGS") And Not (FieldName = "DocDate") And Not (FieldName = "IDSAFUSER") And Not (FieldName = "IDSAFShortCut") And Not (FieldName = "IDSAFForms") Then
                    ' IDList rebuilds the list from parsed integers, so only digits, an optional
                    ' sign and commas reach the SQL. A non-numeric entry throws and ends the run
                    ' through PErr.
                    IDs = If(Right(FieldName, 3) = "IDs", IDList(Trim(.Field(FieldName))), "")
                    If IDs <> "" Then
                        ' Asset selections go to both asset filters, because the staging queries
                        ' use both aliases. Receiver, partner and company selections go to
                        ' ReceiverFilter, which is applied together with CADocument D.
                        If FieldName = "CRCAssetsIDs" Then
                            AssetFilter = AssetFilter & " AND R.IDCRCapitalAssets IN (" & IDs & ")"
                            AssetFilterX = AssetFilterX & " AND X.IDCRCapitalAssets IN (" & IDs & ")"
                        ElseIf FieldName = "WorkerIDs" Or FieldName = "EREmployeeIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND R.IDReceiverWorker IN (" & IDs & ")"
                        ElseIf FieldName = "DRStoreIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND R.IDReceiverStore IN (" & IDs & ")"
                        ElseIf FieldName = "GRProjectIDs" Then
                            ReceiverFilter = ReceiverFilter & "  AND R.IDReceiverProject IN (" & IDs & ")"
                        ElseIf FieldName = "GRDepartmentIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND R.IDReceiverDepartment IN (" & IDs & ")"
                        ElseIf FieldName = "PartnerIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND D.IDPartner IN (" & IDs & ")"
                        ElseIf FieldName = "GRCompanyIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND D.IDGRCompany IN (" & IDs & ")"
                        ElseIf FieldName = "GRArticleIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND R.IDReceiverArticle IN (" & IDs & ")"
                        ElseIf FieldName = "CRCAssetsCatIDs" Then
                            ' A category selection is expressed as EXISTS against the asset table
                            ' and is added to AssetFilter only. The X-alias subqueries receive
                            ' only asset ID lists.
                            AssetFilter = AssetFilter & " AND EXISTS (SELECT * FROM CRCapitalAssets CRA WHERE CRA.ID=R.IDCRCapitalAssets AND CRA.IDCRCapitalAssetsCat IN (" & IDs & "))"
                        ElseIf FieldName = "WorkerCatIDs" Or FieldName = "EREmployeeCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM EREmployeeCatRel ECR WHERE ECR.IDEREmployee=R.IDReceiverWorker AND ECR.IDEREmployeeCat IN (" & IDs & "))"
                        ElseIf FieldName = "PartnerCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM GRCompanyCatRel PCR WHERE PCR.IDGRCompany=D.IDPartner AND PCR.IDGRCompanyCat IN (" & IDs & "))"
                        ElseIf FieldName = "GRCompanyCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM GRCompanyCatRel GCR WHERE GCR.IDGRCompany=D.IDGRCompany AND GCR.IDGRCompanyCat IN (" & IDs & "))"
                        ElseIf FieldName = "DRStoreCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel SCR WHERE SCR.IDDRStore=R.IDReceiverStore AND SCR.IDDRStoreCat IN (" & IDs & "))"
                        ElseIf FieldName = "GRProjectCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM GRProjectCatRel PrCR WHERE PrCR.IDGRProject=R.IDReceiverProject AND PrCR.IDGRProjectCat IN (" & IDs & "))"
                        ElseIf FieldName = "GRDepartmentCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM GRDepartmentCatRel DCR WHERE DCR.IDGRDepartment=R.IDReceiverDepartment AND DCR.IDGRDepartmentCat IN (" & IDs & "))"
                        ElseIf FieldName = "GRArticleCatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM GRArticleCatRel ACR WHERE ACR.IDGRArticle=R.IDReceiverArticle AND ACR.IDGRArticleCat IN (" & IDs & "))"
                        ElseIf Right(FieldName, 6) = "CatIDs" Then
                            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM " & Left(FieldName, Len(FieldName) - 6) & "CatRel CR" & CStr(R) & " WHERE CR" & CStr(R) & ".ID" & Left(FieldName, Len(FieldName) - 6) & "=R.IDReceiver" & Left(FieldName, Len(FieldName) - 6) & " AND CR" & CStr(R) & ".ID" & Left(FieldName, Len(FieldName) - 6) & "Cat IN (" & IDs & "))"
                        ElseIf Right(FieldName, 3) = "IDs" Then
                            ReceiverFilter = ReceiverFilter & " AND R.IDReceiver" & Left(FieldName, Len(FieldName) - 3) & " IN (" & IDs & ")"
                        End If
                    End If
                End If
                ' R counts every field, skipped ones included, so each generated CatRel subquery
                ' gets its own alias suffix.
                R = R + 1
            Next
        End With

        ' GetTableFilter supplies per-table ID lists for this connection, and each non-empty list
        ' is spliced into an IN clause. The asset ID list goes to both aliases, as the header's
        ' asset selection does.
        Buf = Trim(GetTableFilter(mSAFConnect, "CRCapitalAssets", True, "", False, False))
        If Buf <> "" Then
            AssetFilter = AssetFilter & " AND R.IDCRCapitalAssets IN (" & Buf & ")"
            AssetFilterX = AssetFilterX & " AND X.IDCRCapitalAssets IN (" & Buf & ")"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "CRCapitalAssetsCat", True, "", False, False))
        If Buf <> "" Then
            AssetFilter = AssetFilter & " AND EXISTS (SELECT * FROM CRCapitalAssets CRA WHERE CRA.ID=R.IDCRCapitalAssets AND CRA.IDCRCapitalAssetsCat IN (" & Buf & "))"
        End If

        ' These restrictions, unlike the header's own, also keep rows whose receiver column is
        ' NULL, so movements without that receiver are not excluded.
        Buf = Trim(GetTableFilter(mSAFConnect, "EREmployee", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverWorker IS NULL OR R.IDReceiverWorker IN (" & Buf & "))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "DRStore", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverStore IS NULL OR R.IDReceiverStore IN (" & Buf & "))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "GRProject", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & "  AND (R.IDReceiverProject IS NULL OR R.IDReceiverProject IN (" & Buf & "))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "GRDepartment", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverDepartment IS NULL OR R.IDReceiverDepartment IN (" & Buf & "))"
        End If

        ' The article lists are called with different flags, and unlike the neighbouring filters
        ' they require a matching article with no NULL allowance.
        Buf = Trim(GetTableFilter(mSAFConnect, "GRArticle", False, "", True, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND R.IDReceiverArticle IN (" & Buf & ")"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "GRArticleCat", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND EXISTS (SELECT * FROM GRArticleCatRel ACR WHERE ACR.IDGRArticle=R.IDReceiverArticle AND ACR.IDGRArticleCat IN (" & Buf & "))"
        End If

        ' One company list restricts both the document's partner and its company, each allowing
        ' NULL.
        Buf = Trim(GetTableFilter(mSAFConnect, "GRCompany", False, "", True, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (D.IDPartner IS NULL OR D.IDPartner IN (" & Buf & "))"
            ReceiverFilter = ReceiverFilter & " AND (D.IDGRCompany IS NULL OR D.IDGRCompany IN (" & Buf & "))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverWorker IS NULL OR EXISTS (SELECT * FROM EREmployeeCatRel ECR WHERE ECR.IDEREmployee=R.IDReceiverWorker AND ECR.IDEREmployeeCat IN (" & Buf & ")))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "GRCompanyCat", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (D.IDPartner IS NULL OR EXISTS (SELECT * FROM GRCompanyCatRel PCR WHERE PCR.IDGRCompany=D.IDPartner AND PCR.IDGRCompanyCat IN (" & Buf & ")))"
            ReceiverFilter = ReceiverFilter & " AND (D.IDGRCompany IS NULL OR EXISTS (SELECT * FROM GRCompanyCatRel GCR WHERE GCR.IDGRCompany=D.IDGRCompany AND GCR.IDGRCompanyCat IN (" & Buf & ")))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "DRStoreCat", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverStore IS NULL OR EXISTS (SELECT * FROM DRStoreCatRel SCR WHERE SCR.IDDRStore=R.IDReceiverStore AND SCR.IDDRStoreCat IN (" & Buf & ")))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "GRProjectCat", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverProject IS NULL OR EXISTS (SELECT * FROM GRProjectCatRel PrCR WHERE PrCR.IDGRProject=R.IDReceiverProject AND PrCR.IDGRProjectCat IN (" & Buf & ")))"
        End If

        Buf = Trim(GetTableFilter(mSAFConnect, "GRDepartmentCat", True, "", False, False))
        If Buf <> "" Then
            ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverDepartment IS NULL OR EXISTS (SELECT * FROM GRDepartmentCatRel DCR WHERE DCR.IDGRDepartment=R.IDReceiverDepartment AND DCR.IDGRDepartmentCat IN (" & Buf & ")))"
        End If

        ' Repeats the receiver pattern for the five GA and five GB registers. R is reused here as
        ' the register number, which also gives aliases CR1 to CR5 inside each EXISTS subquery.
        For R = 1 To 5
            Buf = Trim(GetTableFilter(mSAFConnect, "GARegister" & CStr(R), True, "", False, False))
            If Buf <> "" Then
                ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverGARegister" & CStr(R) & " IS NULL OR R.IDReceiverGARegister" & CStr(R) & " IN (" & Buf & "))"
            End If

            Buf = Trim(GetTableFilter(mSAFConnect, "GARegister" & CStr(R) & "Cat", True, "", False, False))
            If Buf <> "" Then
                ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverGARegister" & CStr(R) & " IS NULL OR EXISTS (SELECT * FROM GARegister" & CStr(R) & "CatRel CR" & CStr(R) & " WHERE CR" & CStr(R) & ".IDGARegister" & CStr(R) & "=R.IDReceiverGARegister" & CStr(R) & " AND CR" & CStr(R) & ".IDGARegister" & CStr(R) & "Cat IN (" & Buf & ")))"
            End If

            Buf = Trim(GetTableFilter(mSAFConnect, "GBRegister" & CStr(R), True, "", False, False))
            If Buf <> "" Then
                ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverGBRegister" & CStr(R) & " IS NULL OR R.IDReceiverGBRegister" & CStr(R) & " IN (" & Buf & "))"
            End If

            Buf = Trim(GetTableFilter(mSAFConnect, "GBRegister" & CStr(R) & "Cat", True, "", False, False))
            If Buf <> "" Then
                ReceiverFilter = ReceiverFilter & " AND (R.IDReceiverGBRegister" & CStr(R) & " IS NULL OR EXISTS (SELECT * FROM GBRegister" & CStr(R) & "CatRel CR" & CStr(R) & " WHERE CR" & CStr(R) & ".IDGBRegister" & CStr(R) & "=R.IDReceiverGBRegister" & CStr(R) & " AND CR" & CStr(R) & ".IDGBRegister" & CStr(R) & "Cat IN (" & Buf & ")))"
            End If
        Next

        'Remove current report rows
        mSAFConnect.ExecuteSQL("DELETE FROM CPReportRow WHERE IDCPReport=" & ReportRS.Field("ID"), SQLExecuteEnum.sqlexecIndex)

        ' The old rows are already gone at this point. A refusal from here on jumps to
        ' noMakeReport, which sets "Cancelled" and returns Nothing.
        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        ' Work table names carry the user ID, so different users never share them. A leftover
        ' table from an earlier run is dropped first, and a failure to drop is ignored under
        ' Resume Next.
        tmpCPReport1 = "tmpCPReport1_" & mSAFConnect.UserID
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport1 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport1, SQLExecuteEnum.saExecNoLogs)
        On Error GoTo PErr

        ' tmpCPReport1 holds one row per asset that passes every filter: its latest receipt or
        ' movement row, and the row whose rate is used.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpCPReport1 & " (IDCADocRow int, IDCRCapitalAssets int, RateID int)", SQLExecuteEnum.saExecNoLogs)

        tmpCPReport3 = "tmpCPReport3_" & mSAFConnect.UserID
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport3 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport3, SQLExecuteEnum.saExecNoLogs)
        On Error GoTo PErr

        ' tmpCPReport3 holds, per asset, RateDate as the latest receipt, movement or rebuilding
        ' date, and DocDate as the latest receipt or movement date.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpCPReport3 & " (IDCRCapitalAssets int, DocDate datetime, RateDate datetime)", SQLExecuteEnum.saExecNoLogs)

        ' The insert lists RateDate before DocDate to match the SELECT order. R2 is joined on the
        ' same row ID but only for receipts and movements. So for a receipt followed by a later
        ' rebuilding, RateDate is the rebuilding date and DocDate the receipt date.
        mSAFConnect.ExecuteSQL("INSERT INTO " & tmpCPReport3 & "(IDCRCapitalAssets, RateDate, DocDate) " & vbCrLf &
                               "SELECT R.IDCRCapitalAssets, Max(R.DocDate), Max(R2.DocDate) " & vbCrLf &
                               "FROM CADocRow R " & vbCrLf &
                               vbTab & "left join (select * " & vbCrLf &
                               vbTab & vbTab & vbTab & "from cadocrow X " & vbCrLf &
                               vbTab & vbTab & vbTab & "where X.docname in ('CDReceipts', 'CDMovement') " & DateFilterX & AssetFilterX & ") R2 on R2.ID=R.ID " & vbCrLf &
                               "WHERE R.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') " & DateFilter & AssetFilter & vbCrLf &
                               "GROUP BY R.IDCRCapitalAssets",
                               SQLExecuteEnum.saExecNoLogs)
        mSAFConnect.ExecuteSQL("CREATE INDEX IDCRCapitalAssets ON " & tmpCPReport3 & " (IDCRCapitalAssets)", SQLExecuteEnum.sqlexecIndex)
        mSAFConnect.ExecuteSQL("CREATE INDEX DocDate ON " & tmpCPReport3 & " (DocDate)", SQLExecuteEnum.sqlexecIndex)

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        tmpCPReport4 = "tmpCPReport4_" & mSAFConnect.UserID
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport4 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport4, SQLExecuteEnum.saExecNoLogs)
        On Error GoTo PErr

        mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpCPReport4 & " (IDCRCapitalAssets int, ID int, RateID int)", SQLExecuteEnum.saExecNoLogs)

        ' tmpCPReport4 holds, per asset, the highest-ID receipt or movement row on its DocDate,
        ' and the highest-ID receipt, movement or rebuilding row on its RateDate. An asset with
        ' only rebuildings has a NULL DocDate and gets no row.
        mSAFConnect.ExecuteSQL("INSERT INTO " & tmpCPReport4 & "(IDCRCapitalAssets, ID, RateID) " & vbCrLf &
                               "SELECT A.IDCRCapitalAssets, Max(A.ID), Max(R.ID) " & vbCrLf &
                               "FROM (CADocRow A INNER JOIN " & tmpCPReport3 & " X ON A.DocDate = X.DocDate) " & vbCrLf &
                               vbTab & "inner join (select cx.docdate, cx.id, cx.IDCRCapitalAssets " & vbCrLf &
                               vbTab & vbTab & vbTab & "from cadocrow cx inner join " & tmpCPReport3 & " y on y.ratedate=cx.docdate " & vbCrLf &
                               vbTab & vbTab & vbTab & "WHERE cx.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') " & vbCrLf &
                               vbTab & vbTab & vbTab & vbTab & "and cx.IDCRCapitalAssets = y.IDCRCapitalAssets) R on R.docdate=X.ratedate " & vbCrLf &
                               "WHERE A.DocName IN ('CDReceipts', 'CDMovement') AND A.IDCRCapitalAssets = X.IDCRCapitalAssets " & vbCrLf &
                               vbTab & "and A.IDCRCapitalAssets = R.IDCRCapitalAssets " & vbCrLf &
                               "GROUP BY A.IDCRCapitalAssets",
                               SQLExecuteEnum.saExecNoLogs)
        mSAFConnect.ExecuteSQL("CREATE INDEX IDCRCapitalAssets ON " & tmpCPReport4 & " (IDCRCapitalAssets)", SQLExecuteEnum.sqlexecIndex)
        mSAFConnect.ExecuteSQL("CREATE INDEX ID ON " & tmpCPReport4 & " (ID)", SQLExecuteEnum.sqlexecIndex)

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        ' The receiver, partner and company filters are tested against each asset's single latest
        ' receipt or movement row and its document. An asset is kept or dropped as a whole on that
        ' one row.
        mSAFConnect.ExecuteSQL("INSERT INTO " & tmpCPReport1 & " (IDCADocRow, IDCRCapitalAssets, RateID) " & vbCrLf &
                               "SELECT R.ID, R.IDCRCapitalAssets, X.RateID " & vbCrLf &
                               "FROM CADocRow R, CADocument D, " & tmpCPReport4 & " X " & vbCrLf &
                               "WHERE D.ID = R.IDCADocument AND R.ID = X.ID " & DateFilter & ReceiverFilter, SQLExecuteEnum.saExecNoLogs)
        mSAFConnect.ExecuteSQL("CREATE INDEX IDCADocRow ON " & tmpCPReport1 & " (IDCADocRow)", SQLExecuteEnum.sqlexecIndex)
        mSAFConnect.ExecuteSQL("CREATE INDEX IDCRCapitalAssets ON " & tmpCPReport1 & " (IDCRCapitalAssets)", SQLExecuteEnum.sqlexecIndex)

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        tmpCPReport2 = "tmpCPReport2_" & mSAFConnect.UserID
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport2 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport2, SQLExecuteEnum.saExecNoLogs)
        On Error GoTo PErr

        ' tmpCPReport2 receives one opening-balance row per asset when the replay starts after an
        ' earlier amortization.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpCPReport2 & " (DocName nvarchar(20), IDCADocRow int, IDCRCapitalAssets int, DepreciationRate decimal(19,5), BaseQuantity decimal(19,5), BasicCost money," &
                " BasicCostRef money, DepreciatedCost money, DepreciatedCostRef money, AmortDate datetime)", SQLExecuteEnum.saExecNoLogs)

        mSAFConnect.ExecuteSQL("CREATE INDEX IDCRCapitalAssets ON " & tmpCPReport2 & " (IDCRCapitalAssets)", SQLExecuteEnum.sqlexecIndex)

        R_LValue = Nothing

        'Accounting years
        CADocRowRS = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        ' Skips the newest accounting year. AccBookingDate becomes the third-newest year's begin
        ' plus one day when there are at least three years, the second-newest's when there are
        ' two, and otherwise keeps the default Date value. It serves as a lower bound for FromDate.
        With CADocRowRS
            If Not .EOF Then
                .NextRec()
                If Not .EOF Then
                    AccBookingDate = CDate(.Field("AccYearBegin")).AddDays(1)
                    .NextRec()
                    If Not .EOF Then
                        AccBookingDate = CDate(.Field("AccYearBegin")).AddDays(1)
                    End If
                End If
            End If
        End With
        CADocRowRS = Nothing

        ' C counts the amortization rows up to the cut-off, and DDate is their latest date taken
        ' over all assets. So one FromDate applies to every asset.
        CADocRowRS = mSAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(R.DocDate) AS DDate" & vbCrLf &
                                                   "FROM CADocRow R WHERE R.DocName = 'CDAmortizing'" & DateFilter, "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        If CInt(CADocRowRS.Field("C")) = 0 Then
            CADocRowRS = Nothing
            ' Full replay: every row of each selected asset up to LastDate, with DRate taken from
            ' the asset's RateID row. The ordering by asset, date and ID is what the loop relies
            ' on to group assets and walk them chronologically.
            CADocRowRS = mSAFConnect.Parent.InitObject("SELECT R.*, R.DocName AS DName, R2.depreciationrate as DRate " & vbCrLf &
                                    "FROM CADocRow R INNER JOIN " & tmpCPReport1 & " T ON R.IDCRCapitalAssets = T.IDCRCapitalAssets " & vbCrLf &
                                    vbTab & "inner join cadocrow R2 on R2.id=T.RateID " & vbCrLf &
                                    "WHERE R.DocDate <= " & SQLDate(LastDate, False, False) & vbCrLf &
                                    "ORDER BY R.IDCRCapitalAssets, R.DocDate, R.ID", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        Else
            ' FromDate is the day after the last amortization entry. When that is older than
            ' AccBookingDate it is raised to AccBookingDate, or to LastDate + 1 day when
            ' AccBookingDate is not before LastDate, which leaves no rows to replay.
            FromDate = CDate(CADocRowRS.Field("DDate")).AddDays(1)
            If FromDate < AccBookingDate Then
                If AccBookingDate < LastDate Then
                    FromDate = AccBookingDate
                Else
                    FromDate = LastDate.AddDays(1)
                End If
            End If
            ' The staging tables are rebuilt as of the day before FromDate, so ID and RateID
            ' describe each asset just before the replay window.
            mSAFConnect.ExecuteSQL("DELETE FROM " & tmpCPReport3, SQLExecuteEnum.sqlexecIndex)
            mSAFConnect.ExecuteSQL("DELETE FROM " & tmpCPReport4, SQLExecuteEnum.saExecNoLogs)

            mSAFConnect.ExecuteSQL("INSERT INTO " & tmpCPReport3 & "(IDCRCapitalAssets, RateDate, DocDate) " & vbCrLf &
                                   "SELECT R.IDCRCapitalAssets, Max(R.DocDate), Max(R2.DocDate) " & vbCrLf &
                                   "FROM CADocRow R " & vbCrLf &
                                   vbTab & "left join (select * " & vbCrLf &
                                   vbTab & vbTab & vbTab & "from cadocrow X " & vbCrLf &
                                   vbTab & vbTab & vbTab & "where X.docname in ('CDReceipts', 'CDMovement') and X.docdate<" & SQLDate(FromDate, False, False) & AssetFilterX & ") R2 on R2.ID=R.ID " & vbCrLf &
                                   "WHERE R.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') and R.docdate<" & SQLDate(FromDate, False, False) & AssetFilter & vbCrLf &
                                   "GROUP BY R.IDCRCapitalAssets",
                                   SQLExecuteEnum.saExecNoLogs)

            mSAFConnect.ExecuteSQL("INSERT INTO " & tmpCPReport4 & "(IDCRCapitalAssets, ID, RateID) " & vbCrLf &
                                   "SELECT A.IDCRCapitalAssets, Max(A.ID), Max(R.ID) " & vbCrLf &
                                   "FROM CADocRow A INNER JOIN " & tmpCPReport3 & " X ON A.DocDate = X.DocDate " & vbCrLf &
                                   vbTab & "inner join (select cx.docdate, cx.id, cx.IDCRCapitalAssets " & vbCrLf &
                                   vbTab & vbTab & vbTab & "from cadocrow cx inner join " & tmpCPReport3 & " y on y.ratedate=cx.docdate " & vbCrLf &
                                   vbTab & vbTab & vbTab & "WHERE cx.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') " & vbCrLf &
                                   vbTab & vbTab & vbTab & vbTab & "and cx.IDCRCapitalAssets = y.IDCRCapitalAssets ) R on R.docdate=X.ratedate " & vbCrLf &
                                   "WHERE A.DocName IN ('CDReceipts', 'CDMovement') AND A.IDCRCapitalAssets = X.IDCRCapitalAssets " & vbCrLf &
                                   vbTab & "and A.IDCRCapitalAssets = R.IDCRCapitalAssets " & vbCrLf &
                                   "GROUP BY A.IDCRCapitalAssets",
                                   SQLExecuteEnum.saExecNoLogs)

            ' Collapses every row before FromDate into one row per asset tagged CDAmortizing.
            ' Movements add nothing, and consumptions subtract. Amortizations also subtract from
            ' the depreciated cost, so a receipt of 1200 followed by two amortizations of 10 gives
            ' BasicCost 1200 and DepreciatedCost 1180. Only the RateID row contributes a rate, and
            ' AmortDate is the asset's last amortization before FromDate.
            mSAFConnect.ExecuteSQL("INSERT INTO " & tmpCPReport2 & "(DocName, DepreciationRate, IDCADocRow, AmortDate, IDCRCapitalAssets" & vbCrLf &
                                   vbTab & ", BaseQuantity, BasicCost, BasicCostRef, DepreciatedCost, DepreciatedCostRef)" & vbCrLf &
                                   "SELECT 'CDAmortizing', sum(case when R.ID=T4.RateID then R.DepreciationRate else 0 end) as DRate, T4.ID, MA.DocDate, R.IDCRCapitalAssets" & vbCrLf &
                                   vbTab & ", sum(case when R.DocName=N'CDMovement' then 0 else case when R.DocName=N'CDConsumption' then -R.BaseQuantity else R.BaseQuantity end end)" & vbCrLf &
                                   vbTab & ", sum(case when R.DocName=N'CDMovement' then 0 else case when R.DocName=N'CDConsumption' then -R.BasicCost else R.BasicCost end end)" & vbCrLf &
                                   vbTab & ", sum(case when R.DocName=N'CDMovement' then 0 else case when R.DocName=N'CDConsumption' then -R.BasicCostRef else R.BasicCostRef end end)" & vbCrLf &
                                   vbTab & ", sum(case when R.DocName=N'CDMovement' then 0 else case when R.DocName In ('CDAmortizing','CDConsumption') then -R.DepreciatedCost else R.DepreciatedCost end end)" & vbCrLf &
                                   vbTab & ", sum(case when R.DocName=N'CDMovement' then 0 else case when R.DocName In ('CDAmortizing','CDConsumption') then -R.DepreciatedCostRef else R.DepreciatedCostRef end end)" & vbCrLf &
                                   "FROM CADocRow R INNER JOIN " & tmpCPReport1 & " T ON R.IDCRCapitalAssets=T.IDCRCapitalAssets " & vbCrLf &
                                   vbTab & "left join " & tmpCPReport4 & " T4 on T4.IDCRCapitalAssets = R.IDCRCapitalAssets" & vbCrLf &
                                   vbTab & "left join (select CR.IDCRCapitalAssets, max(CR.DocDate) as DocDate FROM CADocRow CR " & vbCrLf &
                                   vbTab & vbTab & vbTab & "where CR.DocDate < " & SQLDate(FromDate, False, False) & " AND CR.DocName=N'CDAmortizing'" & vbCrLf &
                                   vbTab & vbTab & vbTab & "group by CR.IDCRCapitalAssets) MA on MA.IDCRCapitalAssets=R.IDCRCapitalAssets" & vbCrLf &
                                   "WHERE R.DocDate < " & SQLDate(FromDate, False, False) & vbCrLf &
                                   "GROUP BY R.IDCRCapitalAssets, T4.ID, MA.DocDate",
                                   SQLExecuteEnum.saExecNoLogs)

            CADocRowRS = Nothing
            CADocRowRS = mSAFConnect.Parent.InitObject("SELECT Y.*" & vbCrLf &
                                                       "FROM (SELECT X.*, S.DocName AS DName, S.DepreciationRate AS DRate, S.BaseQuantity AS BQ" & vbCrLf &
                                                       vbTab & vbTab & vbTab & ", S.BasicCost AS BasicCostB, S.BasicCostRef AS BasicCostR" & vbCrLf &
                                                       vbTab & vbTab & vbTab & ", S.DepreciatedCost AS DepreciatedCostB, S.DepreciatedCostRef AS DepreciatedCostR, AmortDate as LAmortDate" & vbCrLf &
                                                       vbTab & vbTab & "FROM CADocRow X INNER JOIN " & tmpCPReport2 & " S ON S.IDCADocRow = X.ID" & vbCrLf &
                                                       vbTab & vbTab & "UNION ALL SELECT R.*, R.DocName AS DName, R.DepreciationRate AS DRate, 0, 0, 0, 0, 0, " & SQLDate(Today, False, False) & vbCrLf &
                                                       vbTab & vbTab & "FROM CADocRow R INNER JOIN " & tmpCPReport1 & " T ON R.IDCRCapitalAssets = T.IDCRCapitalAssets" & vbCrLf &
                                                       vbTab & vbTab & "WHERE R.DocDate >= " & SQLDate(FromDate, False, False) & " AND R.DocDate <= " & SQLDate(LastDate, False, False) & ") Y" & vbCrLf &
                                                       "ORDER BY Y.IDCRCapitalAssets, Y.DocDate, Y.ID", "", "", "", SAFRecordSetType.saRecOpenForwardOnly)
        End If

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        ' NewRec means the next pass starts a new asset. LastRec means the current asset has no
        ' more rows to consume.
        NewRec = True
        LastRec = True

        With CADocRowRS
            ' The loop consumes rows month by month and closes months until one starts after
            ' LastDate. It then writes the asset's row and sets NewRec. It stops only at EOF after
            ' that write.
            Do While Not (.EOF And NewRec)

                If NewRec Then

                    PrevCRCAssets = .Field("IDCRCapitalAssets")

                    ' For an opening row the first month ends at FromDate. With FromDate on the
                    ' 1st of a month, BegDate is the 1st of the previous month, CurDate is the day
                    ' before FromDate, and the balances load before any month is charged.
                    If CStr(.Field("DName")) = "CDAmortizing" Then
                        CurDate = FromDate.AddDays(-1)
                        BegDate = FromDate.AddMonths(-1)
                    Else
                        CurDate = .Field("DocDate")
                        ' Otherwise the first month is the calendar month of the asset's first
                        ' row. A row on the 17th gives BegDate on the 1st of that month and ToDate
                        ' on the 1st of the next.
                        BegDate = CurDate.AddDays(-CurDate.Day + 1)
                    End If

                    TCA_B = 0
                    CA_B = 0
                    TCA_Ref_B = 0
                    CA_Ref_B = 0
                    AmortVal = 0

                    TCA = 0
                    CA = 0
                    R_TCA = 0
                    R_CA = 0

                    ToDate = BegDate.AddMonths(1)

                    R_LValue = ""
                    LastRec = False
                    NewRec = False
                End If

                ' The current row belongs to the open month while its date is before ToDate.
                ' Otherwise, or when the asset has no rows left, the month is closed in the Else
                ' branch.
                If (CurDate < ToDate) And Not LastRec Then
                    Select Case CStr(.Field("DName"))
                        Case "CDAmortizing"
                            ' Opening row: loads the balances accumulated before FromDate and
                            ' takes the stored rate as both this month's and next month's rate.
                            ' The last amortization date becomes the row's date only when that
                            ' rate is non-zero.
                            DepLevel = CDec(.Field("DRate"))
                            MinAmortVal = CDec(.Field("DRate"))
                            TCA_B = .Field("BasicCostB")
                            CA_B = .Field("BasicCostR")
                            TCA_Ref_B = .Field("DepreciatedCostB")
                            CA_Ref_B = .Field("DepreciatedCostR")
                            AmortVal = CDec(.Field("BQ"))
                            TCA = TCA_B
                            CA = CA_B
                            R_TCA = TCA_Ref_B
                            R_CA = CA_Ref_B
                            If DepLevel <> 0 Then
                                R_LValue = .Field("LAmortDate")
                            End If
                        ' Additions always raise the running totals. They enter this month's basis
                        ' and rate only when DepreciationBegin is "C"; otherwise the month close
                        ' copies them into the basis from the next month on.
                        Case "CDReceipts", "CDRebuilding"
                            TCA_B = TCA_B + CDec(.Field("BasicCost"))
                            CA_B = CA_B + CDec(.Field("BasicCostRef"))
                            TCA_Ref_B = TCA_Ref_B + CDec(.Field("DepreciatedCost"))
                            CA_Ref_B = CA_Ref_B + CDec(.Field("DepreciatedCostRef"))
                            AmortVal = AmortVal + CDec(.Field("BaseQuantity"))
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                TCA = TCA + CDec(.Field("BasicCost"))
                                CA = CA + CDec(.Field("BasicCostRef"))
                                R_TCA = R_TCA + CDec(.Field("DepreciatedCost"))
                                R_CA = R_CA + CDec(.Field("DepreciatedCostRef"))
                                DepLevel = CDec(.Field("DepreciationRate"))
                            End If
                            MinAmortVal = CDec(.Field("DepreciationRate"))
                        ' Consumption mirrors the receipt case with subtraction, including the
                        ' DepreciationBegin rule.
                        Case "CDConsumption"
                            TCA_B = TCA_B - CDec(.Field("BasicCost"))
                            CA_B = CA_B - CDec(.Field("BasicCostRef"))
                            TCA_Ref_B = TCA_Ref_B - CDec(.Field("DepreciatedCost"))
                            CA_Ref_B = CA_Ref_B - CDec(.Field("DepreciatedCostRef"))
                            AmortVal = AmortVal - CDec(.Field("BaseQuantity"))
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                TCA = TCA - CDec(.Field("BasicCost"))
                                CA = CA - CDec(.Field("BasicCostRef"))
                                R_TCA = R_TCA - CDec(.Field("DepreciatedCost"))
                                R_CA = R_CA - CDec(.Field("DepreciatedCostRef"))
                                DepLevel = CDec(.Field("DepreciationRate"))
                            End If
                            MinAmortVal = CDec(.Field("DepreciationRate"))
                        ' A movement changes the rate only, never the amounts.
                        Case "CDMovement"
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                DepLevel = CDec(.Field("DepreciationRate"))
                            End If
                            MinAmortVal = CDec(.Field("DepreciationRate"))
                    End Select
                    ' DocName, unlike DName, is the stored document name, so an opening row takes
                    ' its receiver columns from its joined receipt or movement. The last receipt
                    ' or movement consumed decides the attributes written. CNullStr later writes a
                    ' 0 as null.
                    Select Case CStr(.Field("DocName"))
                        Case "CDReceipts", "CDMovement"
                            CRCAssetsCatID = CInt(.Field("IDReceiverCACat"))
                            BRAccountID = CInt(.Field("IDBRAccount"))
                            GRCompanyID = CInt(.Field("IDGRCompany"))
                            GRArticleID = CInt(.Field("IDReceiverArticle"))
                            GRProjectID = CInt(.Field("IDReceiverProject"))
                            GRDepartmentID = CInt(.Field("IDReceiverDepartment"))
                            DRStoreID = CInt(.Field("IDReceiverStore"))
                            WorkerID = CInt(.Field("IDReceiverWorker"))
                    End Select
                    ' The ID of the last row consumed is written as IDCADocRow.
                    CurCRCADocRow = CInt(.Field("ID"))
                    ' After moving on, LastRec stays False only when the next row belongs to the
                    ' same asset. Its date then goes into CurDate for the month test.
                    .NextRec()
                    LastRec = True
                    If Not .EOF Then
                        If (PrevCRCAssets = CInt(.Field("IDCRCapitalAssets"))) Then
                            LastRec = False
                            CurDate = .Field("DocDate")
                        End If
                    End If
                Else
                    ' Months that start before FromDate were already booked as amortization rows,
                    ' so they are not charged again. In a full replay FromDate keeps the default
                    ' Date value, so every month is charged.
                    If Not (BegDate < FromDate) Then
                        ' The monthly charge is basis × annual rate / 1200, rounded to cents. A
                        ' basis of 12000 at 10 gives 100. It is capped by the depreciated cost at
                        ' the month's start and by what remains, so 60 remaining limits it to 60.
                        If R_TCA > 0 And TCA_Ref_B > 0 Then

                            AmortAmount = Round(CDbl(TCA) * DepLevel / 1200, 2)
                            If (AmortAmount > R_TCA) Then
                                AmortAmount = R_TCA
                            End If

                            If (AmortAmount > TCA_Ref_B) Then
                                AmortAmount = TCA_Ref_B
                            End If

                            TCA_Ref_B = TCA_Ref_B - AmortAmount

                            If DepLevel <> 0 Then
                                ' The charged month's last day becomes the row's date. ToDate on
                                ' the 1st of a month gives the last day of the previous month.
                                R_LValue = ToDate.AddDays(-1)
                            End If
                        End If

                        ' The reference side is charged the same way but does not move the row's
                        ' date.
                        If R_CA > 0 And CA_Ref_B > 0 Then
                            AmortAmount = Round(CDbl(CA) * DepLevel / 1200, 2)
                            If (AmortAmount > R_CA) Then
                                AmortAmount = R_CA
                            End If
                            If (AmortAmount > CA_Ref_B) Then
                                AmortAmount = CA_Ref_B
                            End If
                            CA_Ref_B = CA_Ref_B - AmortAmount
                        End If
                    End If
                    ' Rolls into the next month: the latest rate, the running totals as the new
                    ' basis, and the current remaining values as the new caps.
                    DepLevel = MinAmortVal
                    TCA = TCA_B
                    CA = CA_B
                    R_TCA = TCA_Ref_B
                    R_CA = CA_Ref_B
                    BegDate = ToDate
                    ToDate = ToDate.AddMonths(1)
                End If
                ' Once the next month starts after LastDate, the asset is finished. With LastDate
                ' on the 15th, the month containing it is still closed and charged in full before
                ' the row is written.
                If (LastDate < BegDate) Then
                    ' Projects a monthly charge at the latest rate, or 0 when nothing remains. The
                    ' yearly figure is 12 times the rounded monthly one; when that rounds to 0, it
                    ' is 12 times the unrounded one. A basis of 100 at 5 gives 0.42 and 5.04. A
                    ' basis of 1 at 5 gives 0 monthly but 0.05 yearly.
                    TCA_Ref = If(TCA_Ref_B <= 0, 0, Round(CDbl(TCA_B) * MinAmortVal / 1200, 2))
                    CA_Ref = If(CA_Ref_B <= 0, 0, Round(CDbl(CA_B) * MinAmortVal / 1200, 2))

                    R_TCA_Ref = If(TCA_Ref = 0, Round(If(TCA_Ref_B <= 0, 0, CDbl(TCA_B) * MinAmortVal / 1200) * 12, 2), Round(TCA_Ref * 12, 2))
                    R_CA_Ref = If(CA_Ref = 0, Round(If(CA_Ref_B <= 0, 0, CDbl(CA_B) * MinAmortVal / 1200) * 12, 2), Round(CA_Ref * 12, 2))

                    ' Neither projection may exceed the depreciated cost still remaining.
                    If (R_TCA_Ref > TCA_Ref_B) Then
                        R_TCA_Ref = TCA_Ref_B
                    End If

                    If (R_CA_Ref > CA_Ref_B) Then
                        R_CA_Ref = CA_Ref_B
                    End If

                    If (TCA_Ref > TCA_Ref_B) Then
                        TCA_Ref = TCA_Ref_B
                    End If

                    If (CA_Ref > CA_Ref_B) Then
                        CA_Ref = CA_Ref_B
                    End If

                    ' Estimates the months left as remaining ÷ monthly charge, rounded up. 1000 ÷
                    ' 100 gives 10 and 1050 ÷ 100 gives 11. When the rounded charge is 0 but the
                    ' basis is below the remaining value, the estimate is 0. When the rounded
                    ' charge is 0 and the basis is not below it, the unrounded charge is used.
                    If (MinAmortVal > 0) And (TCA_B > 0) And (TCA_Ref_B > 0) Then
                        If (CDec(Round(CDbl(TCA_B) * MinAmortVal / 1200, 2)) = 0) And (TCA_B < TCA_Ref_B) Then
                            MonthsLeft = 0
                        Else
                            MonthsLeft = TCA_Ref_B / CDec(If(CDec(Round(CDbl(TCA_B) * MinAmortVal / 1200, 2)) = 0, CDbl(TCA_B) * MinAmortVal / 1200, Round(CDbl(TCA_B) * MinAmortVal / 1200, 2)))
                        End If
                        MonthsLeft = Int(MonthsLeft) + Math.Sign(MonthsLeft - Int(MonthsLeft))
                        ' The row's date becomes the first of LastDate's month plus MonthsLeft + 1
                        ' months minus one day. With 10 months left, that is the last day of the
                        ' 10th month after LastDate's month. This replaces any last-charged date
                        ' set earlier.
                        R_LValue = LastDate.AddDays(-LastDate.Day + 1)
                        R_LValue = CDate(R_LValue).AddMonths(CInt(Int(MonthsLeft) + 1))
                        R_LValue = CDate(R_LValue).AddDays(-1)
                    End If
                    ' Convert.ToString returns an empty string for Nothing and DBNull, so an asset
                    ' with no charge and no estimate gets a NULL DocDate. A date becomes an SQL
                    ' date literal.
                    If (Convert.ToString(R_LValue) = "") OrElse (Convert.ToString(R_LValue) = "0") Then
                        R_LValue = "NULL"
                    ElseIf IsDate(R_LValue) Then
                        R_LValue = SQLDate(R_LValue, False, False)
                    End If

                    ' Each plain column and its Base twin receive the same value, and the Ref
                    ' columns come from the reference side. Amount is the remaining depreciated
                    ' cost. TotalAmount is basic cost minus that. AmountYear and AmountMonth are
                    ' the projections above.
                    mSAFConnect.ExecuteSQL("INSERT INTO CPReportRow (IDCPReport, IDCADocRow, IDCRCapitalAssets, IDCRCapitalAssetsCat" & vbCrLf &
                              vbTab & ", DepreciationRate, IDBRAccount, IDGRCompany, IDGRArticle, IDGRProject, IDGRDepartment, IDDRStore, IDEREmployee" & vbCrLf &
                              vbTab & ", DocDate, Quantity, BasicCost, BasicCostBase, BasicCostRef" & vbCrLf &
                              vbTab & ", Amount, AmountBase, AmountRef" & vbCrLf &
                              vbTab & ", TotalAmount, TotalAmountBase, TotalAmountRef" & vbCrLf &
                              vbTab & ", AmountYear, AmountYearBase, AmountYearRef" & vbCrLf &
                              vbTab & ", AmountMonth, AmountMonthBase, AmountMonthRef)" & vbCrLf &
                              "VALUES (" & ReportRS.Field("ID") & ", " & CurCRCADocRow & "," & PrevCRCAssets & ", " & CNullStr(CRCAssetsCatID) & vbCrLf &
                              vbTab & ", " & SQLDouble(MinAmortVal) & ", " & CNullStr(BRAccountID) & "," & CNullStr(GRCompanyID) & ", " & CNullStr(GRArticleID) & ", " & CNullStr(GRProjectID) & ", " & CNullStr(GRDepartmentID) & ", " & CNullStr(DRStoreID) & ", " & CNullStr(WorkerID) & vbCrLf &
                              vbTab & ", " & CStr(R_LValue) & ", " & SQLDouble(AmortVal) & ", " & SQLDouble(TCA_B) & ", " & SQLDouble(TCA_B) & ", " & SQLDouble(CA_B) & vbCrLf &
                              vbTab & ", " & SQLDouble(TCA_Ref_B) & ", " & SQLDouble(TCA_Ref_B) & "," & SQLDouble(CA_Ref_B) & vbCrLf &
                              vbTab & ", " & SQLDouble(TCA_B - TCA_Ref_B) & ", " & SQLDouble(TCA_B - TCA_Ref_B) & ", " & SQLDouble(CA_B - CA_Ref_B) & vbCrLf &
                              vbTab & ", " & SQLDouble(R_TCA_Ref) & ", " & SQLDouble(R_TCA_Ref) & ", " & SQLDouble(R_CA_Ref) & vbCrLf &
                              vbTab & ", " & SQLDouble(TCA_Ref) & ", " & SQLDouble(TCA_Ref) & ", " & SQLDouble(CA_Ref) & ")", SQLExecuteEnum.saExecNoLogs)

                    ' The next pass either starts the next asset, or ends the loop when the
                    ' recordset is at EOF.
                    NewRec = True
                End If

            Loop

            If Callback IsNot Nothing Then
                If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                    GoTo noMakeReport
                End If
            End If
        End With
        CADocRowRS = Nothing

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        'delete lines with 0 values
        mSAFConnect.ExecuteSQL("DELETE FROM CPReportRow" & vbCrLf &
                               "WHERE Quantity=0 AND BasicCost=0 AND BasicCostBase=0 AND Amount=0 AND AmountBase=0 AND IDCPReport=" & ReportRS.Field("ID"), SQLExecuteEnum.saExecNoLogs)

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If
        End If

        ' Both branches copy ChargeTo from the asset's CDReceipts row into this report's rows.
        ' DBType 2 uses a direct join, and the other branch joins a filtered subquery.
        If mSAFConnect.DBType = 2 Then
            mSAFConnect.ExecuteSQL("UPDATE T" & vbCrLf &
                           "SET ChargeTo=R.ChargeTo" & vbCrLf &
                           "from CPReportRow T INNER JOIN CADocRow R ON R.IDCRCapitalAssets=T.IDCRCapitalAssets AND R.DocName=N'CDReceipts'" & vbCrLf &
                           "WHERE T.IDCPReport = " & ReportRS.Field("ID"), SQLExecuteEnum.saExecNoLogs)
        Else
            mSAFConnect.ExecuteSQL("UPDATE T" & vbCrLf &
                           "SET ChargeTo=R.ChargeTo" & vbCrLf &
                           "from CPReportRow T" & vbCrLf &
                           vbTab & "INNER JOIN (select IDCRCapitalAssets, ChargeTo" & vbCrLf &
                           vbTab & vbTab & vbTab & "from CADocRow where DocName=N'CDReceipts') R ON R.IDCRCapitalAssets=T.IDCRCapitalAssets" & vbCrLf &
                           "WHERE T.IDCPReport = " & ReportRS.Field("ID"), SQLExecuteEnum.saExecNoLogs)
        End If

        If Callback IsNot Nothing Then
            If Not Callback.Notify(1001, NOTIFY_PROGRESS, "", Nothing) Then
                GoTo noMakeReport
            End If

            ' A refused end notification goes to PErr rather than noMakeReport. The work tables
            ' are then dropped and the result stays Nothing, but "Cancelled" is not set.
            If Not Callback.Notify(1001, NOTIFY_END, "", Nothing) Then
                GoTo PErr
            End If
        End If

        ' Converts this report's rows according to pParams, the same call that SwitchBaseRefFields
        ' makes. A False result goes to PErr and leaves the result as Nothing.
        If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "CPReportRow", pParams, "IDCPReport=" & ReportRS.Field("ID")) Then
            GoTo PErr
        End If

        ParamsValue(pParams, "ReturnID") = ReportRS.Field("ID")
        mSAFConnect.Attributes(ISAFConnectAttributeEnum.Clustered) = "CPReportRow"

        ' The success path falls through into PErr, so success and failure share the same
        ' work-table cleanup.
        MakeReport = True
PErr:
        ' Cleanup errors are ignored so that one failed DROP does not stop the rest.
        On Error Resume Next

        CADocRowRS = Nothing

        If Trim(tmpCPReport1) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport1 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport1, SQLExecuteEnum.saExecNoLogs)
        End If

        If Trim(tmpCPReport2) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport2 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport2, SQLExecuteEnum.saExecNoLogs)
        End If

        If Trim(tmpCPReport3) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport3 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport3, SQLExecuteEnum.saExecNoLogs)
        End If

        If Trim(tmpCPReport4) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpCPReport4 & "', N'U') IS NOT NULL DROP TABLE " & tmpCPReport4, SQLExecuteEnum.saExecNoLogs)
        End If

        Exit Function

' Reached only through GoTo on a refused progress step. It returns Nothing and skips the DROPs;
' the same user's next run drops those tables before recreating them.
noMakeReport:

        ParamsValue(pParams, "Cancelled") = True

    End Function

    ''' <summary>
    ''' Splits on commas, skips blank items, and parses each item as a Long in the invariant
    ''' culture. " 5, 12 ,,7" gives "5,12,7", "+5" gives "5", and an empty input gives "", which
    ''' adds no filter. A non-integer or out-of-range item throws.
    ''' </summary>
    Private Function IDList(ByVal pList As String) As String
        Dim Parts As New List(Of String)
        For Each Item As String In pList.Split(","c)
            If Item.Trim() <> "" Then
                Parts.Add(Long.Parse(Item.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", Parts)
    End Function

    ''' <summary>
    ''' Turns 0 into the SQL literal null and any other value into its digits, so absent receiver
    ''' IDs are stored as NULL.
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
    ''' Reopens the saved header by ID and passes it to FillCodes. "ReturnID" is set only when
    ''' FillCodes returns True. The function itself always returns Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        Dim R As Object
        Dim RS As ISAFObject
        R = Nothing
        AfterUpdate = R
        RS = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & ParamsValue(pParams, "ID", "1"), "", SAFRecordSetType.saRecOpenDynamicReadOnly)
        If FillCodes(RS) Then
            ParamsValue(pParams, "ReturnID") = RS.Field("ID")
        End If
        RS = Nothing
    End Function

    ''' <summary>
    ''' Runs the same conversion that closes MakeReport for an existing report's rows. Errors are
    ''' ignored, and the function returns Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object
        On Error Resume Next
        Dim IDReport As Integer
        IDReport = ParamsValue(pParams, "ID", "1")
        SwitchCurFields(mSAFConnect, "CPReportRow", pParams, "IDCPReport=" & IDReport)
    End Function


#Region " InitFields "
    ''' <summary>
    ''' Clears and rebuilds mData's field list and sets its query. For most receiver dimensions
    ''' there is an IDS memo, a 127-character CTGR code field and a CATIDS memo. MakeReport reads
    ''' only non-record fields whose names end in IDS; the CTGR and CODES fields are not read by it.
    ''' </summary>
    Private Sub InitFields()
        Dim F As ISAFField
        With mData.Fields
            .Clear()

            F = .newField
            With F
                .Name = "ID"
                .FType = SAFDataType.saFld_INT
                .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .IndexType = IndexTypeEnum.SAFPrimary
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            End With
            .Add(F)

            ' Read by MakeReport as a list filter on IDReceiverWorker. WORKERCATIDS works through
            ' EREmployeeCatRel.
            F = .newField
            With F
                .Name = "WORKERIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "WORKERCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True

            End With
            .Add(F)

            F = .newField
            With F
                .Name = "WORKERCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "WORKERCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "STORECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "PROJECTCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            ' Read by MakeReport as a filter on the document's IDPartner, not on a row column.
            ' PARTNERCATIDS works through GRCompanyCatRel.
            F = .newField
            With F
                .Name = "PARTNERIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "PARTNERCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "PARTNERCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "PARTNERCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)


            F = .newField
            With F
                .Name = "GRPROJECTIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRPROJECTCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRPROJECTCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRDEPARTMENTCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRDEPARTMENTCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRCOMPANYIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRCOMPANYCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRCOMPANYCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRARTICLECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRARTICLECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            ' The GA and GB register fields have no dedicated branch in MakeReport. Their IDS and
            ' CATIDS names go through the generic fallbacks, which derive IDReceiverGBREGISTER5
            ' and GBREGISTER5CatRel from the prefix.
            F = .newField
            With F
                .Name = "GBREGISTER5IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER5CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER5CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER4IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER4CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER4CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER3IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER3CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER3CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER2IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER2CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER2CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER1IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER1CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GBREGISTER1CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER5IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER5CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER5CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)


            F = .newField
            With F
                .Name = "GAREGISTER4IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER4CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER4CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER3IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER3CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER3CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER2IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER2CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER2CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER1IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER1CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GAREGISTER1CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "EREMPLOYEEIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "EREMPLOYEECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "EMPLOYEECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DRSTOREIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DRSTORECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.CodeData) = True
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DRSTORECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            ' Serves as the report cut-off. It is excluded from the list loop by name and tested
            ' directly against 1900.
            F = .newField
            With F
                .Name = "DOCDATE"
                .FType = SAFDataType.saFld_DATE
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DEPARTMENTCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)


            ' CRCASSETSIDS and CRCASSETSCATIDS feed the asset filters that limit which assets are
            ' staged.
            F = .newField
            With F
                .Name = "CRCASSETSIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)


            ' A CODES field does not end in IDS, so MakeReport passes over it.
            F = .newField
            With F
                .Name = "CRCASSETSCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "CRCASSETSCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            '----------------------------------------------

            F = .newField
            With F
                .Name = "COMPANYCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "BREGISTER5CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "BREGISTER4CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "BREGISTER3CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "BREGISTER2CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "BREGISTER1CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "ARTICLECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "AREGISTER5CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "AREGISTER4CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "AREGISTER3CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "AREGISTER2CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "AREGISTER1CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            ' IDSAFUSER, IDSAFShortCut and IDSAFForms are skipped by name in MakeReport, although
            ' their names end in IDs-like text only by chance.
            F = .newField
            With F
                .Name = "IDSAFUSER"
                .FType = SAFDataType.saFld_INT
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.saFld_INT
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.saNONUniqueIndex
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDSAFForms"
                .FType = SAFDataType.saFld_INT
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.saNONUniqueIndex
            End With
            .Add(F)

            ' CurrencyMode ends in neither IDS nor a skipped name, so the list loop reads and
            ' discards it.
            F = .newField
            With F
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFText
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.FilterSQL) = True
            End With
            .Add(F)

            ' The record link resolves IDSAFUSER to the user object. Record-type fields are
            ' skipped by MakeReport's loop.
            F = .newField
            With F
                .Name = "SAFUSER"
                .FType = SAFDataType.saFld_RECORD
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SafIsInternal
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(F)

            ' Child rows are linked by IDCPREPORT; keep this in step with the SAFDependencies attribute.
            F = .newField
            With F
                .Name = "CPREPORTROW"
                .FType = SAFDataType.saFld_RECORD
                .LinkObject = "CPREPORTROW"
                ' The report's output rows hang off this link. Its link property maps the child's
                ' IDCPREPORT to this record's ID.
                .LinkAttributes = LinkAttributeEnum.saAutoInit Or LinkAttributeEnum.saLinkParent
                .LinkQuery = "IDCPREPORT=<?>"
                With .LinkProperty
                    .Name = "IDCPREPORT"
                    .Value = "ID"
                End With
            End With
            .Add(F)
            ' The query is set after the field list so that it describes the complete structure.
            mData.Query = "SELECT * FROM CPREPORT"
        End With
    End Sub
#End Region


#Region "Externally Called Functions"
    ''' <summary>
    ''' Dispatches by name; Option Compare Text makes the match case-insensitive. When no params are
    ''' passed, a new set is created, and a non-zero pID is stored as "ID". A passed params object
    ''' is used unchanged and pID is ignored. Unknown names go to mData with ID 0.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

#End Region

#Region "Map ISAFObject Members"
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' AfterUpdate uses this name to reopen the saved header record.
            Return "CPReport"
        End Get
    End Property

    ''' <summary>
    ''' This member and those that follow forward unchanged to mData unless noted.
    ''' </summary>
    Private Function iSAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function iSAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        iSAFObject_AddNew = mData.AddNew()
    End Function

    Private Function iSAFObject_Update() As Boolean Implements ISAFObject.Update
        ' Runs CheckIDFields on mData before every save.
        SAFServFunctions.CheckIDFields(mData)
        iSAFObject_Update = mData.Update()
    End Function

    Private Function iSAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function iSAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function iSAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function iSAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function iSAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function iSAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function iSAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function


    Private ReadOnly Property iSAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function iSAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function iSAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindDefault) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function iSAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property iSAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function iSAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property iSAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property


    Private Property iSAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object values other than strings are assigned by reference. Everything else goes
            ' through let_Field, except dotted names.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
                Exit Property
            End If
            If InStr(1, pIndex, ".") > 0 Then
                ' flat
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                Dim I As Integer
                Dim O As ISAFObject
                I = InStr(1, pIndex, ".")
                O = mData.Field(Left(pIndex, I - 1)) ' this goes through casting to ISAFObject (if data type doesn't apply)
                ' it is not necessary to unset flat object!
                O.Field(Mid(pIndex, I + 1)) = value
                Exit Property
            End If
            mData.let_Field(pIndex, value)
        End Set
    End Property
    Private Property iSAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property iSAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property iSAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property iSAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property iSAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Private ReadOnly Property iSAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' A failed validation stores mData's error text for Attributes to return. A valid
            ' object, at EOF or not, reports True.
            Dim R As Boolean
            R = mData.IsValid()
            If Not R Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            Return R
        End Get
    End Property

    Private Property iSAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property iSAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim R As ISAFParams
            Dim Li As Object(,)

            ' Some attributes are answered here and all others come from mData. The clustered and
            ' primary keys are both ID, both pending flags are always False, and FlatObjectFields
            ' returns a fixed number.
            Select Case index
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    R = mSAFConnect.Parent.newISAFParams
                    ParamsValue(R, "Clustered") = "ID"
                    ParamsValue(R, "Primary") = "ID"
                    Return R

                Case ISAFObjectAttributeEnum.SAFDependencies
                    ' One row with three columns: the dependent object CPReportRow, its link
                    ' column IDCPREPORT, and False.
                    ReDim Li(0, 2)
                    Li(0, 0) = "CPReportRow"
                    Li(0, 1) = "IDCPREPORT"
                    Li(0, 2) = False

                    Return Li

                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.sfoChangesPending
                    Return False

                Case ISAFObjectAttributeEnum.sfoUpdatePending
                    Return False

                Case ISAFObjectAttributeEnum.FlatObjectFields
                    Return 3061
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal value As Object)
            ' Setting mirrors the Field setter: non-string references are assigned by reference,
            ' and everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property iSAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag() = Value
        End Set
    End Property

    Private Property iSAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Only the first assignment creates mData, links it back to this object and builds its
            ' fields. Later assignments replace mSAFConnect but leave mData's own connection as it
            ' was.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property iSAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent

        End Get
        Set(ByVal Value As ISAFObject)
            ' Kept only for the Parent getter; mData's parent is this object, set in the
            ' SAFConnect setter.
            mParent = Value

        End Set
    End Property

#End Region

End Class
