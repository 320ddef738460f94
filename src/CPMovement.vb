' Exposes the CPMovement object to COM callers as an ISAFObject. It wraps a standard object
' obtained from the connection and forwards almost every interface member to it. SAFConnect must
' be assigned first: that assignment creates the wrapped object, makes this instance its parent,
' and builds the field list and base query through InitFields. Execute sends three command names
' to methods of this class and passes any other name on to the wrapped object. MakeReport reads
' one CPMovement record, turns its stored flags and criteria into a WHERE clause over CADocRow,
' and refills CPMovementRow for that record. It reports progress and accepts cancellation through
' an optional callback carried in the parameters.
Option Compare Text

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ClassInterfaceType.None suppresses the automatic class interface, so COM clients reach this
''' object only through ISAFObject, the default interface. The ProgId is the name COM clients use to
''' create it.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), _
 ComVisible(True), _
 ProgId("CPMovement_NET.CPMovement"), _
 ClassInterface(ClassInterfaceType.None)> _
Public Class CPMovement
     Implements ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property. MakeReport, AfterUpdate, Execute and the
    ''' attribute getter use its Parent to open records, create parameter sets and translate
    ''' messages, and MakeReport also runs its SQL through it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Standard object that holds the records, fields, query and most attributes. It is created on
    ''' the first SAFConnect assignment and stays Nothing until then, so any member that delegates
    ''' to it raises a null reference error if called earlier.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Holds whatever the Parent property was given. The wrapped object's own parent is this
    ''' instance, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Failure text copied from the wrapped object by IsValid and returned for the
    ''' SAFErrorDescription attribute. It starts empty and is overwritten only on the next failed
    ''' check.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Rebuilds the CPMovementRow entries of one CPMovement record. It loads the record named by
    ''' the ID parameter and deletes that record's old rows. It then builds a filter from the
    ''' record's flag and criteria columns and inserts one row per matching CADocRow with a single
    ''' INSERT ... SELECT. Each status notification is a cancellation point. Errors jump to
    ''' ErrorHandler, which shows a translated message unless the report completed and always sends
    ''' the end-of-task notification.
    ''' </summary>
    Function MakeReport(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object

        ' Set only after ReturnID has been written. ErrorHandler reads it to choose between
        ' showing the error message and ending quietly.
        Dim Completed As Boolean
        ' Loop counter for the five GA and the five GB register groups.
        Dim I As Short
        Dim SAFCallBack As ISAFCallback = Nothing

        ' The result is True once the report is built and False on every other path. The outcome
        ' also goes back through pParams: ReturnID when built, Cancelled when the callback stopped it.
        MakeReport = False
        ' From here on, any runtime error lands at ErrorHandler with Completed still False. That
        ' includes a failed CLng on the ID, a failed date or text conversion of a field, and a
        ' failed number parse in IDList.
        On Error GoTo ErrorHandler
        ' The callback is optional. Without it the report runs with no notifications and no
        ' message box, and it cannot be cancelled.
        If pParams.Exists("CallBack") Then SAFCallBack = CType(ParamsValue(pParams, "CallBack"), ISAFCallback)
        If Not SAFCallBack Is Nothing Then

            ' Announces the start of the task. The matching end-of-task notification is sent in
            ' ErrorHandler.
            Call SAFCallBack.Notify(1001, NOTIFY_BEGIN, "", 4)
        End If
        Dim selISAFObject As ISAFObject
        ' Accumulates the body of the WHERE clause. The document-type term is written first. Every
        ' later criterion is appended with a leading " AND", so that term must stay first.
        Dim strFilter As String

        ' With no ID parameter, the Case Else branch does nothing and control falls into
        ' ErrorHandler. The caller gets False and, if a callback is present, the error message.
        Select Case ParamsCount(pParams, "ID")
            Case Is >= 1

                ' CLng turns the ID into a number before it goes into the SQL text, so a
                ' non-numeric value raises an error instead of reaching the query. The record is
                ' opened read-only because this method only reads its columns.
                selISAFObject = mSAFConnect.Parent.InitObject("SELECT * FROM CPMovement WHERE ID = " & CLng(ParamsValue(pParams, "ID", "1")), "", "", "", SAFRecordSetType.SAFReadOnly)
                strFilter = ""
                With selISAFObject
                    ' An ID that matches no record is treated as an error and ends through
                    ' ErrorHandler without touching CPMovementRow.
                    If .EOF Then GoTo ErrorHandler

                    If Not SAFCallBack Is Nothing Then
                        ' When the callback answers False, the method jumps to Cancelled and skips
                        ' every later step.
                        If Not SAFCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStatus, "", Nothing) Then GoTo Cancelled
                    End If

                    ' Clears the previous result for this movement, plus any rows with no owner,
                    ' before the new set is inserted. If SQLDelete reports failure, nothing is
                    ' inserted and the method ends through ErrorHandler.
                    If Not SQLDelete(mSAFConnect, "DELETE FROM CPMovementRow WHERE (IDCPMovement = " & .Field("ID") & " OR IDCPMovement IS NULL)", SQLExecuteEnum.SQLExecuteDefault) Then GoTo ErrorHandler
                    If Not SAFCallBack Is Nothing Then
                        If Not SAFCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStatus, "", Nothing) Then GoTo Cancelled
                    End If

                    ' Each document-type flag is read as an Integer, so any nonzero value counts
                    ' as selected. The selected names are collected as a quoted list that ends
                    ' with a comma.
                    If CType(.Field("CDReceipts"), Integer) Then
                        strFilter = "'CDReceipts',"
                    End If
                    ' The flags are independent and each appends its own name, so any combination
                    ' of the five document types can be selected together.
                    If CType(.Field("CDMovement"), Integer) Then
                        strFilter = strFilter & "'CDMovement',"
                    End If
                    If CType(.Field("CDRebuilding"), Integer) Then
                        strFilter = strFilter & "'CDRebuilding',"
                    End If
                    If CType(.Field("CDConsumption"), Integer) Then
                        strFilter = strFilter & "'CDConsumption',"
                    End If
                    If CType(.Field("CDAmortizing"), Integer) Then
                        strFilter = strFilter & "'CDAmortizing',"
                    End If

                    ' Drops the trailing comma and wraps the list. Example: with CDReceipts and
                    ' CDMovement set, the list 'CDReceipts','CDMovement', becomes " R.DocName IN
                    ' ('CDReceipts','CDMovement')". The leading space lets it join the word WHERE
                    ' directly in the INSERT.
                    If strFilter <> "" Then
                        strFilter = Left(strFilter, Len(strFilter) - 1)
                        strFilter = " R.DocName IN (" & strFilter & ")"
                    Else
                        If Not SAFCallBack Is Nothing Then

                            If Not SAFCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStatus, "", Nothing) Then GoTo Cancelled
                        End If
                        ' With no document type selected, no filter is built and the INSERT is
                        ' skipped. The old rows are already deleted, so the report completes with
                        ' an empty row set and still returns True with ReturnID set.
                        GoTo NoCADocRows
                    End If
                    ' The date range is added only when both dates are later than 1 January 1900.
                    ' If either date is unset or earlier, the report has no date bound at all, not
                    ' a one-sided one. SQLDate renders each date for the SQL text.
                    If CType(.Field("DocBegDate"), Date) > #1/1/1900# And CType(.Field("DocEndDate"), Date) > #1/1/1900# Then
                        strFilter = strFilter & " AND R.DocDate BETWEEN " & SQLDate(.Field("DocBegDate"), False, False) & " AND " & SQLDate(.Field("DocEndDate"), False, False)
                    End If
                    ' For each criterion dimension, the explicit ID list takes precedence over the
                    ' category-ID list, which takes precedence over the category name. Only one of
                    ' the three is applied per dimension. Example: CRCAssetsIDs "4, 9" adds " AND
                    ' R.IDCRCapitalAssets IN (4,9)", and the asset-category list is then ignored.
                    If Trim(CType(.Field("CRCAssetsIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND R.IDCRCapitalAssets IN (" & IDList(.Field("CRCAssetsIDs")) & ")"

                    ElseIf Trim(CType(.Field("CRCAssetsCatIDs"), String)) <> "" Then

                        ' Asset categories are checked through CRCapitalAssets, matching the row's
                        ' asset to any of the listed category IDs.
                        strFilter = strFilter & " AND EXISTS (SELECT * FROM CRCapitalAssets CA WHERE R.IDCRCapitalAssets = CA.ID AND CA.IDCRCapitalAssetsCat IN (" & IDList(.Field("CRCAssetsCatIDs")) & "))"

                    End If
                    ' Partner, company and employee criteria are tested on the document header.
                    ' GDocument is joined to the row through IDCADocument, so every row of a
                    ' matching document passes.
                    If Trim(CType(.Field("PartnerIDs"), String)) <> "" Then
                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD WHERE CD.ID = R.IDCADocument AND CD.IDPartner IN (" & IDList(.Field("PartnerIDs")) & "))"
                    ElseIf Trim(CType(.Field("PartnerCatIDs"), String)) <> "" Then

                        ' Partner categories come from the company category relation, matched on
                        ' the header's IDPartner.
                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD, GRCompanyCatRel REL WHERE CD.ID = R.IDCADocument AND CD.IDPartner = REL.IDGRCompany AND REL.IDGRCompanyCat IN (" & IDList(.Field("PartnerCatIDs")) & "))"

                    ElseIf Trim(CType(.Field("PartnerCtgr"), String)) <> "" Then

                        ' Category names are trimmed, and each single quote is doubled before the
                        ' name goes between quotes. A name containing an apostrophe therefore
                        ' still gives a valid string literal. The comparison is against
                        ' CAT.Category.
                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD, GRCompanyCatRel REL, GRCompanyCat CAT WHERE CD.ID = R.IDCADocument AND CD.IDPartner = REL.IDGRCompany AND REL.IDGRCompanyCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("PartnerCtgr"), String)), "'", "''") & "')"

                    End If
                    ' Company criteria follow the partner pattern but use the header's IDGRCompany
                    ' column instead of IDPartner.
                    If Trim(CType(.Field("GRCompanyIDs"), String)) <> "" Then
                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD WHERE CD.ID = R.IDCADocument AND CD.IDGRCompany IN (" & IDList(.Field("GRCompanyIDs")) & "))"
                    ElseIf Trim(CType(.Field("GRCompanyCatIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD, GRCompanyCatRel REL WHERE CD.ID = R.IDCADocument AND CD.IDGRCompany = REL.IDGRCompany AND REL.IDGRCompanyCat IN (" & IDList(.Field("GRCompanyCatIDs")) & "))"

                    ElseIf Trim(CType(.Field("GRCompanyCtgr"), String)) <> "" Then

                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD, GRCompanyCatRel REL, GRCompanyCat CAT WHERE CD.ID = R.IDCADocument AND CD.IDGRCompany = REL.IDGRCompany AND REL.IDGRCompanyCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("GRCompanyCtgr"), String)), "'", "''") & "')"

                    End If
                    ' Department criteria, like the store, project, worker, article and register
                    ' criteria after them, depend on the document type. CDReceipts and
                    ' CDRebuilding rows are matched on the receiver side, CDConsumption and
                    ' CDAmortizing rows on the sender side, and CDMovement rows when either side
                    ' matches. A row whose DocName is in none of these groups never passes such a
                    ' term.
                    If Trim(CType(.Field("GRDepartmentIDs"), String)) <> "" Then

                        ' The same ID list is inserted four times, once for each side and group.
                        ' AND binds tighter than OR in SQL, so each DocName test stays paired with
                        ' its own side.
                        strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverDepartment IN (" & IDList(.Field("GRDepartmentIDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderDepartment IN (" & IDList(.Field("GRDepartmentIDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverDepartment IN (" & IDList(.Field("GRDepartmentIDs")) & ") OR R.IDSenderDepartment IN (" & IDList(.Field("GRDepartmentIDs")) & ")))))"

                    ElseIf Trim(CType(.Field("GRDepartmentCatIDs"), String)) <> "" Then

                        ' Category-ID form: an EXISTS over the department category relation with
                        ' the same receiver or sender choice, restricted to the listed category
                        ' IDs.
                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM GRDepartmentCatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGRDepartment = R.IDReceiverDepartment) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGRDepartment = R.IDSenderDepartment) OR (R.DocName = 'CDMovement' AND (REL.IDGRDepartment = R.IDReceiverDepartment OR REL.IDGRDepartment = R.IDSenderDepartment))) AND REL.IDGRDepartmentCat IN (" & IDList(.Field("GRDepartmentCatIDs")) & ")))"

                    ElseIf Trim(CType(.Field("GRDepartmentCtgr"), String)) <> "" Then

                        ' Category-name form: as above, but the relation is joined to the category
                        ' table and compared by name.
                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM GRDepartmentCatRel REL, GRDepartmentCat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGRDepartment = R.IDReceiverDepartment) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGRDepartment = R.IDSenderDepartment) OR (R.DocName = 'CDMovement' AND (REL.IDGRDepartment = R.IDReceiverDepartment OR REL.IDGRDepartment = R.IDSenderDepartment))) AND REL.IDGRDepartmentCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("GRDepartmentCtgr"), String)), "'", "''") & "'))"

                    End If
                    ' Store criteria repeat the department scheme on IDReceiverStore and
                    ' IDSenderStore, using the store category tables.
                    If Trim(CType(.Field("DRStoreIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverStore IN (" & IDList(.Field("DRStoreIDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderStore IN (" & IDList(.Field("DRStoreIDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverStore IN (" & IDList(.Field("DRStoreIDs")) & ") OR R.IDSenderStore IN (" & IDList(.Field("DRStoreIDs")) & ")))))"

                    ElseIf Trim(CType(.Field("DRStoreCatIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM DRStoreCatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDDRStore = R.IDReceiverStore) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDDRStore = R.IDSenderStore) OR (R.DocName = 'CDMovement' AND (REL.IDDRStore = R.IDReceiverStore OR REL.IDDRStore = R.IDSenderStore))) AND REL.IDDRStoreCat IN (" & IDList(.Field("DRStoreCatIDs")) & ")))"

                    ElseIf Trim(CType(.Field("DRStoreCtgr"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM DRStoreCatRel REL, DRStoreCat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDDRStore = R.IDReceiverStore) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDDRStore = R.IDSenderStore) OR (R.DocName = 'CDMovement' AND (REL.IDDRStore = R.IDReceiverStore OR REL.IDDRStore = R.IDSenderStore))) AND REL.IDDRStoreCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("DRStoreCtgr"), String)), "'", "''") & "'))"

                    End If
                    ' Project criteria repeat the same scheme on the receiver and sender project
                    ' columns.
                    If Trim(CType(.Field("GRProjectIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverProject IN (" & IDList(.Field("GRProjectIDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderProject IN (" & IDList(.Field("GRProjectIDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverProject IN (" & IDList(.Field("GRProjectIDs")) & ") OR R.IDSenderProject IN (" & IDList(.Field("GRProjectIDs")) & ")))))"

                    ElseIf Trim(CType(.Field("GRProjectCatIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM GRProjectCatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGRProject = R.IDReceiverProject) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGRProject = R.IDSenderProject) OR (R.DocName = 'CDMovement' AND (REL.IDGRProject = R.IDReceiverProject OR REL.IDGRProject = R.IDSenderProject))) AND REL.IDGRProjectCat IN (" & IDList(.Field("GRProjectCatIDs")) & ")))"

                    ElseIf Trim(CType(.Field("GRProjectCtgr"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM GRProjectCatRel REL, GRProjectCat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGRProject = R.IDReceiverProject) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGRProject = R.IDSenderProject) OR (R.DocName = 'CDMovement' AND (REL.IDGRProject = R.IDReceiverProject OR REL.IDGRProject = R.IDSenderProject))) AND REL.IDGRProjectCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("GRProjectCtgr"), String)), "'", "''") & "'))"

                    End If
                    ' Employee criteria use the header's IDEREmployee. The worker criteria below
                    ' use the row's sender or receiver worker instead.
                    If Trim(CType(.Field("EREmployeeIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD WHERE CD.ID = R.IDCADocument AND CD.IDEREmployee IN (" & IDList(.Field("EREmployeeIDs")) & "))"

                    ElseIf Trim(CType(.Field("EREmployeeCatIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD, EREmployeeCatRel REL WHERE CD.ID = R.IDCADocument AND CD.IDEREmployee = REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & IDList(.Field("EREmployeeCatIDs")) & "))"

                    ElseIf Trim(CType(.Field("EREmployeeCtgr"), String)) <> "" Then

                        strFilter = strFilter & " AND EXISTS (SELECT CD.ID FROM GDocument CD, EREmployeeCatRel REL, EREmployeeCat CAT WHERE CD.ID = R.IDCADocument AND CD.IDEREmployee = REL.IDEREmployee AND REL.IDEREmployeeCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("EREmployeeCtgr"), String)), "'", "''") & "')"

                    End If
                    ' Worker criteria follow the receiver and sender scheme on the row's worker
                    ' columns.
                    If Trim(CType(.Field("WorkerIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverWorker IN (" & IDList(.Field("WorkerIDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderWorker IN (" & IDList(.Field("WorkerIDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverWorker IN (" & IDList(.Field("WorkerIDs")) & ") OR R.IDSenderWorker IN (" & IDList(.Field("WorkerIDs")) & ")))))"

                    ElseIf Trim(CType(.Field("WorkerCatIDs"), String)) <> "" Then

                        ' Worker categories use the employee category tables: the row's worker ID
                        ' is matched against IDEREmployee in EREmployeeCatRel.
                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDEREmployee = R.IDReceiverWorker) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDEREmployee = R.IDSenderWorker) OR (R.DocName = 'CDMovement' AND (REL.IDEREmployee = R.IDReceiverWorker OR REL.IDEREmployee = R.IDSenderWorker))) AND REL.IDEREmployeeCat IN (" & IDList(.Field("WorkerCatIDs")) & ")))"

                    ElseIf Trim(CType(.Field("WorkerCtgr"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM EREmployeeCatRel REL, EREmployeeCat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDEREmployee = R.IDReceiverWorker) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDEREmployee = R.IDSenderWorker) OR (R.DocName = 'CDMovement' AND (REL.IDEREmployee = R.IDReceiverWorker OR REL.IDEREmployee = R.IDSenderWorker))) AND REL.IDEREmployeeCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("WorkerCtgr"), String)), "'", "''") & "'))"

                    End If
                    ' Article criteria follow the same receiver and sender scheme on the row's
                    ' article columns.
                    If Trim(CType(.Field("GRArticleIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverArticle IN (" & IDList(.Field("GRArticleIDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderArticle IN (" & IDList(.Field("GRArticleIDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverArticle IN (" & IDList(.Field("GRArticleIDs")) & ") OR R.IDSenderArticle IN (" & IDList(.Field("GRArticleIDs")) & ")))))"

                    ElseIf Trim(CType(.Field("GRArticleCatIDs"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM GRArticleCatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGRArticle = R.IDReceiverArticle) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGRArticle = R.IDSenderArticle) OR (R.DocName = 'CDMovement' AND (REL.IDGRArticle = R.IDReceiverArticle OR REL.IDGRArticle = R.IDSenderArticle))) AND REL.IDGRArticleCat IN (" & IDList(.Field("GRArticleCatIDs")) & ")))"

                    ElseIf Trim(CType(.Field("GRArticleCtgr"), String)) <> "" Then

                        strFilter = strFilter & " AND (EXISTS (SELECT * FROM GRArticleCatRel REL, GRArticleCat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGRArticle = R.IDReceiverArticle) OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGRArticle = R.IDSenderArticle) OR (R.DocName = 'CDMovement' AND (REL.IDGRArticle = R.IDReceiverArticle OR REL.IDGRArticle = R.IDSenderArticle))) AND REL.IDGRArticleCat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("GRArticleCtgr"), String)), "'", "''") & "'))"

                    End If
                    ' Repeats the three-way choice for GARegister1 to GARegister5, building field,
                    ' column and table names from the loop number. Example: with I = 3 it reads
                    ' GARegister3IDs and filters on IDReceiverGARegister3 and IDSenderGARegister3,
                    ' or it uses GARegister3CatRel and GARegister3Cat for categories.
                    For I = 1 To 5
                        If Trim(CType(.Field("GARegister" & I & "IDs"), String)) <> "" Then

                            strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverGARegister" & I & " IN (" & IDList(.Field("GARegister" & I & "IDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderGARegister" & I & " IN (" & IDList(.Field("GARegister" & I & "IDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverGARegister" & I & " IN (" & IDList(.Field("GARegister" & I & "IDs")) & ") OR R.IDSenderGARegister" & I & " IN (" & IDList(.Field("GARegister" & I & "IDs")) & ")))))"

                        ElseIf Trim(CType(.Field("GARegister" & I & "CatIDs"), String)) <> "" Then

                            strFilter = strFilter & " AND (EXISTS (SELECT * FROM GARegister" & I & "CatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGARegister" & I & " = R.IDReceiverGARegister" & I & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGARegister" & I & " = R.IDSenderGARegister" & I & ") OR (R.DocName = 'CDMovement' AND (REL.IDGARegister" & I & " = R.IDReceiverGARegister" & I & " OR REL.IDGARegister" & I & " = R.IDSenderGARegister" & I & "))) AND REL.IDGARegister" & I & "Cat IN (" & IDList(.Field("GARegister" & I & "CatIDs")) & ")))"

                        ElseIf Trim(CType(.Field("GARegister" & I & "Ctgr"), String)) <> "" Then

                            strFilter = strFilter & " AND (EXISTS (SELECT * FROM GARegister" & I & "CatRel REL, GARegister" & I & "Cat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGARegister" & I & " = R.IDReceiverGARegister" & I & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGARegister" & I & " = R.IDSenderGARegister" & I & ") OR (R.DocName = 'CDMovement' AND (REL.IDGARegister" & I & " = R.IDReceiverGARegister" & I & " OR REL.IDGARegister" & I & " = R.IDSenderGARegister" & I & "))) AND REL.IDGARegister" & I & "Cat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("GARegister" & I & "Ctgr"), String)), "'", "''") & "'))"

                        End If
                    Next

                    ' Same scheme for GBRegister1 to GBRegister5, with the GB field names and GB
                    ' category tables.
                    For I = 1 To 5
                        If Trim(CType(.Field("GBRegister" & I & "IDs"), String)) <> "" Then

                            strFilter = strFilter & " AND ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND R.IDReceiverGBRegister" & I & " IN (" & IDList(.Field("GBRegister" & I & "IDs")) & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND R.IDSenderGBRegister" & I & " IN (" & IDList(.Field("GBRegister" & I & "IDs")) & ")) OR (R.DocName = 'CDMovement' AND (R.IDReceiverGBRegister" & I & " IN (" & IDList(.Field("GBRegister" & I & "IDs")) & ") OR R.IDSenderGBRegister" & I & " IN (" & IDList(.Field("GBRegister" & I & "IDs")) & ")))))"

                        ElseIf Trim(CType(.Field("GBRegister" & I & "CatIDs"), String)) <> "" Then

                            strFilter = strFilter & " AND (EXISTS (SELECT * FROM GBRegister" & I & "CatRel REL WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGBRegister" & I & " = R.IDReceiverGBRegister" & I & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGBRegister" & I & " = R.IDSenderGBRegister" & I & ") OR (R.DocName = 'CDMovement' AND (REL.IDGBRegister" & I & " = R.IDReceiverGBRegister" & I & " OR REL.IDGBRegister" & I & " = R.IDSenderGBRegister" & I & "))) AND REL.IDGBRegister" & I & "Cat IN (" & IDList(.Field("GBRegister" & I & "CatIDs")) & ")))"

                        ElseIf Trim(CType(.Field("GBRegister" & I & "Ctgr"), String)) <> "" Then

                            strFilter = strFilter & " AND (EXISTS (SELECT * FROM GBRegister" & I & "CatRel REL, GBRegister" & I & "Cat CAT WHERE ((R.DocName IN ('CDReceipts', 'CDRebuilding') AND REL.IDGBRegister" & I & " = R.IDReceiverGBRegister" & I & ") OR (R.DocName in('CDConsumption','CDAmortizing') AND REL.IDGBRegister" & I & " = R.IDSenderGBRegister" & I & ") OR (R.DocName = 'CDMovement' AND (REL.IDGBRegister" & I & " = R.IDReceiverGBRegister" & I & " OR REL.IDGBRegister" & I & " = R.IDSenderGBRegister" & I & "))) AND REL.IDGBRegister" & I & "Cat = CAT.ID AND CAT.Category = '" & Replace(Trim(CType(.Field("GBRegister" & I & "Ctgr"), String)), "'", "''") & "'))"

                        End If
                    Next

                    ' Last cancellation check before the INSERT.
                    If Not SAFCallBack Is Nothing Then
                        If Not SAFCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStatus, "", Nothing) Then GoTo Cancelled
                    End If

                    ' Adds one CPMovementRow per matching CADocRow, carrying this movement's ID,
                    ' the row ID, and the row's asset and document IDs. ExecuteSQL is told to
                    ' ignore duplicate-key errors. The movement ID is placed in the SQL as a value
                    ' of the loaded record.
                    mSAFConnect.ExecuteSQL("INSERT INTO CPMovementRow (IDCPMovement, IDCADocRow, IDCRCapitalAssets, IDCADocument) SELECT " & .Field("ID") & ", R.ID, R.IDCRCapitalAssets, R.IDCADocument FROM CADocRow R WHERE" & strFilter, SQLExecuteEnum.SQLExecuteDuplicateKeyIgnore)
NoCADocRows:
                    ' Reached both after the INSERT and from the no-document-type jump. A refusal
                    ' here leaves any inserted rows in place, but the caller sees a cancellation
                    ' instead of a ReturnID.
                    If Not SAFCallBack Is Nothing Then
                        If Not SAFCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStatus, "", Nothing) Then GoTo Cancelled
                    End If
                    ' Hands the processed ID back through the parameters. The function result
                    ' alone does not carry it.
                    ParamsValue(pParams, "ReturnID") = .Field("ID")
                End With
                ' Set before falling through into ErrorHandler, so the success path skips the
                ' error message but still sends the end-of-task notification.
                Completed = True
                MakeReport = True
            Case Else
        End Select

ErrorHandler:
        ' Cleanup must not raise again, so errors are ignored from this point to the end of the
        ' function.
        On Error Resume Next
        ' Releases the record object on every path that passes through here.
        selISAFObject = Nothing
        If Not SAFCallBack Is Nothing Then
            If Not Completed Then
                ' Shown for runtime errors, a missing ID parameter and an ID with no record. The
                ' text comes from Translate for the Mes_ReportError key.
                Call SAFCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.SAFExclamation, "", "", 0)

            End If
            ' Closes the task on every path through this block, whether the report succeeded or
            ' not.
            Call SAFCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEndOfTask, "", Nothing)
        End If
        ' Keeps both the success path and the error path from falling into the Cancelled block.
        Exit Function
Cancelled:
        ' Reached only by GoTo after the callback refused a status notification. It records the
        ' cancellation and returns False. The error message and the end-of-task notification in
        ' ErrorHandler are not sent on this path.
        ParamsValue(pParams, "Cancelled") = True

    End Function

    ''' <summary>
    ''' Normalises a comma-separated ID list from a record field into plain integers before it is
    ''' written into SQL. Each piece is trimmed, parsed as a Long in the invariant culture and
    ''' written back, so " 12, +7 ,3" becomes "12,7,3". An empty piece, as in "1,,2" or a list
    ''' ending in a comma, or any non-integer text makes Long.Parse throw, and MakeReport's handler
    ''' turns that into a failed report.
    ''' </summary>
    Private Function IDList(ByVal value As Object) As String

        Dim parts() As String = Split(Trim(CType(value, String)), ",")
        For n As Integer = 0 To UBound(parts)
            parts(n) = Long.Parse(Trim(parts(n)), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Next
        ' Join puts the commas back with no spaces between the numbers.
        Return Join(parts, ",")

    End Function

    ''' <summary>
    ''' Reopens the saved record by the ID parameter and passes it to FillCodes. When FillCodes
    ''' returns True, the record's ID is written back as ReturnID. The function value is always
    ''' Nothing, so callers read the outcome from the parameters.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Dim RS As ISAFObject
        AfterUpdate = Nothing
        ' Opens this object's own type, CPMovement, filtered with "ID=" followed by the parameter
        ' value as given.
        RS = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & ParamsValue(pParams, "ID", "1"), "", SAFRecordSetType.saRecOpenDynamicReadOnly)
        If FillCodes(RS) Then
            ParamsValue(pParams, "ReturnID") = RS.Field("ID")
        End If
        RS = Nothing
    End Function

    ''' <summary>
    ''' Calls SwitchCurFields for this movement's rows and ignores every error. Always returns
    ''' Nothing.
    ''' </summary>
    Function SwitchBaseRefFields(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        On Error Resume Next
        Dim IDMovement As Integer
        ' The ID is stored in an Integer. If the conversion fails, On Error Resume Next leaves it
        ' at 0 and the row filter becomes IDCPMovement=0.
        IDMovement = ParamsValue(pParams, "ID", "1")
        SwitchCurFields(mSAFConnect, "CPMovementRow", pParams, "IDCPMovement=" & IDMovement)
    End Function

    ''' <summary>
    ''' Dispatches named commands. If the caller passes no parameter set, one is created and given
    ''' the ID from pID when pID is not zero. Because params is ByRef, the caller can see the set
    ''' created here.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then

            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' The ID is stored under the same key that MakeReport and AfterUpdate read. With
                ' pID 0 the new set has no ID, and MakeReport then ends through its error path.
                ParamsValue(params, "ID", "1") = pID

            End If
        End If

        ' Option Compare Text makes these name matches case-insensitive, so "makereport" also
        ' selects MakeReport.
        Select Case name

            Case "AfterUpdate"
                Return AfterUpdate(params)

            Case "MakeReport"
                Return MakeReport(params)

            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)

            Case Else
                ' Any other command goes to the wrapped object. pID is not forwarded: the wrapped
                ' object receives 0, plus whatever params carries, which includes pID only if the
                ' set was created above.
                Return mData.Execute(name, params, 0)

        End Select

    End Function

    ''' <summary>
    ''' Defines the record layout. Existing fields are cleared, then each field is created with
    ''' newField, configured and added, and finally the base query is set. MakeReport later reads
    ''' many of these columns by name from a loaded record, including the ID, the criteria triples,
    ''' the dates and the document-type flags.
    ''' </summary>
    Private Sub InitFields()

        With mData.Fields
            ' Clearing first means any call rebuilds the list instead of adding duplicates.
            ' SAFConnect calls this only when the wrapped object is first created.
            .Clear()
            Dim fld As ISAFField = .newField
            With fld
                ' Primary key, not null and uniquely indexed. MakeReport and AfterUpdate look
                ' records up by it, and CPMovementRow rows refer to it through IDCPMOVEMENT.
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .IndexType = IndexTypeEnum.UnivocalIndex

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True

            End With
            .Add(fld)

            ' Criteria columns come in triples per dimension: an ID list (memo), a category name
            ' (text), and a category-ID list (memo). MakeReport applies the ID list if it is
            ' non-empty, otherwise the category IDs, otherwise the category name.
            fld = .newField
            With fld
                .Name = "WORKERIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                ' Every category-name field is 127-character text carrying SafBaseRef as well as
                ' SafProtected. The other CTGR fields below are set up the same way.
                .Name = "WORKERCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "WORKERCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "WORKERCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "STORECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SHOWNULLAMORT"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PROJECTCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PARTNERIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PARTNERCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PARTNERCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PARTNERCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRPROJECTIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRPROJECTCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRPROJECTCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRDEPARTMENTCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRDEPARTMENTCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRCOMPANYIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRCOMPANYCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRCOMPANYCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRARTICLECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRARTICLECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            ' The GB and GA register triples are declared from 5 down to 1. MakeReport reads them
            ' by built names, so the declaration order does not affect the filter.
            fld = .newField
            With fld
                .Name = "GBREGISTER5IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER5CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER5CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER4IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER4CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER4CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER3IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER3CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER3CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER2IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER2CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER2CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER1IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER1CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER1CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER5IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER5CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER5CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER4IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER4CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER4CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER3IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER3CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER3CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER2IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER2CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER2CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER1IDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER1CTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER1CATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "EREMPLOYEEIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "EREMPLOYEECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "EMPLOYEECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DRSTOREIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DRSTORECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SafBaseRef) = True
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DRSTORECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            ' Both dates are optional. MakeReport bounds the document date only when both hold
            ' values after 1 January 1900.
            fld = .newField
            With fld
                .Name = "DOCENDDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DOCBEGDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DEPARTMENTCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CRCASSETSIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CRCASSETSCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CRCASSETSCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "COMPANYCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            ' The five document-type flags. MakeReport adds the matching DocName for each flag
            ' that is set, and skips the insert when none is set.
            fld = .newField
            With fld
                .Name = "CDRECEIPTS"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CDREBUILDING"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CDMOVEMENT"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CDCONSUMPTION"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CDAMORTIZING"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "BREGISTER5CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "BREGISTER4CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "BREGISTER3CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "BREGISTER2CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "BREGISTER1CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "ARTICLECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AREGISTER5CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AREGISTER4CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AREGISTER3CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AREGISTER2CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AREGISTER1CODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                ' IDSAFUSER, IDSAFShortCut and IDSAFForms are required foreign keys. The last two
                ' are indexed with duplicates allowed.
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.AllowDuplicates

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.AllowDuplicates

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFText
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.SafProtected) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                ' Child collection flagged SafFetch and SafAutoCreate. Its objects are the
                ' CPMOVEMENTROW records whose IDCPMOVEMENT equals this record's ID. This is the
                ' same relation that MakeReport fills and that the SAFDependencies attribute
                ' reports.
                .Name = "CPMOVEMENTROW"
                .FType = SAFDataType.SAFObject
                .LinkObject = "CPMOVEMENTROW"
                .LinkAttributes = LinkAttributeEnum.SafFetch + LinkAttributeEnum.SafAutoCreate
                .LinkQuery = "IDCPMOVEMENT=<?>"
                With .LinkProperty
                    .Name = "IDCPMOVEMENT"
                    .Value = "ID"

                End With

            End With
            .Add(fld)

            fld = .newField
            With fld
                ' Link to the SAFUSER record whose ID equals this record's IDSAFUSER, flagged
                ' SafIsInternal.
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SafIsInternal
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"

                End With

            End With
            .Add(fld)

        End With

        ' Set after the fields, selecting every CPMOVEMENT record. Filter, Order and Requery all
        ' act on the wrapped object that holds this query.
        mData.Query = "SELECT * FROM CPMOVEMENT"

    End Sub

    '*****************************************************************************************
    '************************** Interfaccia pubblica dell'oggetto *******************************
    '*****************************************************************************************

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The type name reported through ISAFObject. AfterUpdate also uses it as the object to
            ' open.
            Return "CPMovement"

        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init

        ' Init, AddNew, CancelUpdate, Delete and the navigation members below pass straight to the
        ' wrapped object and return its result unchanged.
        Return mData.Init

    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew

        Return mData.AddNew

    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update

        ' CheckIDFields runs on the wrapped object before every save through this interface, and
        ' only then does the wrapped object update.
        CheckIDFields(mData)
        Return mData.Update

    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate

        Return mData.CancelUpdate

    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete

        Return mData.Delete

    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move

        Return mData.Move(off, start)

    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec

        Return mData.FirstRec

    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec

        Return mData.LastRec

    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec

        Return mData.PrevRec

    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec

        Return mData.NextRec

    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery

        Return mData.Requery(memberQuery, deep, localQuery)

    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindNext) As Boolean Implements ISAFObject.Find

        Return mData.Find(vFind, direction)

    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

        Return mData.ChangeStructure(newFields)

    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Arguments go through unchanged, including the defaults rows = -1 and includeBookmarks =
    ''' True. The wrapped object decides what they mean.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows

        Return mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return CType(mData.Field(pIndex), System.Object)
        End Get
        Set(ByVal Value As Object)

            Dim pos As Integer
            Dim obj As ISAFObject

            ' Non-string objects are assigned directly, and everything else goes through
            ' let_Field. This mirrors COM's separate put and put-by-reference calls. Strings are
            ' reference types in .NET but are values to COM, which is why they take the let_Field
            ' path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then

                mData.Field(pIndex) = Value

            Else

                ' A dotted name writes into a field of a linked sub-object, splitting at the first
                ' dot only: "CPMOVEMENTROW.X.Y" sets field "X.Y" on the object held in
                ' CPMOVEMENTROW. SAFObjectSplitFields is switched on first and is not switched off
                ' here. The getter passes dotted names to mData unchanged.
                If InStr(1, pIndex, ".", vbBinaryCompare) > 0 Then

                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                    pos = InStr(1, pIndex, ".", vbBinaryCompare)
                    ' The part before the dot must name a field that holds an ISAFObject.
                    ' Otherwise the CType or the following call raises an error, and nothing here
                    ' catches it.
                    obj = CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                    obj.Field(Mid(pIndex, pos + 1)) = Value

                Else

                    mData.let_Field(pIndex, Value)

                End If

            End If

        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order

        Get
            Return mData.Order

        End Get
        Set(ByVal Value As String)

            ' Order, Filter and Query are stored only on the wrapped object. This class keeps no
            ' copy, so a read returns whatever the wrapped object holds.
            mData.Order = Value

        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter

        Get
            Return mData.Filter

        End Get
        Set(ByVal Value As String)

            mData.Filter = Value

        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query

        Get
            Return mData.Query

        End Get
        Set(ByVal Value As String)

            mData.Query = Value

        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF

        Get
            Return mData.BOF

        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF

        Get
            ' Comes from the wrapped object. The SafObjectEOF attribute answered below is a
            ' separate, fixed value.
            Return mData.EOF

        End Get
    End Property

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid

        Get
            ' mData's error text is copied into mErrorDescription only on failure. A later
            ' successful check keeps the old text, which the SAFErrorDescription attribute goes on
            ' returning.
            Dim fIsValid As Boolean = mData.IsValid
            If Not fIsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If

            If mData.EOF Then Return True

            Return fIsValid

        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark

        Get
            Return mData.Bookmark

        End Get
        Set(ByVal Value As Object)

            mData.Bookmark = Value

        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes

        Get
            ' Five attributes are answered here, and every other index is passed to the wrapped
            ' object.
            Select Case index

                Case ISAFObjectAttributeEnum.SafObjectClusteredDef

                    Dim params As SAFParamsTypeLib.ISAFParams

                    ' A new parameter set is built on each read, naming ID as both the clustered
                    ' and the primary key column.
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"

                    Return params

                Case ISAFObjectAttributeEnum.SAFDependencies

                    ' One dependency row with three columns: the child table CPMovementRow, its
                    ' linking column IDCPMOVEMENT, and False. It describes the same link as the
                    ' CPMOVEMENTROW field.
                    Dim array_lnk(0, 2) As Object

                    array_lnk(0, 0) = "CPMovementRow"
                    array_lnk(0, 1) = "IDCPMOVEMENT"
                    array_lnk(0, 2) = False

                    Return array_lnk

                Case ISAFObjectAttributeEnum.SAFErrorDescription

                    ' Serves the text kept by IsValid rather than asking the wrapped object, so it
                    ' reflects the last failed IsValid check.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.SafObjectEOF

                    ' SafObjectEOF and SafObjectIsDeleted are fixed at False for this object,
                    ' whatever the EOF property reports.
                    Return False

                Case ISAFObjectAttributeEnum.SafObjectIsDeleted

                    Return False

                Case ISAFObjectAttributeEnum.SafObjectLastControllerDefined

                    Return 3060

                Case Else

                    Return mData.Attributes(index)

            End Select

        End Get
        Set(ByVal Value As Object)

            ' Uses the same reference-versus-value split as the Field setter: non-string objects
            ' are assigned directly, and other values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then

                mData.Attributes(index) = Value

            Else

                mData.let_Attributes(index, Value)

            End If

        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag

        Get
            Return mData.Tag

        End Get
        Set(ByVal Value As Object)

            mData.Tag = Value

        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect

        Get
            Return mSAFConnect

        End Get
        Set(ByVal Value As ISAFConnect)

            ' Each assignment replaces the stored connection, but only the first one creates the
            ' wrapped object. After that, the wrapped object keeps the connection it received at
            ' creation.
            mSAFConnect = Value
            ' The wrapped object must exist before InitFields runs, because InitFields writes
            ' straight into its Fields collection and Query.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                '--- Inizializzazione dell'oggetto standard -----------------------
                InitFields()

            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent

        Get
            Return mParent

        End Get
        Set(ByVal Value As ISAFObject)

            ' Only the Parent getter reads this value. Setting it does not change the wrapped
            ' object's parent, which remains this instance.
            mParent = Value

        End Set
    End Property

End Class
