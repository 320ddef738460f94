Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
''' <summary>
''' Exposed to COM only through ISAFObject (ClassInterfaceType.None), so COM callers reach public
''' methods such as AfterUpdate and CreateSDInvoice through Execute. Most members forward to the
''' inner object mData obtained from the connection. Option Compare Text makes string comparisons
''' and InStr in this file ignore case.
''' </summary>
<ClassInterfaceAttribute(ClassInterfaceType.None), _
    ComDefaultInterface(GetType(ISAFObject)), _
    ProgId("CDConsumption_NET.CDConsumption"), _
    ComVisible(True)> _
    Public Class CDConsumption
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect property. It supplies the Parent factory (NewObject,
    ''' InitObject, NewISAFParams, Translate) and the direct calls ExecuteSQL, UserID and
    ''' GetUserOption used by the save, delete and after-save steps. It is replaced on every
    ''' assignment, so those steps use the latest connection, while mData keeps the one it received
    ''' when it was created.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the field list, the queries and the current record, and that nearly
    ''' every member forwards to. It stays Nothing until the SAFConnect setter first runs. Calling
    ''' any forwarding member before that raises a null reference error instead of returning a
    ''' value.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only the Parent property stores and returns this value. It is never handed to mData, whose
    ''' own Parent is this wrapper, and no other member of the class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by a failed IsValid and read through SAFErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs after mData.AddNew. DocName must stay equal to the SAFSelectQuery filter set in InitFields.
    ''' </summary>
    Private Sub OnAddNew()
        ' Both values are written right after mData.AddNew, before a caller can fill any field, so
        ' each new record starts with them. A caller can still overwrite either one later through
        ' the Field setter. "CDConsumption" is 13 characters, inside the 20 declared for DOCNAME,
        ' and "CADocument" is 10 of the 30 declared for REFTYPE.
        mData.let_Field("DocName", "CDConsumption")
        mData.Field("REFTYPE") = "CADocument"
    End Sub

    ''' <summary>
    ''' Runs before the base delete and refuses by raising an error with Source "SAFServer" rather
    ''' than by returning a flag.
    ''' </summary>
    Private Sub OnDelete()
        ' Holds the snapshot returned by the movement check, and only its EOF is read. The
        ' document ID goes into the SQL through CInt and then CStr, so the text always carries a
        ' plain integer. An empty or non-numeric ID raises a conversion error before the query is
        ' sent.
        Dim lrs As ISAFObject

        ' Certified documents are never deleted. ISCERTIFIED is a calculated field declared in
        ' InitFields. It is checked before the movement query, so a certified document reports
        ' this error even when later movements also exist.
        If mData.Field("ISCertified") Then
            ' Err.Clear runs first so that no number, source or help data left from an earlier
            ' error is mixed into the error raised here.
            Err.Clear()
            Err.Source = "SAFServer"
            ' Description is set before Raise because Raise gets only a number, and it then takes
            ' the Source and Description already set on Err. The text comes from the translation
            ' key, looked up with the user language and the default language as arguments.
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            ' vbObjectError is -2147221504, so the raised number is -2147220892. Raise leaves the
            ' sub at once, so the movement query never runs and the caller's Delete stops before
            ' mData.Delete.
            Err.Raise(vbObjectError + 612)
        End If

        ' Deletion is refused when any row of this document is not the latest movement of its
        ' asset. That is the case when another CADocRow for the same IDCRCapitalAssets has a later
        ' DocDate, or the same DocDate and a higher ID. Equal dates are ordered by ID. Example:
        ' rows 10 and 11 of one asset, both dated the same day; the document holding row 10 cannot
        ' be deleted while row 11 exists. Any CDAmortizing document dated on or after a row's
        ' DocDate also blocks, whatever asset it covers. TOP 1 is enough because only whether such
        ' a row exists matters.
        lrs = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID FROM CADocRow A WHERE A.IDCADocument=" & CStr(CInt(mData.Field("ID"))) _
            & " AND (EXISTS(SELECT * FROM CADocRow X WHERE A.IDCRCapitalAssets=X.IDCRCapitalAssets AND (X.DocDate>A.DocDate OR (X.ID>A.ID AND X.DocDate=A.DocDate))) OR EXISTS(SELECT * FROM CDAmortizing X WHERE X.DocDate>=A.DocDate))", , , , SAFRecordSetType.la_Snapshot)
        ' Err.Raise leaves the sub, so ISAFObject_Delete never reaches mData.Delete. This code
        ' uses vbObjectError + 525 and the certified case uses + 612, so callers can tell the two
        ' refusals apart.
        If Not lrs.EOF Then
            ' Released here because Raise leaves the sub, and the release at the end of the sub is
            ' never reached on this path.
            lrs = Nothing
            ' Cleared again for the same reason as in the certified case, so the raised error
            ' carries only the Source and Description set on the next lines.
            Err.Clear()
            Err.Source = "SAFServer"
            ' The message joins two translations with one space: the linked-document text and the
            ' translated name of CADocRow. The user thus sees which kind of row blocks the delete.
            Err.Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & mSAFConnect.Parent.Translate("CADocRow", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            ' vbObjectError + 525 is -2147220979. As in the certified case only the number is
            ' passed, so Source "SAFServer" and the joined text set above travel with the error.
            Err.Raise(vbObjectError + 525)
        End If
        ' Reached only when the query returned no row. This is the one path on which OnDelete
        ' returns normally and Delete goes on to mData.Delete.
        lrs = Nothing
    End Sub

    ''' <summary>
    ''' Saves through the shared GDocument "DocUpdate" step first and only then writes this record.
    ''' If DocUpdate returns False, pending changes are cancelled, la_WasErrorOnUpdate is set to
    ''' False and False is returned without calling mData.Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' Records whether mData is still a new record. It decides only the PartnerName step and is
        ' not passed to DocUpdate, which receives the data object itself.
        Dim lIsCreated As Boolean
        Dim lDocObj As ISAFObject
        Dim lParams As SAFParamsTypeLib.ISAFParams

        ' Only a record being created is touched here; an edited record keeps whatever PartnerName
        ' it holds, including an empty one.
        lIsCreated = mData.Attributes(ISAFObjectAttributeEnum.SAFIsNew)
        If lIsCreated Then
            ' An empty partner name becomes a single space. PARTNERNAME is declared la_NotNull in
            ' InitFields.
            If CStr(mData.Field("PartnerName")) = "" Then
                ' Only an exactly empty value is replaced. A value that is already blank, such as
                ' three spaces, is kept as it is, because the text comparison does not trim.
                mData.let_Field("PartnerName", " ")
            End If
        End If
        ' A new GDocument object is created on every save and released after a successful
        ' DocUpdate. It is never kept in a field, so none of its state carries from one save to
        ' the next.
        lDocObj = mSAFConnect.Parent.NewObject("GDocument")
        ' The set starts empty and gets only the DocObj key below. DocUpdate therefore sees no ID
        ' or IsCreated entry from this method.
        lParams = mSAFConnect.Parent.newISAFParams
        ' DocObj is the data object itself, so DocUpdate works on the unsaved values directly.
        SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "DocObj") = mData
        ' The result goes through CBool, so True or a non-zero number lets the save go on. False,
        ' zero or Nothing counts as a refusal and takes the cancel path.
        If Not CBool(lDocObj.Execute("DocUpdate", lParams)) Then
            ' Cancel first, then set la_WasErrorOnUpdate. The record returns to its state before
            ' the edit, and the flag reads False after a refused save.
            Call ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.la_WasErrorOnUpdate, False)
            ' Returning here also skips the DocGUID step, so a refused new record gets no GUID
            ' from this method.
            Return False
        End If
        ' Both helpers are released only on the success path. On the refusal path the method
        ' returns first and the locals go out of scope.
        lParams = Nothing
        lDocObj = Nothing

        ' Filled only when empty and only after DocUpdate succeeded, so a GUID already present, or
        ' set by DocUpdate, is kept. DOCGUID is declared read-only.
        If CStr(mData.Field("DocGUID")) = "" Then
            ' Guid.NewGuid().ToString() gives the 36-character form, groups of 8, 4, 4, 4 and 12
            ' hexadecimal digits joined by hyphens. Each save that finds DOCGUID empty therefore
            ' stores a different value.
            mData.let_Field("DocGUID", System.Guid.NewGuid().ToString())
        End If

        ' The result of mData.Update is the result of the whole save.
        Return mData.Update()
    End Function

    ''' <summary>
    ''' Post-save step, reached through Execute("AfterUpdate"). It reads "ID" (index 1) and
    ''' "IsCreated" from the params; "DocObj" and "CallBack" are optional. For a document that
    ''' already existed it keeps a single GDocRel link to the invoice in IDSDINVOICE. It then runs
    ''' the shared GDocument AfterUpdate, and with a CallBack it may offer to recreate the invoice.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object

        ' ID of the saved document, taken from index 1 of the "ID" key. It feeds the reopen
        ' filter, every GDocRel statement and the invoice lookup, so a wrong ID would change the
        ' links of another document.
        Dim lID As Integer
        Dim lDocObj As ISAFObject
        ' Starts as Nothing, so the later IsNot Nothing test skips the recreate step when the
        ' caller passed no CallBack key.
        Dim lCallBack As ISAFCallback = Nothing
        ' Filled from the IDSDINVOICE field of mData. The value is converted to Integer on
        ' assignment, so the comparisons below work on whole numbers.
        Dim lIDSDInvoice As Integer
        ' Reused for two queries, the link lookup and the linked-invoice lookup, and released
        ' after each one.
        Dim lrs As ISAFObject

        ' Reading a missing "DocObj" key may raise. Errors are ignored for this one read only, and
        ' lDocObj is left Nothing in that case.
        On Error Resume Next
        ' When present, the caller's data object is used only for the Nothing test below. The link
        ' upkeep reads mData, not this object.
        lDocObj = SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "DocObj")
        ' Normal error handling comes back at once, so failures in the SQL, GDocument and MsgBox
        ' calls below reach the caller instead of being skipped.
        On Error GoTo 0

        ' This key is tested with Exists rather than read under Resume Next. A missing key leaves
        ' lCallBack as Nothing without touching the error state.
        If pParams.Exists("CallBack") Then
            lCallBack = SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If
        ' Execute fills this same slot from its pID argument. Example: Execute("AfterUpdate",
        ' Nothing, 42) builds a new set with 42 at index 1 of ID, so lID is 42 and the filters
        ' below read IDPrevDoc=42.
        lID = SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", 1)
        ' When no DocObj was passed, the record is reopened for update by ID and stored in the
        ' params. The GDocument AfterUpdate below therefore always finds a DocObj, while lDocObj
        ' itself stays Nothing here.
        If lDocObj Is Nothing Then
            ' The filter is "ID=" plus the number, for example "ID=42", and the record is opened
            ' with la_OpenForUpdate under the SAFType object name. pParams is ByRef, so the
            ' caller's set keeps the added DocObj after the call.
            SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & CStr(lID), , SAFRecordSetType.la_OpenForUpdate)
        End If
        ' Link upkeep runs only for documents that existed before this save; a newly created
        ' document skips it.
        If Not CBool(SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "IsCreated")) Then

            ' Read from this object's own current record, not from the DocObj in the params.
            lIDSDInvoice = mData.Field("IDSDInvoice")
            ' Zero means no invoice, so every link from this document to an SDInvoice is dropped.
            If lIDSDInvoice = 0 Then
                ' PrevDocName is matched against SAFType and NextDocName against SDInvoice. The N
                ' prefix makes both literals Unicode, and la_ExecuteNoRecs is passed because no
                ' rows are expected back.
                mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName=N'" & SAFType & "' AND NextDocName=N'SDInvoice' AND IDPrevDoc=" & CStr(lID), SQLExecuteEnum.la_ExecuteNoRecs)
            Else
                ' The first link row found is compared with the field. When it already points at
                ' the same invoice, nothing is written.
                lrs = mSAFConnect.Parent.InitObject("SELECT IDNextDoc FROM GDocRel WHERE NextDocName=N'SDInvoice' AND IDPrevDoc=" & CStr(lID), , , , SAFRecordSetType.la_Snapshot)
                ' The stored value is converted with CInt here and in the next test. A link row
                ' holding the same number as the field leaves GDocRel untouched, and no statement
                ' runs.
                If CInt(lrs.Field("IDNextDoc")) <> lIDSDInvoice Then
                    ' The old link is removed before the new one is inserted, so the document
                    ' keeps one SDInvoice link. Example: the link points to invoice 15 and
                    ' IDSDINVOICE is now 22. The row for 15 is deleted and a row for 22 is
                    ' inserted. A zero there means no link existed, and only the insert runs.
                    If CInt(lrs.Field("IDNextDoc")) <> 0 Then
                        ' This delete filters only on NextDocName and IDPrevDoc, so it removes
                        ' every SDInvoice link whose IDPrevDoc equals this ID.
                        mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE NextDocName=N'SDInvoice' AND IDPrevDoc=" & CStr(lID), SQLExecuteEnum.la_ExecuteNoRecs)
                    End If
                    ' With ID 42 and invoice 22 the statement reads VALUES (0, 'CDConsumption',
                    ' 'SDInvoice', 42, 22). SessionID is always 0 here. la_ExecuteMacros is passed
                    ' instead of the la_ExecuteNoRecs used for the deletes.
                    mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, '" & SAFType & "', 'SDInvoice', " & CStr(lID) & ", " & CStr(lIDSDInvoice) & ")",
                SQLExecuteEnum.la_ExecuteMacros)
                End If
                ' Released inside this branch only, since the zero branch never opens a recordset.
                lrs = Nothing
            End If
        End If

        ' Runs after the link rows are written, so the shared step sees the current GDocRel state.
        ' It gets the same params, including a DocObj filled in above.
        lDocObj = mSAFConnect.Parent.NewObject("GDocument")
        ' Its result is discarded. AfterUpdate never assigns a return value, so it returns Nothing
        ' to Execute and to any other caller.
        lDocObj.Execute("AfterUpdate", pParams)

        ' Recreation is offered only to callers that passed a CallBack. Without one, the method
        ' ends after the shared step.
        If lCallBack IsNot Nothing Then
            ' Looks at the first SDInvoice linked after this ID. When none is linked, EOF is true
            ' and nothing more happens.
            lrs = mSAFConnect.Parent.InitObject("SELECT TOP 1 D.ID, D.IDGRCompany, D.IDPartner, D.IsCertified FROM GDocument D INNER JOIN GDocRel REL ON D.ID=REL.IDNextDoc WHERE REL.NextDocName=N'SDInvoice' AND REL.IDPrevDoc=" & CStr(lID), , , , SAFRecordSetType.la_ForwardOnly)
            ' Runs after the link upkeep, so for an edited document it sees the link just written.
            ' TOP 1 limits the read to one row, which is why a forward-only recordset is used.
            If Not lrs.EOF Then
                ' A certified linked document is never recreated; the user only gets a warning.
                If lrs.Field("ISCertified") Then
                    ' The box offers only OK and its answer is not read, so no invoice is created
                    ' on this path.
                    lCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_IsCertified", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.la_OKOnly + SAFMsgBoxStyle.la_Exclamation)
                ElseIf CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "CDConsumption", "AskDocRel")) = "" Then
                    ' The default button is No, so pressing Enter leaves the invoice as it is.
                    If lCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_RecreateInvoice", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.la_YesNo + SAFMsgBoxStyle.la_Question + SAFMsgBoxStyle.la_DefaultButton2) = SAFMsgBoxResult.la_Yes Then
                        ' NoUI is set in the same params before creation, so CreateDocument runs
                        ' without UI. The key stays set in the caller's params afterwards.
                        SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "NoUI") = True
                        ' CreateSDInvoice adds SourceDoc and TargetDoc to the same set, so
                        ' afterwards the caller's params also carry those keys next to NoUI. Its
                        ' return value is ignored.
                        CreateSDInvoice(pParams)
                    End If
                ElseIf CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "CDConsumption", "AskDocRel")) = "AlwaysYes" Then
                    ' With AlwaysYes the question is skipped and the invoice is recreated at once.
                    ' Option Compare Text covers the = test, so "alwaysyes" matches too. The
                    ' option is read again for this test, and any other non-empty value matches
                    ' neither test, so nothing is recreated.
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "NoUI") = True
                    CreateSDInvoice(pParams)
                End If
            End If
            ' Released whether or not a linked invoice was found.
            lrs = Nothing
        End If
        ' At this point lDocObj holds the GDocument made for the shared step, never a DocObj
        ' passed by the caller.
        lDocObj = Nothing

    End Function

    Public Function CreateCDConsumption(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
    End Function

    ''' <summary>
    ''' Writes SourceDoc and TargetDoc into the caller's params (ByRef) and hands them to the
    ''' GDocument "CreateDocument" step. Always returns Nothing; any result of CreateDocument is
    ''' discarded.
    ''' </summary>
    Public Function CreateSDInvoice(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Dim lDoc As ISAFObject

        ' A new GDocument object is made on each call and released right after CreateDocument. No
        ' state is kept between calls.
        lDoc = mSAFConnect.Parent.NewObject("GDocument")
        ' "CDConsumption" is the same text SAFType returns. TargetDoc "SDInvoice" is the
        ' NextDocName that AfterUpdate writes into GDocRel.
        SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "SourceDoc") = "CDConsumption"
        SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "TargetDoc") = "SDInvoice"
        ' The caller's whole set is passed, so keys such as ID, DocObj or NoUI placed earlier by
        ' AfterUpdate reach CreateDocument as well.
        lDoc.Execute("CreateDocument", pParams)
        lDoc = Nothing
    End Function
    ''' <summary>
    ''' Entry point for named operations. Only "AfterUpdate" and "CreateSDInvoice" are handled here;
    ''' every other name goes to the inner data object. The name match ignores case because of
    ''' Option Compare Text.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' With no params a new set is created, and ID is filled only for a non-zero pID. params is
        ' ByRef, so the caller receives the created set.
        If params Is Nothing Then
            ' NewISAFParams and the newISAFParams used in Update are the same member, since Visual
            ' Basic names ignore case.
            params = mSAFConnect.Parent.NewISAFParams
            ' Zero counts as no ID. The new set then has no ID entry, and AfterUpdate would read
            ' index 1 of a key that was never written.
            If pID <> 0 Then
                ' Index 1 of the "ID" key is exactly the slot AfterUpdate reads into lID.
                SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                ' params goes on ByRef, so the keys AfterUpdate adds (DocObj, NoUI, SourceDoc,
                ' TargetDoc) reach the original caller's set too.
                Return AfterUpdate(params)
            Case "CreateSDInvoice"
                ' CreateSDInvoice returns Nothing, so Execute("CreateSDInvoice") also returns
                ' Nothing. Callers learn nothing about the outcome from the result.
                Return CreateSDInvoice(params)
            Case Else
                ' Only params is forwarded. A pID given together with the caller's own set is
                ' dropped. With a new set, pID travels inside params as the ID entry.
                Return mData.Execute(name, params)
        End Select
    End Function


    ''' <summary>
    ''' Clears and rebuilds the whole field list, so it runs once per mData, before any record is
    ''' read. Scalar fields come first and link fields after. The GDOCUMENT, CADOCROW and
    ''' GDPROMPTDATE links join through IDREF; the child links from SOURCEDOCVDVROW on join through
    ''' ID.
    ''' </summary>
    Private Sub InitFields()
        ' One variable is reused for every field. Each block first assigns it a new NewField
        ' result, fills it inside With and then adds it, so every Add receives the object just
        ' filled.
        Dim lField As ISAFField
        Dim lFields As ISAFFields

        ' lFields refers to mData.Fields itself, so Clear and Add change the inner object's
        ' structure directly. The Fields property later returns this same collection.
        lFields = mData.Fields
        ' Clearing first means a repeated call starts from an empty list instead of appending a
        ' second copy of every field. The SAFConnect setter calls this only when it creates mData.
        lFields.Clear()

        ' ID is hidden and not null. Many child links below use it as their Value, and OnDelete,
        ' AfterUpdate and the GDocRel statements use the ID taken from it.
        lField = lFields.NewField
        With lField
            .Name = "ID"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        ' Scalar fields declare their text length with Size. PARTNERNAME, PARTNERADDR,
        ' COMPANYNAME, COMPANYADDR, SOURCEDOCNO and EXTERNALID each take 127 characters.
        lField = lFields.NewField
        With lField
            ' Declared la_NotNull. Update replaces an empty value with a space when the record is
            ' created.
            .Name = "PARTNERNAME"
            .FType = SAFDataType.la_text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.la_NotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
        End With
        lFields.Add(lField)

        ' PARTNERADDR matches PARTNERNAME in type, size and flags. Update gives it no space
        ' substitute, so an empty value goes to the save as it is.
        lField = lFields.NewField
        With lField
            .Name = "PARTNERADDR"
            .FType = SAFDataType.la_text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.la_NotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The widest text field, 512 characters, and unlike the name and address fields it
            ' carries no not-null flag.
            .Name = "FILESOURCE"
            .FType = SAF.SAFTypeLibNET.SAFDataType.la_text
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Among the scalar fields declared before SYS_FLAGS, only ID is hidden; these six
            ' partner, file, delivery and company fields have no la_Hidden. Every scalar field
            ' from IDPARTNERBACC onward, and every one from SYS_FLAGS through APPROXDIFFERENCEREF,
            ' has la_Hidden.
            .Name = "DELIVERYDATE"
            .FType = SAFDataType.la_date
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Same 127-character not-null text as PARTNERNAME. Update gives it no space
            ' substitute.
            .Name = "COMPANYNAME"
            .FType = SAFDataType.la_text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.la_NotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "COMPANYADDR"
            .FType = SAFDataType.la_text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.la_NotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Declared with the SAFFlags type, not null and hidden. Nothing else in this class
            ' reads or writes it.
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' A not-null hidden date that no member of this class sets or reads.
            .Name = "TS"
            .FType = SAFDataType.la_date
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The totals use three money fields: a plain value, a BASE value and a REF value, each
            ' hidden with la_UFormat. TAXAMOUNT and APPROXDIFFERENCE follow the same three-way
            ' split.
            .Name = "TOTALAMOUNT"
            .FType = SAF.SAFTypeLibNET.SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Same hidden money pattern as the totals, again in plain, BASE and REF forms.
            .Name = "TAXAMOUNT"
            .FType = SAF.SAFTypeLibNET.SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Not-null text with a normal index. The other indexed text fields are REFERENCENO,
            ' DOCNAME and REFTYPE.
            .Name = "SOURCEDOCNO"
            .FType = SAF.SAFTypeLibNET.SAFDataType.la_text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.la_NotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The R-prefixed rates are not null, unlike EXCHANGERATEREF and EXCHANGERATE further
            ' down, which carry only la_UFormat and la_Hidden.
            .Name = "REXCHANGERATEREF"
            .FType = SAFDataType.la_float
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.la_float
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' A 20-character indexed text field, as wide as DOCNAME, and without a not-null flag.
            .Name = "REFERENCENO"
            .FType = SAFDataType.la_text
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' A hidden date stored on this record. The GDPROMPTDATE link below is a separate child
            ' set, joined through IDREF.
            .Name = "PROMPTDATE"
            .FType = SAFDataType.la_date
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Typed SAFPercent, the only field of that type in the list.
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.SAFPercent
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' A stored boolean, unlike ISCERTIFIED, which is declared calculated just below.
            .Name = "ISCHANGED"
            .FType = SAFDataType.la_boolean
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "ISCERTIFIED"
            ' Calculated, not stored. OnDelete refuses deletion while it is true.
            .Attributes(ISAFFieldAttributeEnum.la_IsCalculated) = True
            .FType = SAFDataType.la_boolean
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' ISAPPROXIMATED and GROSS_NET are stored booleans with the same hidden la_UFormat
            ' pattern as ISCHANGED.
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.la_boolean
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GROSS_NET"
            .FType = SAFDataType.la_boolean
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' A 127-character not-null hidden text field with no index.
            .Name = "EXTERNALID"
            .FType = SAFDataType.la_text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.la_NotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' EXPLANATION and DESCRIPTION are the only memo fields, with no size limit given here.
            .Name = "EXPLANATION"
            .FType = SAFDataType.la_memo
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.la_float
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.la_float
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' DOCSTATE and DEALSTATE are one-character text fields with no default value.
            .Name = "DOCSTATE"
            .FType = SAFDataType.la_text
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' An integer field with no index and no not-null flag, unlike the ID foreign keys
            ' further down.
            .Name = "DOCNO"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Indexed and 20 characters wide. The select query set at the end of this method
            ' compares this column to 'CDConsumption'.
            .Name = "DOCNAME"
            .FType = SAFDataType.la_text
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Read-only. Update assigns a new GUID when it is empty.
            .Name = "DOCGUID"
            .FType = SAFDataType.la_guid
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' An indexed date of this record. OnDelete compares the DocDate columns of CADocRow
            ' and CDAmortizing rows, not this field.
            .Name = "DOCDATE"
            .FType = SAFDataType.la_date
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.la_memo
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "DEALSTATE"
            .FType = SAFDataType.la_text
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' DEALDATE is indexed like DOCDATE, while DELIVERYDATE and PROMPTDATE are not.
            .Name = "DEALDATE"
            .FType = SAFDataType.la_date
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The only field given a DefaultValue: a one-character "N" in a two-character column.
            .Name = "BOOKSTATE"
            .FType = SAFDataType.la_text
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Third money group, again in plain, BASE and REF forms, all hidden.
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.la_money
            .Attributes(ISAFFieldAttributeEnum.la_UFormat) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Source of the GDocRel link kept by AfterUpdate, where 0 means no invoice. SafObjectClusteredDef
            ' also lists it as an index column.
            .Name = "IDSDINVOICE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' A not-null foreign key with a normal index and the source of the PDINVOICE link,
            ' matched on the invoice's IDREF like IDSDINVOICE. AfterUpdate keeps GDocRel rows only
            ' for the SDInvoice side.
            .Name = "IDPDINVOICE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' IDGRTERMPAYMENT, IDGRTERMDELIVERY and IDGRCOMPCONTPERSON are not-null unindexed
            ' foreign keys. Each feeds a link field of the same name without the ID prefix.
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' An indexed not-null foreign key. SafObjectClusteredDef also lists it as the third
            ' named index.
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Unique index: at most one record per IDREF. The GDOCUMENT, CADOCROW and GDPROMPTDATE
            ' links join through it, and SafObjectClusteredDef names it as Primary and Clustered.
            .Name = "IDREF"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimary
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Declared la_Calculated, which is a different enum member from the la_IsCalculated
            ' used by ISCERTIFIED.
            .Name = "GDOCUMENT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Calculated) = True
            ' Primary, clustered one-to-one link to the GDOCUMENT row whose ID equals IDREF.
            .LinkAttributes = LinkAttributeEnum.la_Primary + LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' These rows are the ones OnDelete checks for later movements of the same asset.
            .Name = "CADOCROW"
            .FType = SAFDataType.la_object
            ' IDCADOCUMENT is the key column listed for CADocRow in SAFDependencies, and OnDelete
            ' matches it as A.IDCADocument.
            .LinkObject = "CADOCROW"
            .LinkAttributes = LinkAttributeEnum.la_Primary + LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1N
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The invoice is matched by its IDREF, not by its ID.
            .Name = "SDINVOICE"
            .FType = SAFDataType.la_object
            ' Declared only la_LinkForUpdate, without the Primary or Clustered flags used by
            ' GDOCUMENT and CADOCROW.
            .LinkObject = "SDINVOICE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDSDINVOICE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "PDINVOICE"
            .FType = SAFDataType.la_object
            ' Mirrors SDINVOICE: the PDINVOICE row whose IDREF equals IDPDINVOICE.
            .LinkObject = "PDINVOICE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDPDINVOICE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' First of the plain lookup links, declared la_LinkForUpdate with LinkQuery "ID=<?>".
            ' LinkProperty pairs the target's ID column with the ID field on this record. Most
            ' link fields after this one follow the same shape.
            .Name = "GRTERMPAYMENT"
            .FType = SAFDataType.la_object
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GRTERMDELIVERY"
            .FType = SAFDataType.la_object
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Clustered but not Primary. It uses the same IDCADOCUMENT column as CADOCROW, which
            ' also appears for GDPromptDate in SAFDependencies.
            .Name = "GDPROMPTDATE"
            .FType = SAFDataType.la_object
            .LinkObject = "GDPROMPTDATE"
            .LinkAttributes = LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1N
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRCOMPCONTPERSON to the ID of GRCOMPCONTPERSON.
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDataType.la_object
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRARTICLE to the ID of GRARTICLE.
            .Name = "GRARTICLE"
            .FType = SAFDataType.la_object
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' From here to IDBRACCOUNT every scalar field is a hidden, not-null foreign key. Each
            ' one is read by a link field further down whose name drops the ID prefix, for example
            ' IDPARTNERBACC by PARTNERBACC.
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Feeds the GRDOCSERIES link; it is neither indexed nor read by any method of this
            ' class.
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The five GAREGISTER and five GBREGISTER keys are declared the same way except for
            ' the digit in their names.
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Feeds the DRSTORE link through ID; no method of this class reads it.
            .Name = "IDDRSTORE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGRTAX"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Feeds the GRCURRENCY link. The exchange-rate fields are separate values and are not
            ' derived from it here.
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDSAFUSER"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDOWNER"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Indexed foreign key. The invoice lookup in AfterUpdate reads D.IDPartner from
            ' GDocument, not this field.
            .Name = "IDPARTNER"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Indexed foreign key, one of three fields whose links point at GRCOMPANY, together
            ' with IDOWNER and IDPARTNER.
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Its link targets EREMPLOYEE, the same object as IDEREMPLOYEE, so two separate fields
            ' can point at employee rows.
            .Name = "IDWORKER"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "IDSAFFILE"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Indexed foreign key and the last scalar field before REFTYPE. The BRACCOUNT link at
            ' the end of the list reads it.
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.la_int
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .IndexType = IndexTypeEnum.la_indexNORMAL
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Set to "CADocument" by OnAddNew.
            .Name = "REFTYPE"
            ' A 30-character indexed text field. It is the only text field marked SAFForeignKey.
            .FType = SAFDataType.la_text
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.la_indexNORMAL
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
        End With
        lFields.Add(lField)
        ' This hidden child link uses la_link1N on VDVOUCHERROW. The VDVoucherRow entry in
        ' SAFDependencies uses the same IDSOURCEDOC column, with its flag set True.
        lField = lFields.NewField
        With lField
            ' Keyed on this record's ID rather than IDREF, like the child links that follow.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' PARTNERBACC and OWNERBACC both read GRBANKACCOUNT, through IDPARTNERBACC and
            ' IDOWNERBACC.
            .Name = "PARTNERBACC"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "OWNERBACC"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRDOCSERIES to the ID of GRDOCSERIES.
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRDOCTYPE to the ID of GRDOCTYPE.
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Clustered la_link1N child set keyed by IDGDOCUMENT. GRComment has the same column in
            ' SAFDependencies.
            .Name = "GRCOMMENT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1N
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' GDOCREL rows whose IDPREVDOC equals this record's ID. These include the SDInvoice
            ' links that AfterUpdate writes with direct SQL rather than through this field.
            .Name = "PREVDOCREL"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1N
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' GDOCREL rows that point at this record as the next document, keyed by IDNEXTDOC.
            ' GDocRel appears twice in SAFDependencies for this reason.
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1N
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Clustered la_link1N child set of GDTAX keyed by IDGDOCUMENT.
            .Name = "GDTAX"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.la_Clustered + LinkAttributeEnum.la_link1N
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' BBOOKING joined on IDDOC with la_link1 and Clustered. TJOURNALENTRY below uses
            ' BTBOOKING with la_link1N on the same column name.
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.la_link1 + LinkAttributeEnum.la_Clustered
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The GAREGISTER and GBREGISTER link fields use the plain lookup shape, each reading
            ' the ID field with the same digit.
            .Name = "GAREGISTER1"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GAREGISTER2"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GAREGISTER3"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GAREGISTER4"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GAREGISTER5"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GBREGISTER1"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GBREGISTER2"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GBREGISTER3"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GBREGISTER4"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GBREGISTER5"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDDRSTORE to the ID of DRSTORE.
            .Name = "DRSTORE"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRDEPARTMENT to the ID of GRDEPARTMENT.
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRPROJECT to the ID of GRPROJECT.
            .Name = "GRPROJECT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGRTAX to the ID of GRTAX, separate from the GDTAX child set
            ' keyed by IDGDOCUMENT.
            .Name = "GRTAX"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GRCURRENCY"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDSAFUSER to the ID of SAFUSER.
            .Name = "SAFUSER"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' OWNER, PARTNER and GRCOMPANY all link to GRCOMPANY, through IDOWNER, IDPARTNER and
            ' IDGRCOMPANY.
            .Name = "OWNER"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "PARTNER"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' WORKER and EREMPLOYEE both target EREMPLOYEE, through IDWORKER and IDEREMPLOYEE.
            .Name = "WORKER"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' The field name differs from its LinkObject BDBOOKINGO. SAFDependencies lists the
            ' same BDBookingO name with IDSOURCEDOC and a True flag.
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' BTBOOKING rows keyed by IDDOC. BTBooking has the same column in SAFDependencies.
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.la_link1N + LinkAttributeEnum.la_Clustered
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' SOURCEDOCSAFBT and SAFBTRANSACTION read the same object through IDSOURCEDOC and
            ' IDGDOCUMENT, matching its two entries in SAFDependencies.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDGDCONTRACT to the ID of GDCONTRACT.
            .Name = "GDCONTRACT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' DDSTOREDROW is Primary and Clustered on IDGDOCUMENT, while DOCDDSDROW below reads
            ' the same object through IDDOC. DDStoreDRow has both columns in SAFDependencies.
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.la_link1N + LinkAttributeEnum.la_Primary + LinkAttributeEnum.la_Clustered
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Plain lookup from IDSAFFILE to the ID of SAFFILE.
            .Name = "SAFFILE"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' SAFNOTEROW rows keyed by IDGDOCUMENT. SAFNote has a dependency entry but no link
            ' field here.
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' DOC1DRAFT and DOC2DRAFT read GDDRAFT through IDCREATEDDOC1 and IDCREATEDDOC2,
            ' matching the two GDDraft entries in SAFDependencies.
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.la_link1N
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.NewField
        With lField
            ' Last field in the list, the plain lookup from IDBRACCOUNT to the ID of BRACCOUNT.
            .Name = "BRACCOUNT"
            .FType = SAFDataType.la_object
            .Attributes(ISAFFieldAttributeEnum.la_Hidden) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.la_LinkForUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        lFields.Add(lField)

        ' The base query reads CADocument filtered by the DocName that OnAddNew writes, so a
        ' record saved under another DocName would not come back through this object.
        mData.Attributes(ISAFObjectAttributeEnum.SAFSelectQuery) = "SELECT * FROM CADocument WHERE DocName='CDConsumption'"
        ' Kept apart from the SAFSelectQuery attribute above. Setting the Query property later
        ' replaces this text on mData.
        mData.Query = "SELECT * FROM CDCONSUMPTION"
    End Sub

    ''' <summary>
    ''' Also the document name written to and matched in GDocRel by AfterUpdate, so changing it
    ''' detaches existing link rows.
    ''' </summary>
    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The same literal that OnAddNew writes to DocName and CreateSDInvoice sends as
            ' SourceDoc.
            SAFType = "CDConsumption"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Forwards only. The fields were already built by the SAFConnect setter, so Init depends
        ' on the connection being set first.
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim Res As Boolean

        ' The inner record is created first, so OnAddNew writes into the new row rather than the
        ' one that was current.
        Res = mData.AddNew()

        ' OnAddNew runs even when mData.AddNew returns False; that result is returned unchanged.
        OnAddNew()

        ' The result reflects only mData.AddNew, never the two field writes in OnAddNew.
        ISAFObject_AddNew = Res

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ' Also the rollback step Update uses when DocUpdate refuses the save.
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete

        ' OnDelete must come first. If it raises, nothing is deleted and the error reaches the
        ' caller.
        OnDelete()

        ' Reached only when OnDelete returned normally, so the Boolean result is mData's own.
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' The record position lives in mData. Move and the four navigation members below change
        ' which row OnDelete and AfterUpdate read through mData.Field.
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ' FirstRec, LastRec, PrevRec and NextRec forward unchanged; no hook runs on navigation.
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ' Counts the rows of mData's current query, filtered by the DocName condition set in
            ' InitFields.
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The three switches are passed through with the defaults declared here: member query on,
        ' deep off, local query off.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ' Direction 0 is passed as given; the search text is not changed here.
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' Replaces mData's structure directly. InitFields is not run again, so the field list
        ' built there is gone after this call.
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ' Comes from mData, not from any link field declared in InitFields.
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' Default rows -1 and includeBookmarks True are forwarded as declared here.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns the same collection that InitFields cleared and filled, so changes made
            ' through it change mData's structure.
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reads pass the name to mData whole. The dotted split below exists only in the
            ' setter.
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            Dim lPos As Integer
            Dim lObj As ISAFObject

            ' Objects other than strings go through the reference assignment; strings and plain
            ' values go through let_Field or the dotted path.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                ' IsReference is True for any non-value type, so Nothing and arrays also take this
                ' path. A boxed number or date is a value type and goes to the Else branch, as a
                ' string does.
                mData.Field(pIndex) = Value
            Else
                ' A dotted name writes into a linked object. Example: in "GRCOMPANY.NAME" the dot
                ' is at position 10, so "NAME" is set on the object held in field "GRCOMPANY".
                ' Only the first dot splits; the rest of the path goes to the linked object
                ' unchanged.
                lPos = InStr(1, pIndex, ".")
                If lPos > 0 Then
                    ' This record is flagged as changed before the write, because the value lands
                    ' in another object and none of this record's own fields is written.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                    ' The part before the dot must name a field holding an ISAFObject. An empty
                    ' link field leaves lObj as Nothing, and the next call then raises.
                    lObj = mData.Field(Left(pIndex, lPos - 1))
                    lObj.Field(Mid(pIndex, lPos + 1)) = Value
                Else
                    ' A plain name without a dot writes straight into mData's own field, with no
                    ' split flag set.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query are stored only on mData. This wrapper keeps no copy.
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            ' The filter is applied by mData on top of the DocName condition set in InitFields.
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            ' Replaces the query text that InitFields set on mData.
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ' BOF and EOF come straight from mData's current position.
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' A failed check copies mData's error text into mErrorDescription, which SAFErrorDescription
    ''' returns. The text stays until the next failed check. Once lValid is True, both remaining
    ''' branches return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim lValid As Boolean

            ' mData.IsValid is called once per read of this property, so each read runs the check
            ' again.
            lValid = mData.IsValid
            If Not lValid Then
                ' Read from mData directly. Going through this object's Attributes would return
                ' mErrorDescription itself, the old text.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            Else
                If mData.EOF Then
                    Return True
                Else
                    Return lValid
                End If
            End If

        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ' Bookmarks are mData's own, so one taken here can be set back only on this same inner
            ' object.
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Six attributes are answered here. Every other index goes to mData in the Case Else
            ' branch.
            Select Case index
                ' A new set is built on each read. The three I_CDConsumption_ entries name
                ' IDSDINVOICE, IDPDINVOICE and IDGRARTICLE, which are declared with la_indexNORMAL
                ' in InitFields.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    Dim lParams As SAFParamsTypeLib.ISAFParams

                    lParams = mSAFConnect.Parent.NewISAFParams
                    ' Each entry is keyed by an index name built from I_CDConsumption_ and the
                    ' column, with the column under sub-key Field_1.
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "I_CDConsumption_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "I_CDConsumption_IDPDINVOICE", "Field_1") = "IDPDINVOICE"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "I_CDConsumption_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ' Clustered and Primary both name IDREF. This matches the SAFPrimary index on
                    ' that field and the Primary and Clustered flags on the GDOCUMENT link.
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Clustered") = "IDREF"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Primary") = "IDREF"
                    ' A new set is returned on every read, so a caller that changes it does not
                    ' change later reads.
                    Return lParams
                Case ISAFObjectAttributeEnum.SAFDependencies
                    Dim lDependencies(,) As Object

                    ' Bounds are inclusive, so this gives 38 rows (0 to 37) of 3 columns: object
                    ' name, key column and a flag. Adding a row means raising 37. An object may
                    ' appear more than once with different key columns, as GDocRel does with
                    ' IDPREVDOC and IDNEXTDOC.
                    ReDim lDependencies(37, 2)

                    ' Column 0 names the dependent object and column 1 the column holding this
                    ' document's key. CADocRow, GDPromptDate and CPMovementRow use IDCADOCUMENT.
                    lDependencies(0, 0) = "CADocRow"
                    lDependencies(0, 1) = "IDCADOCUMENT"
                    lDependencies(0, 2) = False

                    lDependencies(1, 0) = "GDPromptDate"
                    lDependencies(1, 1) = "IDCADOCUMENT"
                    lDependencies(1, 2) = False

                    lDependencies(2, 0) = "CPMovementRow"
                    lDependencies(2, 1) = "IDCADOCUMENT"
                    lDependencies(2, 2) = False

                    lDependencies(3, 0) = "VDVoucherRow"
                    lDependencies(3, 1) = "IDSOURCEDOC"
                    ' Only three of the 38 rows carry True: VDVoucherRow, BDBookingO and
                    ' DOPosition. Every other row carries False.
                    lDependencies(3, 2) = True

                    lDependencies(4, 0) = "GRComment"
                    lDependencies(4, 1) = "IDGDOCUMENT"
                    lDependencies(4, 2) = False

                    ' GDocRel is listed for both its columns, matching the PREVDOCREL and
                    ' NEXTDOCREL link fields.
                    lDependencies(5, 0) = "GDocRel"
                    lDependencies(5, 1) = "IDPREVDOC"
                    lDependencies(5, 2) = False

                    lDependencies(6, 0) = "GDocRel"
                    lDependencies(6, 1) = "IDNEXTDOC"
                    lDependencies(6, 2) = False

                    lDependencies(7, 0) = "GDTax"
                    lDependencies(7, 1) = "IDGDOCUMENT"
                    lDependencies(7, 2) = False

                    lDependencies(8, 0) = "BBooking"
                    lDependencies(8, 1) = "IDDOC"
                    lDependencies(8, 2) = False

                    lDependencies(9, 0) = "BDBookingO"
                    lDependencies(9, 1) = "IDSOURCEDOC"
                    lDependencies(9, 2) = True

                    lDependencies(10, 0) = "BTBooking"
                    lDependencies(10, 1) = "IDDOC"
                    lDependencies(10, 2) = False

                    lDependencies(11, 0) = "BPBookingRow"
                    lDependencies(11, 1) = "IDDOC"
                    lDependencies(11, 2) = False

                    lDependencies(12, 0) = "BPDaybookRow"
                    lDependencies(12, 1) = "IDGDOCUMENT"
                    lDependencies(12, 2) = False

                    lDependencies(13, 0) = "VPBalanceVoucher"
                    lDependencies(13, 1) = "IDGDOCUMENT"
                    lDependencies(13, 2) = False

                    lDependencies(14, 0) = "VPBalanceDoc"
                    lDependencies(14, 1) = "IDGDOCUMENT"
                    lDependencies(14, 2) = False

                    lDependencies(15, 0) = "VPIBalanceRow"
                    lDependencies(15, 1) = "IDGDOCUMENT"
                    lDependencies(15, 2) = False

                    lDependencies(16, 0) = "VPIBalanceDoc"
                    lDependencies(16, 1) = "IDGDOCUMENT"
                    lDependencies(16, 2) = False

                    ' VPIBalanceDoc appears three times, under IDGDOCUMENT, IDSOURCEDOC and
                    ' IDSDINVOICE.
                    lDependencies(17, 0) = "VPIBalanceDoc"
                    lDependencies(17, 1) = "IDSOURCEDOC"
                    lDependencies(17, 2) = False

                    lDependencies(18, 0) = "VPIBalanceDoc"
                    lDependencies(18, 1) = "IDSDINVOICE"
                    lDependencies(18, 2) = False


                    lDependencies(19, 0) = "VPIMadeOutVoucher"
                    lDependencies(19, 1) = "IDGDOCUMENT"
                    lDependencies(19, 2) = False

                    lDependencies(20, 0) = "VPIMadeOutDoc"
                    lDependencies(20, 1) = "IDGDOCUMENT"
                    lDependencies(20, 2) = False


                    lDependencies(21, 0) = "VPIMadeOutPenalty"
                    lDependencies(21, 1) = "IDGDOCUMENT"
                    lDependencies(21, 2) = False

                    lDependencies(22, 0) = "VPFlowRow"
                    lDependencies(22, 1) = "IDGDOCUMENT"
                    lDependencies(22, 2) = False


                    lDependencies(23, 0) = "VPFlowDoc"
                    lDependencies(23, 1) = "IDGDOCUMENT"
                    lDependencies(23, 2) = False

                    lDependencies(24, 0) = "VPSettlVoucher"
                    lDependencies(24, 1) = "IDGDOCUMENT"
                    lDependencies(24, 2) = False

                    lDependencies(25, 0) = "VPSettlDoc"
                    lDependencies(25, 1) = "IDGDOCUMENT"
                    lDependencies(25, 2) = False

                    ' SAFBTransaction is listed twice, matching the SOURCEDOCSAFBT and
                    ' SAFBTRANSACTION link fields.
                    lDependencies(26, 0) = "SAFBTransaction"
                    lDependencies(26, 1) = "IDSOURCEDOC"
                    lDependencies(26, 2) = False

                    lDependencies(27, 0) = "SAFBTransaction"
                    lDependencies(27, 1) = "IDGDOCUMENT"
                    lDependencies(27, 2) = False

                    lDependencies(28, 0) = "VPTelebankRow"
                    lDependencies(28, 1) = "IDGDOCUMENT"
                    lDependencies(28, 2) = False

                    lDependencies(29, 0) = "DOPosition"
                    lDependencies(29, 1) = "IDGDOCUMENT"
                    lDependencies(29, 2) = True

                    ' DDStoreDRow is listed under IDGDOCUMENT and IDDOC, matching DDSTOREDROW and
                    ' DOCDDSDROW.
                    lDependencies(30, 0) = "DDStoreDRow"
                    lDependencies(30, 1) = "IDGDOCUMENT"
                    lDependencies(30, 2) = False

                    lDependencies(31, 0) = "DDStoreDRow"
                    lDependencies(31, 1) = "IDDOC"
                    lDependencies(31, 2) = False

                    lDependencies(32, 0) = "SAFNoteRow"
                    lDependencies(32, 1) = "IDGDOCUMENT"
                    lDependencies(32, 2) = False

                    lDependencies(33, 0) = "SAFNote"
                    lDependencies(33, 1) = "IDGDOCUMENT"
                    lDependencies(33, 2) = False

                    ' The two GDDraft rows match DOC1DRAFT and DOC2DRAFT in InitFields.
                    lDependencies(34, 0) = "GDDraft"
                    lDependencies(34, 1) = "IDCREATEDDOC1"
                    lDependencies(34, 2) = False
                    lDependencies(35, 0) = "GDDraft"
                    lDependencies(35, 1) = "IDCREATEDDOC2"
                    lDependencies(35, 2) = False
                    lDependencies(36, 0) = "BPGLedgerRow"
                    lDependencies(36, 1) = "IDGDOCUMENT"
                    lDependencies(36, 2) = False

                    lDependencies(37, 0) = "VPIKMDInf"
                    lDependencies(37, 1) = "IDGDOCUMENT"
                    lDependencies(37, 2) = False

                    ' A new array is built on every read, so row order and flags are fixed by this
                    ' code alone.
                    Return lDependencies
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns only the text kept by the last failed IsValid, never mData's own
                    ' current description.
                    Return mErrorDescription
                ' These attributes are answered here and never reach mData.
                Case ISAFObjectAttributeEnum.la_BHasMultiOwners
                    ' This flag is always False for this object, whatever mData would report.
                    Return False
                Case ISAFObjectAttributeEnum.la_HasRels
                    Return False
                Case ISAFObjectAttributeEnum.la_ObjectStructureCache
                    ' A fixed number returned without consulting mData.
                    Return 3056
                Case Else
                    ' Every other attribute, including SAFIsNew and la_WasErrorOnUpdate used by
                    ' Update, is read from mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: objects other than strings are assigned by
            ' reference, and everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                ' Strings and value types go through let_Attributes, as Update does when it sets
                ' la_WasErrorOnUpdate.
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is kept on mData, so it is shared with anything holding the inner object.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' Returns the latest connection assigned, which may differ from the one mData received
            ' at creation.
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The first assignment creates mData, makes this object its Parent and builds the
            ' fields. Later assignments only replace mSAFConnect; mData keeps the connection it
            ' got first. Every other member uses mData, so this property must be set before
            ' anything else.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' mData is created from the connection, so whatever object GetISAFObjectImpl
                ' returns becomes the inner object for this wrapper's whole life.
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData gets this wrapper as its Parent, so it can call back into the overridden
                ' members.
                mData.Parent = Me
                ' The same connection is handed on before InitFields runs.
                mData.SAFConnect = mSAFConnect
                ' Must come last, because it reads mData.Fields and sets mData's queries, which
                ' need the inner object to exist.
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Returns whatever was last assigned, or Nothing if Parent was never set.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Only this wrapper's own parent is stored. mData's Parent stays this object.
            mParent = Value
        End Set
    End Property

End Class
