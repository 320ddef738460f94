Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Server-side COM object for receipt documents. Every ISAFObject member forwards to the inner
''' mData object. The class adds a delete guard, the DocUpdate validation on save, GDocRel syncing
''' after save and an optional PDInvoice regeneration.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("CDReceipts_NET.CDReceipts")> _
Public Class CDReceipts
    Implements ISAFObject

    ' Helper object
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' The inner implementation object. It is created once, in the SAFConnect setter, and serves
    ''' every field, navigation and persistence call.
    ''' </summary>
    Private mData As ISAFObject                         ' Object's DataImpl
    ''' <summary>
    ''' Holds whatever the host assigns through the Parent property. The class only stores and
    ''' returns it and never reads it in its own logic. mData's parent is set to this wrapper
    ''' instead, in the SAFConnect setter.
    ''' </summary>
    Private mParent As ISAFObject ' Object's parent
    ''' <summary>
    ''' Holds the last validation failure text, returned through the SAFErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = "" ' The error description

    ''' <summary>
    ''' Runs after mData.AddNew, so these values land on the new record. DocName 'CDReceipts' has 10
    ''' characters and REFTYPE 'CADocument' has 10. Both fit the field sizes of 20 and 30 set in
    ''' InitFields.
    ''' </summary>
    Private Sub OnAddNew()
        ' DocName is the column that the SAFSelectQuery at the end of InitFields filters on. A
        ' record that does not hold 'CDReceipts' here is not returned by that query. let_Field
        ' writes the string straight into mData's current record.
        mData.let_Field("DocName", "CDReceipts")
        ' REFTYPE is set through mData's own Field property and not through this class's Field
        ' setter. The dotted-name handling and the reference check in that setter therefore do not
        ' apply to it.
        mData.Field("REFTYPE") = "CADocument"
    End Sub

    ''' <summary>
    ''' Runs before mData.Delete. An error raised here leaves ISAFObject_Delete before the record is
    ''' deleted, so each check below blocks the delete.
    ''' </summary>
    Private Sub OnDelete()
        ' The flag is read from mData's current record, so OnDelete checks whichever row the
        ' cursor is on when Delete is called. A True value stops the delete before the linked-row
        ' query runs.
        If mData.Field("ISCertified") Then
            ' Clear comes first so no Number, Source or Description left over from an earlier
            ' error carries into this one. Raise is given only a number, so it takes Source and
            ' Description from the values set on Err just before it.
            Err.Clear()
            Err.Source = "SAFServer"
            ' The text comes from the connection's Parent, the same object that serves InitObject
            ' and NewObject throughout this class. It is looked up by key with the lUser and
            ' lDefault language values.
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)

            ' The caller sees vbObjectError + 612 for a certified document and vbObjectError + 525
            ' for blocking rows, so the two refusals can be told apart by number. Nothing in this
            ' class catches either error.
            Err.Raise(vbObjectError + 612)
        End If

        ' lData holds the static recordset returned for the blocking-row query. Only its EOF state
        ' is read, never a field value.
        Dim lData As ISAFObject

        ' Finds any row of this document where either of two things holds. One: the same
        ' IDCRCapitalAssets has another CADocRow with a later DocDate, or with the same DocDate
        ' and a higher ID. Two: any CDAmortizing row is dated on or after the row's date. For
        ' example, our row ID 5 dated the 10th is blocked by row ID 7 for the same asset, also
        ' dated the 10th. The CDAmortizing test is not limited to the same asset. TOP 1 is used
        ' because only whether a row exists matters.
        lData = mSAFConnect.Parent.InitObject( _
                "SELECT TOP 1 A.ID FROM CADocRow A WHERE A.IDCADocument=" & CInt(mData.Field("ID")) & _
                " AND (EXISTS(SELECT * FROM CADocRow X WHERE A.IDCRCapitalAssets=X.IDCRCapitalAssets AND (X.DocDate>A.DocDate OR (X.ID>A.ID AND X.DocDate=A.DocDate)))" & _
                " OR EXISTS(SELECT * FROM CDAmortizing X WHERE X.DocDate>=A.DocDate))", "", "", "", SAFRecordSetType.SAFRSStatic)
        ' EOF means no blocking row was found, so the delete goes ahead.
        If Not lData.EOF Then
            ' The recordset is released before the error is raised, because Err.Raise leaves the
            ' method at once and the release at the end would be skipped.
            lData = Nothing

            ' This follows the same clear-then-set pattern as the certified check, so no state
            ' left on Err by the InitObject call above carries into the raised error.
            Err.Clear()
            Err.Source = "SAFServer"
            ' The message is two translated texts joined by a space: the general linked-document
            ' message, then the translated name of the CADocRow type.
            Err.Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & _
                    mSAFConnect.Parent.Translate("CADocRow", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)

            ' ISAFObject_Delete calls OnDelete without handling errors, so this error passes
            ' through Delete to whoever asked for the delete, and mData.Delete does not run.
            Err.Raise(vbObjectError + 525)
        End If
        ' This point is reached only when no blocking row exists. The reference is dropped and
        ' OnDelete returns normally, which lets ISAFObject_Delete go on to mData.Delete.
        lData = Nothing
    End Sub

    ' ISAFObject implementation
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' lDoc is a GDocument instance created only for the DocUpdate call. It is released after a
        ' successful validation.
        Dim lDoc As ISAFObject
        Dim lParams As ISAFParams
        ' lIsCreated is used only for the PartnerName check that follows, so the blank-name rule
        ' applies just to records still marked SAFIsNew at the start of Update.
        Dim lIsCreated As Boolean

        ' SAFIsNew is read before DocUpdate runs. Only records that are not yet saved get the
        ' blank-name substitution below.
        lIsCreated = mData.Attributes(ISAFObjectAttributeEnum.SAFIsNew)
        If lIsCreated Then
            ' On a new record an empty PartnerName is stored as a single space, so the field is
            ' not saved empty. Option Compare Text applies to this comparison.
            If mData.Field("PartnerName") = "" Then
                ' let_Field writes the space directly on mData, so this class's Field setter is
                ' bypassed. With Option Compare Text, the test above matches only a truly empty
                ' string, not one made of spaces.
                mData.let_Field("PartnerName", " ")
            End If
        End If

        ' GDocument's DocUpdate receives this record as DocObj and carries out the shared
        ' validation and extra processing. Its result decides whether the save continues.
        lDoc = mSAFConnect.Parent.NewObject("GDocument")
        ' A params object is requested for this save. The only key this code adds to it is DocObj
        ' before it is handed to DocUpdate.
        lParams = mSAFConnect.Parent.newISAFParams
        ' DocObj is mData itself, the inner object, not this wrapper. DocUpdate therefore reads
        ' and changes the same record that mData.Update saves later in this method.
        ParamsValue(lParams, "DocObj") = mData

        ' Validation and some additional processing

        If Not CBool(lDoc.Execute("DocUpdate", lParams)) Then
            ' On a failed validation, pending changes are cancelled first and then SAFIsRollBack
            ' is set to False. The method returns False without calling mData.Update.
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFIsRollBack, False)
            ' Update reports False to its caller here even though nothing was written. The
            ' record's pending edits are already gone because of the CancelUpdate call just
            ' before.
            ISAFObject_Update = False
            ' Exit Function skips the GUID step and the explicit release of lParams and lDoc.
            ' Those references simply go out of scope when the method returns.
            Exit Function
        End If

        ' The releases run only on the success path, since the failure branch returns before
        ' reaching them.
        lParams = Nothing
        lDoc = Nothing

        ' The GUID is filled after validation and before mData.Update, so it is written in the
        ' same save. For a new record, DocUpdate still sees the DocGUID as empty. An existing GUID
        ' is never replaced.
        If mData.Field("DocGUID") = "" Then
            ' Guid.NewGuid().ToString() gives the hyphenated 36-character form of 8-4-4-4-12 hex
            ' digits without braces. That string is what lands in the SAFGUID column DOCGUID.
            mData.let_Field("DocGUID", System.Guid.NewGuid.ToString)
        End If

        ' The method returns exactly what mData.Update returns. A False from it is passed back as
        ' is, with no CancelUpdate and no SAFIsRollBack change, unlike a failed DocUpdate.
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Post-save step. It refreshes the GDocRel row that ties this document to its PDInvoice, runs
    ''' GDocument's shared AfterUpdate, and, only when the caller supplied a CallBack, may offer to
    ''' regenerate the next document.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As ISAFParams)
        ' lCallBack stays Nothing unless pParams holds a CallBack key. The regeneration block at
        ' the end of the method tests it, so without it no message is ever shown.
        Dim lCallBack As ISAFCallback = Nothing
        ' lID keys every query in this method: loading DocObj, the GDocRel delete and insert, and
        ' the lookup of the linked PDInvoice.
        Dim lID As Integer
        Dim lIDPDInvoice As Integer
        Dim lDoc As ISAFObject

        ' Error trapping covers only this read. A missing DocObj key, or a value that is not an
        ' object, leaves lData as Nothing instead of raising.
        On Error Resume Next
        Dim lData As ISAFObject = ParamsValue(pParams, "DocObj")
        ' Error trapping is switched off right after the DocObj read. Any failure in the GDocRel
        ' SQL, the shared AfterUpdate or the regeneration step is therefore raised to the caller.
        On Error GoTo 0

        ' Exists is checked first, so the ParamsValue read runs only when a CallBack key is
        ' actually present.
        If pParams.Exists("CallBack") Then
            ' The callback object shows the message boxes further down, each addressed to
            ' mSAFConnect.UserID.
            lCallBack = ParamsValue(pParams, "CallBack")
        End If
        ' This reads the same "ID" slot, index 1, that ISAFObject_Execute fills from pID.
        lID = ParamsValue(pParams, "ID", 1)

        If lData Is Nothing Then
            ' The record is loaded by ID into the DocObj parameter for the shared AfterUpdate
            ' further down. lData itself stays Nothing.
            ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & lID, "", SAFRecordSetType.SAFRSObject)
        End If

        ' Relation syncing runs only for documents that were edited, not newly created.
        ' IDPDInvoice is read from mData here, not from the DocObj parameter.
        If Not CBool(ParamsValue(pParams, "IsCreated")) Then 'If the CDReceipts is changed
            ' lIDPDInvoice is an Integer, so the field value is converted on assignment. The
            ' comparisons below are then plain integer tests against 0 and against the stored
            ' IDNextDoc.
            lIDPDInvoice = mData.Field("IDPDInvoice")
            ' For example, when the invoice is cleared on a receipt whose ID is 12, this branch
            ' removes each GDocRel row with PrevDocName CDReceipts, NextDocName PDInvoice and
            ' IDPrevDoc 12.
            If lIDPDInvoice = 0 Then
                ' A zero IDPDInvoice means no invoice is linked, so every GDocRel row from this
                ' document to a PDInvoice is removed. This delete also matches on PrevDocName.
                mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName=N'" & SAFType & "' AND NextDocName=N'PDInvoice' AND IDPrevDoc=" & lID, SQLExecuteEnum.SQLNoRecords)
            Else
                ' lSDData holds the static recordset of PDInvoice links found for lID. Only
                ' IDNextDoc of its first row is read.
                Dim lSDData As ISAFObject
                ' The lookup here and the delete below match on NextDocName and IDPrevDoc only.
                ' Only the first row returned is compared.
                lSDData = mSAFConnect.Parent.InitObject("SELECT IDNextDoc FROM GDocRel WHERE NextDocName=N'PDInvoice' AND IDPrevDoc=" & lID, "", "", "", SAFRecordSetType.SAFRSStatic)
                ' Nothing is written when the stored link already points to the current invoice.
                ' For example, if the link points to 40 and IDPDInvoice is now 55, the row for 40
                ' is deleted and a row for 55 is inserted.
                If CInt(lSDData.Field("IDNextDoc")) <> lIDPDInvoice Then
                    ' A stored IDNextDoc of 0 means there is nothing to remove, so the code goes
                    ' straight to the insert.
                    If CInt(lSDData.Field("IDNextDoc")) <> 0 Then
                        ' This delete has no PrevDocName condition. It removes every PDInvoice row
                        ' for this IDPrevDoc, not only the one just read, before the single insert
                        ' that follows.
                        mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE NextDocName=N'PDInvoice' AND IDPrevDoc=" & lID, SQLExecuteEnum.SQLNoRecords)
                    End If
                    ' The new relation row is written with SessionID 0. Once this branch has run,
                    ' a single PDInvoice row remains for this IDPrevDoc.
                    mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, '" & _
                        SAFType & "', 'PDInvoice', " & lID & ", " & lIDPDInvoice & ")", SQLExecuteEnum.SQLDefault)
                End If
                ' The recordset is released whether the link changed or not, because the release
                ' sits after the comparison block.
                lSDData = Nothing
            End If
        End If

        ' The shared AfterUpdate runs after the GDocRel rows are updated, so it sees the current
        ' links. It receives the same pParams, including DocObj.
        lDoc = mSAFConnect.Parent.NewObject("GDocument")

        ' Execute's return value is ignored, so a False from the shared AfterUpdate does not stop
        ' the regeneration step below or change what this function returns.
        lDoc.Execute("AfterUpdate", pParams)

        ' Without a CallBack there is no message and no regeneration, not even when the user
        ' option is AlwaysYes.
        If Not lCallBack Is Nothing Then
            ' lData1 is a keyset recordset for the linked invoice. Only EOF and ISCertified are
            ' read, though the query also selects IDGRCompany and IDPartner.
            Dim lData1 As ISAFObject

            ' Takes the first PDInvoice linked from this ID through GDocRel.
            lData1 = mSAFConnect.Parent.InitObject("SELECT TOP 1 D.ID, D.IDGRCompany, D.IDPartner, D.IsCertified FROM GDocument D" & _
                           " INNER JOIN GDocRel REL ON D.ID=REL.IDNextDoc" & _
                           " WHERE REL.NextDocName=N'PDInvoice' AND REL.IDPrevDoc=" & lID, "", "", "", SAFRecordSetType.SAFRSKeyset)

            ' EOF means no PDInvoice is linked from this ID, so there is nothing to regenerate and
            ' no message is shown at all.
            If Not lData1.EOF Then
                ' A certified next document is never recreated. The user only gets an exclamation
                ' message.
                If lData1.Field("ISCertified") Then
                    ' The MsgBox result is not used here. The exclamation box only informs, and
                    ' the method goes on to release its objects.
                    lCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_IsCertified", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.Exclamation)
                Else
                    ' An empty AskDocRel option means ask every time. The default button is No, so
                    ' pressing Enter does not regenerate.
                    If CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "CDReceipts", "AskDocRel")) = "" Then
                        ' Only a Yes answer leads to regeneration. Any other result leaves the
                        ' existing invoice as it is and skips CreatePDInvoice.
                        If lCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_RecreateInvoice", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.YesNo + SAFMsgBoxStyle.Question + SAFMsgBoxStyle.DefaultButton2) = SAFMsgBoxResult.SAFMsgYes Then
                            ' NoUI is set on the caller's pParams and stays set after
                            ' CreatePDInvoice returns.
                            ParamsValue(pParams, "NoUI") = True
                            ' CreatePDInvoice gets the same pParams. Besides NoUI it sees every
                            ' key AfterUpdate received or added, including DocObj, ID and
                            ' CallBack.
                            CreatePDInvoice(pParams)
                        End If
                    ElseIf CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "CDReceipts", "AskDocRel")) = "AlwaysYes" Then
                        ' Option Compare Text makes this test case-insensitive, so 'alwaysyes'
                        ' also matches. AlwaysYes regenerates without asking. Any other non-empty
                        ' option value neither asks nor regenerates.
                        ParamsValue(pParams, "NoUI") = True
                        CreatePDInvoice(pParams)
                    End If
                End If
            End If
            ' The recordset is released whether or not an invoice was found or regenerated.
            lData1 = Nothing
        End If

        ' lDoc is released last, after both the shared AfterUpdate and any regeneration have
        ' finished.
        lDoc = Nothing
    End Function

    ''' <summary>
    ''' Asks GDocument to create a PDInvoice from this receipt. SourceDoc and TargetDoc are written
    ''' into the caller's pParams, which is passed ByRef, and they stay there afterwards. The
    ''' function returns Nothing.
    ''' </summary>
    Function CreatePDInvoice(ByRef pParams As ISAFParams)
        Dim lDoc As ISAFObject

        ' A new GDocument object is requested for each call. CreateDocument is run on it rather
        ' than on mData.
        lDoc = mSAFConnect.Parent.NewObject("GDocument")
        ' SourceDoc is the literal 'CDReceipts', the same text SAFType returns and the one
        ' OnAddNew stores in DocName.
        ParamsValue(pParams, "SourceDoc") = "CDReceipts"
        ParamsValue(pParams, "TargetDoc") = "PDInvoice"

        ' The result of CreateDocument is discarded, so the function returns Nothing whether or
        ' not a document was created.
        lDoc.Execute("CreateDocument", pParams)

        lDoc = Nothing
    End Function

    ''' <summary>
    ''' A missing params is replaced by a new ISAFParams, and because params is ByRef the caller
    ''' gets that object back. pID is stored only in that case, and only when it is non-zero. When
    ''' the caller passes its own params, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' Index 1 of ID is the slot that AfterUpdate reads back. For example,
                ' Execute("AfterUpdate", Nothing, 42) builds params with ID 42, and AfterUpdate
                ' then loads record ID=42 into DocObj because no DocObj key is present.
                ParamsValue(params, "ID", 1) = pID
            End If
        End If
        ' Option Compare Text makes this Select Case compare case-insensitively, so a name such as
        ' 'afterupdate' also reaches the local handler.
        Select Case name
            Case "AfterUpdate"
                ' AfterUpdate and CreatePDInvoice are handled here and return Nothing. Every other
                ' name is forwarded to mData unchanged.
                Return AfterUpdate(params)
            Case "CreatePDInvoice"
                Return CreatePDInvoice(params)
            Case Else
                ' Forwarded names go to the inner object together with params, which may be the
                ' object created above. The inner object's result is returned unchanged.
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds mData's full field list: scalar columns first, then integer link IDs, then object
    ''' link fields. Each link field takes its key from one of those columns through LinkProperty.
    ''' It finishes by setting the select and default queries. It is called once, from the
    ''' SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        ' Despite the m prefix these are locals. mField is reused for every definition, so a fresh
        ' newField has to be taken before each With block, or the previous field would be changed
        ' again.
        Dim mFields As SAFTypeLibNET.ISAFFields
        Dim mField As SAFTypeLibNET.ISAFField

        mFields = mData.Fields
        mFields.Clear()
        ' mFields.Clear runs first, so each field below is added exactly once on a fresh list.
        ' Every field goes through the same steps: newField, set its properties, then Add.
        mField = mFields.newField

        With mField
            ' ID, SYS_FLAGS, TS, REXCHANGERATEREF, REXCHANGERATE and DOCGUID are the scalar
            ' columns here set without SAFApplicationDefined.
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "PARTNERNAME"
            .FType = SAFDataType.SAFString
            ' At save time a new record's empty PartnerName is replaced with a single space.
            .Size = 127
            ' PARTNERADDR, COMPANYNAME, COMPANYADDR, SOURCEDOCNO and EXTERNALID carry the same
            ' SAFNullable flag. The NotNull columns elsewhere do not.
            .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "PARTNERADDR"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "FILESOURCE"
            .FType = SAFDataType.SAFString
            ' At 512, FILESOURCE is the widest string column in this list. The others are 127 or
            ' less, down to 1 for DOCSTATE and DEALSTATE.
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' FILESOURCE and DELIVERYDATE are the only scalar columns whose sole attribute is
            ' SAFApplicationDefined, with neither NotEmpty nor a nullability flag.
            .Name = "DELIVERYDATE"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "COMPANYNAME"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "COMPANYADDR"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is the only field of type SAFFlags. Like ID and TS it is NotNull and
            ' NotEmpty.
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TS"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TOTALAMOUNT"
            ' The amount columns come in threes: a plain name, one ending BASE and one ending REF.
            ' All are SAFCurrency with the same two flags. TAXAMOUNT and APPROXDIFFERENCE repeat
            ' the same pattern.
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            ' Of the string columns, SOURCEDOCNO, REFERENCENO, DOCNAME and REFTYPE get a
            ' non-unique index. The other strings have none.
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "REXCHANGERATEREF"
            ' This pair is NotNull without SAFApplicationDefined. EXCHANGERATEREF and EXCHANGERATE
            ' further down are the reverse: ApplicationDefined without NotNull.
            .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "REFERENCENO"
            .FType = SAFDataType.SAFString
            ' REFERENCENO has the same size of 20 as DOCNAME.
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "PROMPTDATE"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "PENALTYPERCENT"
            ' PENALTYPERCENT is the only field of type SAFPercent.
            .FType = SAFDataType.SAFPercent
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "ISCHANGED"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "ISCERTIFIED"
            ' OnDelete reads this flag and refuses to delete a certified document.
            .Attributes(ISAFFieldAttributeEnum.SAFNoCopy) = True
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GROSS_NET"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "EXTERNALID"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "EXPLANATION"
            ' EXPLANATION and DESCRIPTION are the two SAFMemo columns, and they carry the same
            ' flags.
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.SAFNumeric
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DOCSTATE"
            .FType = SAFDataType.SAFString
            ' DOCSTATE and DEALSTATE are one-character strings. BOOKSTATE further down allows two.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DOCNO"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DOCNAME"
            .FType = SAFDataType.SAFString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            ' DOCNAME is indexed and is also the column the SAFSelectQuery at the end of this
            ' method filters on.
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DOCGUID"
            ' Update fills this with a new GUID when it is empty, before the record is saved.
            .FType = SAFDataType.SAFGUID
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            ' DOCGUID is indexed but, unlike DOCNAME, is not SAFApplicationDefined.
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DOCDATE"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            ' DOCDATE and DEALDATE are the two date columns with a non-unique index. DELIVERYDATE,
            ' PROMPTDATE and TS have none.
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DEALSTATE"
            .FType = SAFDataType.SAFString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DEALDATE"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "BOOKSTATE"
            .FType = SAFDataType.SAFString
            .Size = 2
            ' A new record starts with "N". Size 2 allows values of up to two characters.
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFApplicationDefined) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        'Link fields
        mField = mFields.newField

        With mField
            ' IDSDINVOICE, IDPDINVOICE and IDGRARTICLE are indexed here and also named as indexes
            ' in SafObjectClusteredDef. The SDINVOICE link further down reads this value through
            ' LinkProperty.Value.
            .Name = "IDSDINVOICE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' AfterUpdate keeps the GDocRel PDInvoice link in step with this value, and 0 means no
            ' invoice. The PDINVOICE link below resolves through it.
            .Name = "IDPDINVOICE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' IDGRTERMPAYMENT, IDGRTERMDELIVERY and IDGRCOMPCONTPERSON get no index, unlike the
            ' invoice and article link columns around them.
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDREF"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            ' IDREF is the only field with IndexType SAFPrimary. SafObjectClusteredDef also names
            ' it as Clustered and Primary. The GDOCUMENT, CADOCROW and GDPROMPTDATE links all take
            ' their key from it.
            .IndexType = IndexTypeEnum.SAFPrimary
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GDOCUMENT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFIsArray) = True
            ' This is the only array link. It joins on IDREF and is marked SAFManualUpdate.
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFExcludeCount Or LinkAttributeEnum.SAFManualUpdate
            ' In each link below, the column in LinkQuery is the same as LinkProperty.Name, and
            ' LinkProperty.Value names the field of this record that supplies the value. Here that
            ' means GDOCUMENT rows with ID equal to this record's IDREF.
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "CADOCROW"
            .FType = SAFDataType.SAFObject
            .LinkObject = "CADOCROW"
            ' Rows are matched on IDCADOCUMENT = this document's IDREF. The link carries
            ' SAFOwnership.
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership Or LinkAttributeEnum.SAFExcludeCount
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SDINVOICE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SDINVOICE"
            ' Links that look up another record by its key use SAFLockData and take that key from
            ' one of this record's ID fields. Links that list rows pointing back at this record
            ' use SAFOwnership, except JOURNALENTRY and GDOCUMENT.
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDSDINVOICE"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "PDINVOICE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "PDINVOICE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                ' IDPDINVOICE supplies the key for this link. AfterUpdate uses the same field
                ' value to keep the GDocRel PDInvoice row in step.
                .Value = "IDPDINVOICE"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRTERMPAYMENT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRTERMDELIVERY"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GDPROMPTDATE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GDPROMPTDATE"
            ' GDPROMPTDATE is clustered and owned like CADOCROW. Only CADOCROW, GDOCUMENT and
            ' DDSTOREDROW add SAFExcludeCount.
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            ' From IDPARTNERBACC onward, the integer link columns also carry SAFNotEmpty. The link
            ' ID columns declared before IDPARTNERBACC do not.
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' The five GAREGISTER and five GBREGISTER ID columns share identical settings. Each
            ' feeds the link field of the same name, without the ID prefix, further down.
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' IDDRSTORE, IDGRDEPARTMENT, IDGRPROJECT, IDGRTAX, IDGRCURRENCY and IDSAFUSER follow
            ' the same pattern: an integer NotNull NotEmpty foreign key that feeds the link field
            ' of the matching name.
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRTAX"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDOWNER"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' IDPARTNER and IDGRCOMPANY are indexed. The regeneration lookup in AfterUpdate
            ' selects the columns of these names from the linked GDocument.
            .Name = "IDPARTNER"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' IDWORKER and IDEREMPLOYEE both feed links to EREMPLOYEE, as the later comment at
            ' WORKER notes.
            .Name = "IDWORKER"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' IDSAFFILE feeds the SAFFILE link further down.
            .Name = "IDSAFFILE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            ' IDBRACCOUNT is indexed like IDPARTNER and IDGRCOMPANY, and it feeds the BRACCOUNT
            ' link, the last field added.
            .IndexType = IndexTypeEnum.SAFNonUnique
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' OnAddNew sets this to "CADocument" on every new record.
            .Name = "REFTYPE"
            .FType = SAFDataType.SAFString
            ' REFTYPE is the one string column flagged SAFForeignKey. It is 30 characters wide and
            ' indexed.
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNonUnique
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' Owned links such as this one, BDBOOKINGORDER and SOURCEDOCSAFBT key on this record's
            ' ID through IDSOURCEDOC. The same type and key pairs appear in the SAFDependencies
            ' table.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' PARTNERBACC and OWNERBACC both resolve to GRBANKACCOUNT, one through IDPARTNERBACC
            ' and one through IDOWNERBACC.
            .Name = "PARTNERBACC"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "OWNERBACC"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' GRCOMMENT, GDTAX, SAFNOTEROW and SAFBTRANSACTION list rows whose IDGDOCUMENT equals
            ' this record's ID.
            .Name = "GRCOMMENT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' PREVDOCREL and NEXTDOCREL both read GDOCREL, one through IDPREVDOC and one through
            ' IDNEXTDOC. The PDInvoice row that AfterUpdate maintains is one of the PREVDOCREL
            ' rows.
            .Name = "PREVDOCREL"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' NEXTDOCREL lists GDocRel rows in which this document is the next document. That is
            ' the reverse of the rows AfterUpdate writes, which use this ID as IDPrevDoc.
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GDTAX"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "BBOOKING"
            ' JOURNALENTRY and GDOCUMENT are the only links marked SAFManualUpdate. JOURNALENTRY
            ' is clustered but not owned.
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFManualUpdate
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' GAREGISTER1 to GAREGISTER5 and GBREGISTER1 to GBREGISTER5 are identical apart from
            ' the object name and the ID column used as the key.
            .Name = "GAREGISTER1"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GAREGISTER2"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GAREGISTER3"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GAREGISTER4"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GAREGISTER5"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GBREGISTER1"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GBREGISTER2"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GBREGISTER3"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GBREGISTER4"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GBREGISTER5"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' DRSTORE, GRDEPARTMENT, GRPROJECT, GRTAX, GRCURRENCY and SAFUSER are lookups by key,
            ' each through the ID column of the same name.
            .Name = "DRSTORE"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRPROJECT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRTAX"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRCURRENCY"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' OWNER, PARTNER and GRCOMPANY all point at GRCOMPANY, each through its own ID field.
            .Name = "OWNER"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "PARTNER"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' WORKER and EREMPLOYEE both point at EREMPLOYEE, through IDWORKER and IDEREMPLOYEE.
            .Name = "WORKER"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' The link object is named BDBOOKINGO, shorter than the field name. SAFDependencies
            ' lists the same type as BDBookingO with key IDSOURCEDOC.
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' TJOURNALENTRY reads BTBOOKING by IDDOC, the same key JOURNALENTRY uses on BBOOKING,
            ' but it is owned rather than marked for manual update.
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' SAFBTRANSACTION is reached twice: through IDSOURCEDOC in SOURCEDOCSAFBT and through
            ' IDGDOCUMENT here. SAFDependencies has one entry for each key.
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "GDCONTRACT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' DDSTOREDROW is clustered and excluded from counts. DOCDDSDROW, below, reads the same
            ' object with ownership only.
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.SAFCluster Or LinkAttributeEnum.SAFOwnership Or LinkAttributeEnum.SAFExcludeCount
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' DDSTOREDROW and DOCDDSDROW both read DDSTOREDROW. One joins on IDGDOCUMENT and this
            ' one on IDDOC.
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SAFFILE"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' DOC1DRAFT and DOC2DRAFT both read GDDRAFT, through IDCREATEDDOC1 and IDCREATEDDOC2.
            ' The two GDDraft entries in SAFDependencies use the same keys.
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.SAFOwnership
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With

        mFields.Add(mField)

        mField = mFields.newField

        With mField
            ' BRACCOUNT is the last field added. The select and default queries are set only after
            ' the whole list exists.
            .Name = "BRACCOUNT"
            .FType = SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFNotEmpty) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLockData
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With

        mFields.Add(mField)

        ' This filter keeps to rows whose DocName is 'CDReceipts', the value OnAddNew writes. A
        ' record with a different DocName is not found by this query.
        mData.Attributes(ISAFObjectAttributeEnum.SAFSelectQuery) = "SELECT * FROM CADocument WHERE DocName='CDReceipts'"

        ' This is the default query for loading records of this type.
        mData.Query = "SELECT * FROM CDRECEIPTS"
    End Sub

    ''' <summary>
    ''' The property is Private but reachable through the ISAFObject interface. Inside the class it
    ''' is called directly as SAFType by AfterUpdate.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' This constant is also used as PrevDocName in GDocRel and as the type loaded in
            ' AfterUpdate. Changing it breaks links written under the old name.
            SAFType = "CDReceipts"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Init only forwards to mData. The field list is built in the SAFConnect setter, not here.
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
        ' OnAddNew runs whether or not mData.AddNew returned True. The method returns the AddNew
        ' result only.
        OnAddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ' Update also calls this on a failed DocUpdate, before it clears SAFIsRollBack.
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' If OnDelete raises an error, mData.Delete is never called and the error reaches the
        ' caller.
        OnDelete()
        ' This point is reached only when OnDelete returned without raising. mData.Delete's result
        ' is returned as is.
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Navigation calls go straight to mData. OnDelete and IsValid act on whichever record
        ' these calls leave current.
        ISAFObject_Move = mData.Move(off, start)
    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec only forward. No logic of this class runs when the
    ''' current record changes.
    ''' </summary>
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three flags are passed on unchanged, with the same defaults of True, False and
        ' False.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFirst) As Boolean Implements ISAFObject.Find
        ' The search direction defaults to SAFFindFirst when the caller gives none.
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' This changes mData's structure directly, the same field list InitFields filled.
        ' InitFields is not run again.
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The arguments go through as given, including the default of -1 rows. Their meaning is
        ' decided by mData.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ' This returns whatever mData.Fields returns. InitFields treats that same collection
            ' as the live list it clears and adds to.
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned as references through Field.
            ' Strings and plain values go through let_Field.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                ' For example, assigning a linked ISAFObject to a field stores the object
                ' reference rather than a converted value.
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                Dim lDotIndex As Integer
                Dim lLinkObject As ISAFObject

                ' SAFObjectSplitFields is switched on for mData before the linked object is changed, and
                ' this code never switches it off again.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)

                ' For example, pIndex 'PARTNER.NAME' gives lDotIndex 8, so the link field is
                ' 'PARTNER' and the value goes to 'NAME' on the linked object. Only the first dot
                ' splits the name: 'A.B.C' sends 'B.C' to the linked object.
                lDotIndex = InStr(1, pIndex, ".")
                ' InStr is 1-based, so the first lDotIndex - 1 characters are exactly the part
                ' before the dot.
                lLinkObject = mData.Field(Left(pIndex, lDotIndex - 1))
                lLinkObject.Field(Mid(pIndex, lDotIndex + 1)) = Value
            Else
                ' Plain names with plain values go to let_Field, the same call Update and OnAddNew
                ' use for string values.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are pure pass-throughs. Query starts as the default SELECT that
    ''' InitFields assigned to mData.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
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
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    ''' <summary>
    ''' This reflects mData's cursor. OnDelete and AfterUpdate test EOF on their own query
    ''' recordsets, not on this one.
    ''' </summary>
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            With mData
                ' mData.IsValid decides the result. This class only records the error text when
                ' that result is False.
                ISAFObject_IsValid = .IsValid
                ' The description is captured only when validation fails. It is not cleared when a
                ' later check passes, so the SAFErrorDescription attribute can return a text from
                ' an earlier failure.
                If Not ISAFObject_IsValid Then
                    mErrorDescription = .Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                    Exit Property
                End If
                If .EOF Then ISAFObject_IsValid = True
            End With
        End Get
    End Property

    ''' <summary>
    ''' Bookmark reads and writes go straight to mData, so a saved bookmark refers to mData's
    ''' recordset.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams

            Select Case index
                ' Describes the insert-time setup: three indexes, each on a single link field,
                ' plus IDREF as both the clustered and the primary key.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    ' A new params object is built on each read of this attribute, so callers do
                    ' not share one description object.
                    lParams = mSAFConnect.Parent.newISAFParams
                    ' Index names follow the form I_CDReceipts_ plus the field name, with that
                    ' field stored under the key Field_1.
                    ParamsValue(lParams, "I_CDReceipts_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    ParamsValue(lParams, "I_CDReceipts_IDPDINVOICE", "Field_1") = "IDPDINVOICE"
                    ParamsValue(lParams, "I_CDReceipts_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(lParams, "Clustered") = "IDREF"
                    ParamsValue(lParams, "Primary") = "IDREF"
                    ISAFObject_Attributes = lParams
                Case ISAFObjectAttributeEnum.SAFDependencies
                    Dim lMembers(,) As Object

                    ' ReDim bounds are inclusive, so (37, 2) gives 38 entries of 3 columns. Each
                    ' entry holds a dependent type, its key field and a flag. Adding an entry
                    ' means raising the first bound.
                    ReDim lMembers(37, 2)
                    lMembers(0, 0) = "CADocRow"
                    lMembers(0, 1) = "IDCADOCUMENT"
                    lMembers(0, 2) = False
                    lMembers(1, 0) = "GDPromptDate"
                    lMembers(1, 1) = "IDCADOCUMENT"
                    lMembers(1, 2) = False
                    ' Several types from here on, such as CPMovementRow and the VP types, appear
                    ' only in this table and have no link field in InitFields.
                    lMembers(2, 0) = "CPMovementRow"
                    lMembers(2, 1) = "IDCADOCUMENT"
                    lMembers(2, 2) = False
                    lMembers(3, 0) = "VDVoucherRow"
                    lMembers(3, 1) = "IDSOURCEDOC"
                    ' The flag is True only for VDVoucherRow, BDBookingO and DOPosition.
                    lMembers(3, 2) = True
                    lMembers(4, 0) = "GRComment"
                    lMembers(4, 1) = "IDGDOCUMENT"
                    lMembers(4, 2) = False
                    ' GDocRel is listed twice, once per key. That matches the PREVDOCREL and
                    ' NEXTDOCREL links.
                    lMembers(5, 0) = "GDocRel"
                    lMembers(5, 1) = "IDPREVDOC"
                    lMembers(5, 2) = False
                    lMembers(6, 0) = "GDocRel"
                    lMembers(6, 1) = "IDNEXTDOC"
                    lMembers(6, 2) = False
                    lMembers(7, 0) = "GDTax"
                    lMembers(7, 1) = "IDGDOCUMENT"
                    lMembers(7, 2) = False
                    lMembers(8, 0) = "BBooking"
                    lMembers(8, 1) = "IDDOC"
                    lMembers(8, 2) = False
                    lMembers(9, 0) = "BDBookingO"
                    lMembers(9, 1) = "IDSOURCEDOC"
                    lMembers(9, 2) = True
                    lMembers(10, 0) = "BTBooking"
                    lMembers(10, 1) = "IDDOC"
                    lMembers(10, 2) = False
                    lMembers(11, 0) = "BPBookingRow"
                    lMembers(11, 1) = "IDDOC"
                    lMembers(11, 2) = False
                    lMembers(12, 0) = "BPDaybookRow"
                    lMembers(12, 1) = "IDGDOCUMENT"
                    lMembers(12, 2) = False
                    lMembers(13, 0) = "VPBalanceVoucher"
                    lMembers(13, 1) = "IDGDOCUMENT"
                    lMembers(13, 2) = False
                    lMembers(14, 0) = "VPBalanceDoc"
                    lMembers(14, 1) = "IDGDOCUMENT"
                    lMembers(14, 2) = False
                    lMembers(15, 0) = "VPIBalanceRow"
                    lMembers(15, 1) = "IDGDOCUMENT"
                    lMembers(15, 2) = False
                    lMembers(16, 0) = "VPIBalanceDoc"
                    lMembers(16, 1) = "IDGDOCUMENT"
                    lMembers(16, 2) = False
                    ' VPIBalanceDoc appears three times, keyed by IDGDOCUMENT, IDSOURCEDOC and
                    ' IDSDINVOICE.
                    lMembers(17, 0) = "VPIBalanceDoc"
                    lMembers(17, 1) = "IDSOURCEDOC"
                    lMembers(17, 2) = False
                    lMembers(18, 0) = "VPIBalanceDoc"
                    lMembers(18, 1) = "IDSDINVOICE"
                    lMembers(18, 2) = False
                    lMembers(19, 0) = "VPIMadeOutVoucher"
                    lMembers(19, 1) = "IDGDOCUMENT"
                    lMembers(19, 2) = False
                    lMembers(20, 0) = "VPIMadeOutDoc"
                    lMembers(20, 1) = "IDGDOCUMENT"
                    lMembers(20, 2) = False
                    lMembers(21, 0) = "VPIMadeOutPenalty"
                    lMembers(21, 1) = "IDGDOCUMENT"
                    lMembers(21, 2) = False
                    lMembers(22, 0) = "VPFlowRow"
                    lMembers(22, 1) = "IDGDOCUMENT"
                    lMembers(22, 2) = False
                    lMembers(23, 0) = "VPFlowDoc"
                    lMembers(23, 1) = "IDGDOCUMENT"
                    lMembers(23, 2) = False
                    lMembers(24, 0) = "VPSettlVoucher"
                    lMembers(24, 1) = "IDGDOCUMENT"
                    lMembers(24, 2) = False
                    lMembers(25, 0) = "VPSettlDoc"
                    lMembers(25, 1) = "IDGDOCUMENT"
                    lMembers(25, 2) = False
                    lMembers(26, 0) = "SAFBTransaction"
                    lMembers(26, 1) = "IDSOURCEDOC"
                    lMembers(26, 2) = False
                    lMembers(27, 0) = "SAFBTransaction"
                    lMembers(27, 1) = "IDGDOCUMENT"
                    lMembers(27, 2) = False
                    lMembers(28, 0) = "VPTelebankRow"
                    lMembers(28, 1) = "IDGDOCUMENT"
                    lMembers(28, 2) = False
                    lMembers(29, 0) = "DOPosition"
                    lMembers(29, 1) = "IDGDOCUMENT"
                    lMembers(29, 2) = True
                    lMembers(30, 0) = "DDStoreDRow"
                    lMembers(30, 1) = "IDGDOCUMENT"
                    lMembers(30, 2) = False
                    lMembers(31, 0) = "DDStoreDRow"
                    lMembers(31, 1) = "IDDOC"
                    lMembers(31, 2) = False
                    lMembers(32, 0) = "SAFNoteRow"
                    lMembers(32, 1) = "IDGDOCUMENT"
                    lMembers(32, 2) = False
                    lMembers(33, 0) = "SAFNote"
                    lMembers(33, 1) = "IDGDOCUMENT"
                    lMembers(33, 2) = False
                    lMembers(34, 0) = "GDDraft"
                    lMembers(34, 1) = "IDCREATEDDOC1"
                    lMembers(34, 2) = False
                    lMembers(35, 0) = "GDDraft"
                    lMembers(35, 1) = "IDCREATEDDOC2"
                    lMembers(35, 2) = False
                    lMembers(36, 0) = "BPGLedgerRow"
                    lMembers(36, 1) = "IDGDOCUMENT"
                    lMembers(36, 2) = False
                    lMembers(37, 0) = "VPIKMDInf"
                    lMembers(37, 1) = "IDGDOCUMENT"
                    lMembers(37, 2) = False
                    ' The whole 38 by 3 array is returned as an Object. A new array is built on
                    ' every read.
                    ISAFObject_Attributes = lMembers
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' This returns the text stored by IsValid after its last failed check.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.SAFHasOrder
                    ' Order and cycle are fixed to False here rather than taken from mData.
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFHasCycle
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFHelpContextID
                    ' A fixed help context number is returned for this type and not looked up from
                    ' mData.
                    ISAFObject_Attributes = 3059
                Case Else
                    ' Any attribute not handled above comes from mData unchanged.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same rule as the Field setter: non-string object references are assigned as
            ' references, everything else through let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                ' For example, a params object assigned to an attribute is stored as a reference,
                ' while a string such as a query text goes through let_Attributes.
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on mData, so the value stays with the inner object and not with this
            ' wrapper.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' This returns the most recently assigned connection, which after a reassignment can
            ' differ from the one mData holds.
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates mData and runs InitFields. mData then keeps the
            ' connection it was given first, even if SAFConnect is assigned again later. Until
            ' this setter has run, mData is Nothing and every forwarding member fails.
            mSAFConnect = Value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent points back to this wrapper rather than to mData, so calls that mData
                ' makes on its parent go through the overrides in this class.
                mData.Parent = Me
                ' Parent is assigned before SAFConnect, so by the time mData receives its
                ' connection, its Parent already points to this wrapper.
                mData.SAFConnect = mSAFConnect

                ' The field list is built only after mData exists, because InitFields writes
                ' straight into mData.Fields.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            ' Parent only stores and returns mParent, and nothing else in the class reads it.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
