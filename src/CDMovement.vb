' Wraps a generic data object supplied by the connection and exposes it over COM as the
' "CDMovement" document, adding document rules around it. Assigning SAFConnect first creates that
' inner object, makes this wrapper its parent and builds the field and link schema in InitFields;
' every other member forwards to it, so nothing works before that assignment. AddNew stamps
' DocName and REFTYPE, Delete refuses certified documents and ones whose capital-asset rows have
' later movements or amortizing entries, and Update passes the record through a GDocument object's
' "DocUpdate" before saving and assigning a DocGUID. Execute routes "AfterUpdate" to GDocument
' with the record attached, while Attributes answers index, dependency and a few fixed queries
' itself. Option Compare Text makes plain string comparisons here case-insensitive, including the
' Select Case in Execute.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None means COM clients see only the ISAFObject members, so the public
''' AfterUpdate method is reached from COM through Execute("AfterUpdate") rather than by direct
''' call.
''' </summary>
<ProgId("CDMovement_NET.CDMovement"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Public Class CDMovement
    Implements ISAFObject


    ''' <summary>
    ''' Connection whose Parent supplies Translate, InitObject, NewObject and newISAFParams for the
    ''' rules below; it is written only by the SAFConnect property setter.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the storage, navigation and validation; it stays Nothing until
    ''' SAFConnect is first assigned, so any member that forwards to it fails if called earlier.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; it is not handed to mData, whose own Parent is this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Holds the message returned for SAFErrorDescription; only IsValid writes it.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "Events"

    ''' <summary>
    ''' Called by AddNew after mData.AddNew so both values land on the newly added record. DocName
    ''' "CDMovement" (10 characters, within the field size of 20) matches the DocName='CDMovement'
    ''' filter of the select query set in InitFields, and "CADocument" fits REFTYPE's size of 30.
    ''' </summary>
    Private Sub OnAddNew()
        mData.let_Field("DocName", "CDMovement")
        mData.Field("REFTYPE") = "CADocument"
    End Sub

    ''' <summary>
    ''' Guard run by Delete before mData.Delete; each failed check raises an error that leaves the
    ''' method, so mData.Delete is never reached in those cases.
    ''' </summary>
    Private Sub OnDelete()
        Dim lRS As ISAFObject

        ' ISCERTIFIED is the logical result field defined in InitFields; a true value blocks
        ' deletion outright, before any database query is made.
        If mData.Field("ISCertified") Then
            ' Err.Raise given only a number takes Source and Description from the Err object's
            ' current values, so the order clear, fill, raise is what carries the translated
            ' message; clearing first drops anything left over from an earlier error.
            Err.Clear() : Err.Source = "SAFServer" : Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 612)
        End If

        ' Looks for a row A of this document whose capital asset has another row X dated later, or
        ' dated the same with a higher ID, or for any CDAmortizing record dated on or after A's
        ' date, whatever its asset. Example: A has ID 50; an X for the same asset and same DocDate
        ' with ID 51 blocks, one with ID 49 does not, and one with a later DocDate blocks whatever
        ' its ID. CInt then CStr makes the ID a plain integer literal in the SQL text.
        lRS = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID FROM CADocRow A WHERE A.IDCADocument=" & CStr(CInt(mData.Field("ID"))) & " AND (EXISTS(SELECT * FROM CADocRow X WHERE A.IDCRCapitalAssets=X.IDCRCapitalAssets AND (X.DocDate>A.DocDate OR (X.ID>A.ID AND X.DocDate=A.DocDate))) OR EXISTS(SELECT * FROM CDAmortizing X WHERE X.DocDate>=A.DocDate))", , , ,SAFRecordSetType.SAFRSStatic)
        ' Only existence matters, which is why the query asks for TOP 1; a non-empty static result
        ' means at least one blocking row.
        If Not lRS.EOF Then
            lRS = Nothing
            ' The message joins two translations with a space: the linked-document error text
            ' followed by the translated table name CADocRow.
            Err.Clear() : Err.Source = "SAFServer" : Err.Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & mSAFConnect.Parent.Translate("CADocRow", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 525)
        End If

        ' Reached only when no blocking row was found; the recordset reference is dropped here as
        ' it is on the error path above.
        lRS = Nothing
    End Sub

    ''' <summary>
    ''' Save path: the record goes to GDocument's "DocUpdate" first and is stored by mData.Update
    ''' only if that returns true; a false result cancels pending edits, clears SAFCanSave and
    ''' returns False without saving.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim lDoc As ISAFObject
        Dim lp As ISAFParams
        Dim lIsCreated As Boolean

        '----------------------------------------------------------------------------
        ' IF PARTNER IS NULL THEN PUT SPACE
        '   BECAUSE WHEN ODDINGDOC SOURCE OF GDOCUMENT IS NULL ERRROR APPEARED
        '   SAFFinDocument 1836
        '----------------------------------------------------------------------------
        lIsCreated = mData.Attributes(ISAFObjectAttributeEnum.SAFIsNew)
        ' The blank-name substitution is applied only to new records; an existing record with an
        ' empty PartnerName is passed on unchanged.
        If lIsCreated Then
            If CStr(mData.Field("PartnerName")) = "" Then mData.let_Field("PartnerName", " ")
        End If

        ' A fresh GDocument object and parameter set are created per save; the record itself
        ' travels in the "DocObj" parameter.
        lDoc = mSAFConnect.Parent.NewObject("GDocument")
        lp = mSAFConnect.Parent.newISAFParams
        ParamsValue(lp, "DocObj") = mData

        ' On failure CancelUpdate discards the pending edits through mData, SAFCanSave is set to
        ' False and the method returns early, so the DocGUID assignment and mData.Update below are
        ' skipped.
        If Not CBool(lDoc.Execute("DocUpdate", lp)) Then
            ISAFObject_CancelUpdate()
            mData.let_Attributes(SAFCanSave, False)
            Return False
        End If
        lp = Nothing
        lDoc = Nothing

        ' A GUID is generated only when the field is empty, so a document keeps its first DocGUID
        ' across later updates; Guid.ToString yields the 36-character hyphenated form.
        If CStr(mData.Field("DocGUID")) = "" Then mData.let_Field("DocGUID", System.Guid.NewGuid.ToString)

        ' The caller gets mData.Update's own result; GDocument's DocUpdate has already run on the
        ' unsaved field values by this point.
        Return mData.Update()
    End Function

    ''' <summary>
    ''' Post-save step reachable through Execute("AfterUpdate"). It makes sure pParams carries the
    ''' document under "DocObj", loading it by the ID in slot 1 of "ID" when absent, and then lets
    ''' GDocument run its own "AfterUpdate" with the same parameters.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        Dim lDoc As ISAFObject

        ' Reading a missing "DocObj" must not fail, so errors are suppressed for that single read
        ' and lDoc stays Nothing; On Error GoTo 0 restores normal error raising for the rest of
        ' the method.
        On Error Resume Next
        lDoc = ParamsValue(pParams, "DocObj")
        On Error GoTo 0

        If lDoc Is Nothing Then
            ' Example: Execute("AfterUpdate", Nothing, 42) puts 42 in ID slot 1, so this loads a
            ' CDMovement with filter "ID=42" and writes it back into pParams under "DocObj", where
            ' GDocument can find it.
            ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(Me.SAFType, , "ID=" & CStr(ParamsValue(pParams, "ID", 1)))
        End If

        ' lDoc is reused for the GDocument object; pParams is passed on by reference, so GDocument
        ' sees the "DocObj" entry set above.
        lDoc = mSAFConnect.Parent.NewObject("GDocument")
        lDoc.Execute("AfterUpdate", pParams)
        lDoc = Nothing

    End Function

    ''' <summary>
    ''' Entry point for named operations. "AfterUpdate" is handled here; every other name goes to
    ''' mData.Execute with the same parameter set.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As [ISAFParams] = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' pID is used only when no parameter set was given: a new set is made and a non-zero pID
        ' stored as "ID" slot 1, the slot AfterUpdate reads; when params is supplied, pID is
        ' ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then ParamsValue(params, "ID", 1) = pID
        End If

        ' Under Option Compare Text this match ignores case, so "afterupdate" also reaches
        ' AfterUpdate.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
        End Select

        ' Names not handled above, and also the new parameter set created when none was passed, go
        ' straight to the inner object.
        Return mData.Execute(name, params)
    End Function


    ''' <summary>
    ''' Builds the whole schema on mData: scalar columns first, then ID foreign keys, then object
    ''' fields that link other types to this record. Each field is created with newField, configured
    ''' inside the With block and added; the two query strings are set at the end. Called once, from
    ''' the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        Dim mFlds As SAFTypeLibNET.ISAFFields
        Dim nFld As SAFTypeLibNET.ISAFField

        mFlds = mData.Fields
        ' Clearing first means the field list consists solely of the definitions added below, in
        ' this order.
        mFlds.Clear()

        '->> Начало на блока със стандартни полета
        nFld = mFlds.newField
        ' ID is the column that most child links below match against (LinkProperty.Value "ID") and
        ' the one OnDelete uses in its CADocRow query.
        With nFld
            .Name = "ID"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Zero-length values are allowed here, yet Update turns an empty PartnerName on a new
            ' record into a single space before DocUpdate runs.
            .Name = "PARTNERNAME"
            .FType = SAFDT_STRING
            .Size = 127
            .Attributes(SAFFA_ALLOWZEROLENGTH) = True
            .Attributes(SAFFA_NOSAVETOLIB) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "PARTNERADDR"
            .FType = SAFDT_STRING
            .Size = 127
            .Attributes(SAFFA_ALLOWZEROLENGTH) = True
            .Attributes(SAFFA_NOSAVETOLIB) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Unlike the neighbouring string fields, FILESOURCE is 512 long, does not allow zero
            ' length and is not marked copyable.
            .Name = "FILESOURCE"
            .FType = SAFDT_STRING
            .Size = 512
            .Attributes(SAFFA_NOSAVETOLIB) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DELIVERYDATE"
            .FType = SAFDT_DATE
            .Attributes(SAFFA_NOSAVETOLIB) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "COMPANYNAME"
            .FType = SAFDT_STRING
            .Size = 127
            .Attributes(SAFFA_ALLOWZEROLENGTH) = True
            .Attributes(SAFFA_NOSAVETOLIB) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "COMPANYADDR"
            .FType = SAFDT_STRING
            .Size = 127
            .Attributes(SAFFA_ALLOWZEROLENGTH) = True
            .Attributes(SAFFA_NOSAVETOLIB) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' System flags column typed with SAFDataType.SAFFlags; like ID and TS it is not-null
            ' and copyable but lacks the NOSAVETOLIB flag the descriptive fields carry.
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Not-null date column that, like SYS_FLAGS, is defined without NOSAVETOLIB.
            .Name = "TS"
            .FType = SAFDT_DATE
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' First of three currency totals (plain, BASE and REF) that share the same attribute
            ' set; the TAXAMOUNT and APPROXDIFFERENCE fields below follow the same three-way
            ' pattern.
            .Name = "TOTALAMOUNT"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "TAXAMOUNT"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "TAXAMOUNTREF"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' SOURCEDOCNO is one of the string fields given a normal index, alongside REFERENCENO,
            ' DOCNAME and REFTYPE.
            .Name = "SOURCEDOCNO"
            .FType = SAFDT_STRING
            .Size = 127
            .Attributes(SAFFA_ALLOWZEROLENGTH) = True
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' The R-prefixed exchange rates are not-null and lack NOSAVETOLIB, whereas
            ' EXCHANGERATEREF and EXCHANGERATE further down are nullable and carry NOSAVETOLIB.
            .Name = "REXCHANGERATEREF"
            .FType = SAFDT_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "REXCHANGERATE"
            .FType = SAFDT_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "REFERENCENO"
            .FType = SAFDT_STRING
            .Size = 20
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "PROMPTDATE"
            .FType = SAFDT_DATE
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.SAFPercent
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Logical flags from here to GROSS_NET share the NOSAVETOLIB plus CANCOPY pair;
            ' ISCERTIFIED additionally sets the result-field attribute.
            .Name = "ISCHANGED"
            .FType = SAFDT_LOGICAL
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' OnDelete reads this flag and refuses deletion when it is true.
            .Name = "ISCERTIFIED"
            .Attributes(SAFFA_RESULTFIELD) = True
            .FType = SAFDT_LOGICAL
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "ISAPPROXIMATED"
            .FType = SAFDT_LOGICAL
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GROSS_NET"
            .FType = SAFDT_LOGICAL
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "EXTERNALID"
            .FType = SAFDT_STRING
            .Size = 127
            .Attributes(SAFFA_ALLOWZEROLENGTH) = True
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "EXPLANATION"
            .FType = SAFDT_TEXT
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "EXCHANGERATEREF"
            .FType = SAFDT_DOUBLE
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "EXCHANGERATE"
            .FType = SAFDT_DOUBLE
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' One-character state code; DEALSTATE is defined the same way, while BOOKSTATE below
            ' allows two characters.
            .Name = "DOCSTATE"
            .FType = SAFDT_STRING
            .Size = 1
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DOCNO"
            .FType = SAFDT_LONG
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Holds the type name written by OnAddNew and matched by the select query's
            ' DocName='CDMovement' filter; 20 characters leave room for the 10 of "CDMovement".
            .Name = "DOCNAME"
            .FType = SAFDT_STRING
            .Size = 20
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Not-null and indexed; Update fills it with a new GUID string whenever it is empty
            ' before mData.Update.
            .Name = "DOCGUID"
            .FType = SAFDT_GUID
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DOCDATE"
            .FType = SAFDT_DATE
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DESCRIPTION"
            .FType = SAFDT_TEXT
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DEALSTATE"
            .FType = SAFDT_STRING
            .Size = 1
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DEALDATE"
            .FType = SAFDT_DATE
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' New records start with "N" through DefaultValue; the size of 2 allows codes one
            ' character longer than DOCSTATE and DEALSTATE.
            .Name = "BOOKSTATE"
            .FType = SAFDT_STRING
            .Size = 2
            .DefaultValue = "N"
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDT_CURRENCY
            .Attributes(SAFFA_NOSAVETOLIB) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' IDSDINVOICE, IDPDINVOICE and IDGRARTICLE are the three columns the
            ' SafObjectClusteredDef attribute declares as separate indexes.
            .Name = "IDSDINVOICE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDPDINVOICE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' The payment, delivery and contact-person keys are foreign keys without an index,
            ' unlike the invoice and article keys around them.
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRARTICLE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' IDREF is the value the GDOCUMENT, CADOCROW and GDPROMPTDATE links match against,
            ' rather than ID.
            .Name = "IDREF"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            ' IDREF is the only field with SAFIDX_PRIMARY, and SafObjectClusteredDef names it as
            ' both primary and clustered key.
            .IndexType = SAFIDX_PRIMARY
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Links the GDOCUMENT record whose ID equals this record's IDREF; it is marked as a
            ' link child field and, with GDOCUMENT below, JOURNALENTRY is the only other link that
            ' also carries LF_AUTOINSERT.
            .Name = "GDOCUMENT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_LINKCHILDFIELD) = True
            .LinkAttributes = LF_AUTOINSERT + LF_AUTOUPDATE + LF_LINKLEFT
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDREF"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Row collection of CADOCROW records whose IDCADOCUMENT equals IDREF; the same table
            ' is checked by OnDelete and listed first in SAFDependencies.
            .Name = "CADOCROW"
            .FType = SAFDT_OBJECT
            .LinkObject = "CADOCROW"
            .LinkAttributes = LF_AUTOUPDATE + LF_SIMPLEQUERY + LF_LINKLEFT
            .LinkQuery = "IDCADOCUMENT=<?>"
            .LinkProperty.Name = "IDCADOCUMENT"
            .LinkProperty.Value = "IDREF"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Invoice links match the target's IDREF column, not its ID, against this record's
            ' IDSDINVOICE or IDPDINVOICE.
            .Name = "SDINVOICE"
            .FType = SAFDT_OBJECT
            .LinkObject = "SDINVOICE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "IDREF=<?>"
            .LinkProperty.Name = "IDREF"
            .LinkProperty.Value = "IDSDINVOICE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "PDINVOICE"
            .FType = SAFDT_OBJECT
            .LinkObject = "PDINVOICE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "IDREF=<?>"
            .LinkProperty.Name = "IDREF"
            .LinkProperty.Value = "IDPDINVOICE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Read-only lookup pattern used by most object fields from here on: the linked
            ' object's ID is matched to the ID foreign key named in LinkProperty.Value on this
            ' record.
            .Name = "GRTERMPAYMENT"
            .FType = SAFDT_OBJECT
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRTERMPAYMENT"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRTERMDELIVERY"
            .FType = SAFDT_OBJECT
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRTERMDELIVERY"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Like CADOCROW, prompt-date rows are keyed by IDCADOCUMENT against IDREF and
            ' auto-updated, and the same column appears for GDPromptDate in SAFDependencies.
            .Name = "GDPROMPTDATE"
            .FType = SAFDT_OBJECT
            .LinkObject = "GDPROMPTDATE"
            .LinkAttributes = LF_SIMPLEQUERY + LF_AUTOUPDATE
            .LinkQuery = "IDCADOCUMENT=<?>"
            .LinkProperty.Name = "IDCADOCUMENT"
            .LinkProperty.Value = "IDREF"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDT_OBJECT
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRCOMPCONTPERSON"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRARTICLE"
            .FType = SAFDT_OBJECT
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRARTICLE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Bank-account, series and type keys are not-null copyable foreign keys, each paired
            ' with a read-only object field further down.
            .Name = "IDPARTNERBACC"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDOWNERBACC"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRDOCSERIES"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRDOCTYPE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Ten register keys, IDGAREGISTER1 to 5 and IDGBREGISTER1 to 5, share one definition
            ' and map one-to-one onto the GAREGISTERn and GBREGISTERn links below.
            .Name = "IDGAREGISTER1"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGAREGISTER2"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGAREGISTER3"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGAREGISTER4"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGAREGISTER5"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGBREGISTER1"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGBREGISTER2"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGBREGISTER3"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGBREGISTER4"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGBREGISTER5"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDDRSTORE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRPROJECT"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRTAX"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRCURRENCY"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDSAFUSER"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDOWNER"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDPARTNER"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGRCOMPANY"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDWORKER"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDEREMPLOYEE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDGDCONTRACT"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDSAFFILE"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "IDBRACCOUNT"
            .FType = SAFDT_LONG
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(SAFFA_CANCOPY) = True
            .IndexType = SAFIDX_NORMAL
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' OnAddNew writes "CADocument" here; the field is not-null, marked as a foreign key,
            ' indexed and 30 characters long.
            .Name = "REFTYPE"
            .FType = SAFDT_STRING
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = SAFIDX_NORMAL
            .Attributes(SAFFA_CANCOPY) = True
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Collects VDVOUCHERROW rows whose IDSOURCEDOC equals this record's ID;
            ' SAFDependencies lists VDVoucherRow with the same column and a True third value.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDSOURCEDOC=<?>"
            .LinkProperty.Name = "IDSOURCEDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' PARTNERBACC and OWNERBACC both read GRBANKACCOUNT, differing only in which of
            ' IDPARTNERBACC or IDOWNERBACC supplies the ID.
            .Name = "PARTNERBACC"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDPARTNERBACC"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "OWNERBACC"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDOWNERBACC"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRDOCSERIES"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRDOCSERIES"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRDOCTYPE"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRDOCTYPE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Comment rows keyed by IDGDOCUMENT against ID, auto-updated with the document; GDTAX
            ' below uses the same pairing.
            .Name = "GRCOMMENT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LF_AUTOUPDATE + LF_SIMPLEQUERY
            .LinkQuery = "IDGDOCUMENT=<?>"
            .LinkProperty.Name = "IDGDOCUMENT"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        ' PREVDOCREL and NEXTDOCREL both read GDOCREL, one by IDPREVDOC and one by IDNEXTDOC,
        ' matching the two GDocRel rows in SAFDependencies.
        nFld = mFlds.newField
        With nFld
            .Name = "PREVDOCREL"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LF_AUTOUPDATE + LF_SIMPLEQUERY
            .LinkQuery = "IDPREVDOC=<?>"
            .LinkProperty.Name = "IDPREVDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "NEXTDOCREL"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LF_AUTOUPDATE + LF_SIMPLEQUERY
            .LinkQuery = "IDNEXTDOC=<?>"
            .LinkProperty.Name = "IDNEXTDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GDTAX"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LF_AUTOUPDATE + LF_SIMPLEQUERY
            .LinkQuery = "IDGDOCUMENT=<?>"
            .LinkProperty.Name = "IDGDOCUMENT"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Booking records keyed by IDDOC against ID; this link both auto-inserts and
            ' auto-updates.
            .Name = "JOURNALENTRY"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = LF_AUTOINSERT + LF_AUTOUPDATE
            .LinkQuery = "IDDOC=<?>"
            .LinkProperty.Name = "IDDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' Five identical read-only register links, each resolving its own IDGAREGISTERn;
            ' GBREGISTER1 to 5 repeat the scheme for the B registers.
            .Name = "GAREGISTER1"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGAREGISTER1"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GAREGISTER2"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGAREGISTER2"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GAREGISTER3"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGAREGISTER3"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GAREGISTER4"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGAREGISTER4"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GAREGISTER5"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGAREGISTER5"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GBREGISTER1"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGBREGISTER1"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GBREGISTER2"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGBREGISTER2"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GBREGISTER3"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGBREGISTER3"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GBREGISTER4"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGBREGISTER4"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GBREGISTER5"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGBREGISTER5"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DRSTORE"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDDRSTORE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRDEPARTMENT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRDEPARTMENT"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRPROJECT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRPROJECT"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRTAX"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRTAX"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRCURRENCY"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRCURRENCY"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "SAFUSER"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDSAFUSER"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' OWNER, PARTNER and GRCOMPANY all read GRCOMPANY, each through a different key:
            ' IDOWNER, IDPARTNER and IDGRCOMPANY.
            .Name = "OWNER"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDOWNER"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "PARTNER"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDPARTNER"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GRCOMPANY"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGRCOMPANY"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' WORKER and EREMPLOYEE both resolve to EREMPLOYEE, through IDWORKER and IDEREMPLOYEE
            ' respectively.
            .Name = "WORKER"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDWORKER"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "EREMPLOYEE"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDEREMPLOYEE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' BDBOOKINGO rows whose IDSOURCEDOC equals ID; SAFDependencies lists BDBookingO on
            ' that column with a True third value.
            .Name = "BDBOOKINGORDER"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDSOURCEDOC=<?>"
            .LinkProperty.Name = "IDSOURCEDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' BTBOOKING rows keyed by IDDOC, queried simply and auto-updated, unlike JOURNALENTRY
            ' which also auto-inserts.
            .Name = "TJOURNALENTRY"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LF_SIMPLEQUERY + LF_AUTOUPDATE
            .LinkQuery = "IDDOC=<?>"
            .LinkProperty.Name = "IDDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' SAFBTRANSACTION is linked twice, by IDSOURCEDOC here and by IDGDOCUMENT next,
            ' matching the two SAFBTransaction rows in SAFDependencies.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDSOURCEDOC=<?>"
            .LinkProperty.Name = "IDSOURCEDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "SAFBTRANSACTION"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDGDOCUMENT=<?>"
            .LinkProperty.Name = "IDGDOCUMENT"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "GDCONTRACT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDGDCONTRACT"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' DDSTOREDROW is linked twice: by IDGDOCUMENT with auto-update and left linking, and
            ' as DOCDDSDROW by IDDOC as a plain query.
            .Name = "DDSTOREDROW"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LF_SIMPLEQUERY + LF_AUTOUPDATE + LF_LINKLEFT
            .LinkQuery = "IDGDOCUMENT=<?>"
            .LinkProperty.Name = "IDGDOCUMENT"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DOCDDSDROW"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDDOC=<?>"
            .LinkProperty.Name = "IDDOC"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "SAFFILE"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDSAFFILE"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "SAFNOTEROW"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDGDOCUMENT=<?>"
            .LinkProperty.Name = "IDGDOCUMENT"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            ' GDDRAFT is linked through IDCREATEDDOC1 here and IDCREATEDDOC2 next, mirroring the
            ' two GDDraft dependency rows.
            .Name = "DOC1DRAFT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDCREATEDDOC1=<?>"
            .LinkProperty.Name = "IDCREATEDDOC1"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "DOC2DRAFT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LF_SIMPLEQUERY
            .LinkQuery = "IDCREATEDDOC2=<?>"
            .LinkProperty.Name = "IDCREATEDDOC2"
            .LinkProperty.Value = "ID"
        End With
        mFlds.Add(nFld)

        nFld = mFlds.newField
        With nFld
            .Name = "BRACCOUNT"
            .FType = SAFDT_OBJECT
            .Attributes(SAFFA_CANCOPY) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LF_READONLY
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDBRACCOUNT"
        End With
        mFlds.Add(nFld)

        ' Both queries are set after the field list: the select query attribute limits reads from
        ' CADocument to rows with this type's DocName, while Query names CDMOVEMENT; assigning the
        ' Query property later replaces the second one.
        mData.Attributes(ISAFObjectAttributeEnum.SAFSelectQuery) = "SELECT * FROM CADocument WHERE DocName='CDMovement'"
        mData.Query = "SELECT * FROM CDMOVEMENT"

    End Sub

#End Region

#Region "ISAFObject"

    ''' <summary>
    ''' Type name used by AfterUpdate when it loads a document by ID; it equals the DocName set by
    ''' OnAddNew.
    ''' </summary>
    Public ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "CDMovement"
        End Get
    End Property

    ''' <summary>
    ''' The schema already exists by this point, because InitFields ran when SAFConnect was
    ''' assigned.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' mData.AddNew's result is returned, but OnAddNew writes its two defaults whatever that result
    ''' is.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim lRet As Boolean

        lRet = mData.AddNew
        OnAddNew()
        Return lRet
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' OnDelete raises when the document is certified or has blocking rows, so mData.Delete runs
    ''' only after both checks pass.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        OnDelete()
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Navigation members from here to NextRec pass straight through to mData, which owns the
    ''' current-record position.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ''' <summary>
    ''' Reports mData's record count directly.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The three flags are forwarded unchanged, so their defaults here match what mData receives
    ''' when the caller omits them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' Search text and direction go to mData as given.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Structure changes go directly to mData; InitFields is not run again afterwards.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Row extraction is handled wholly by mData, including the -1 default for the row count.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns mData's field collection, the one InitFields cleared and populated.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData; writes distinguish object references from plain values and
    ''' handle dotted paths that reach into a linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Object references other than strings are assigned through the Field property;
            ' strings and value types go through let_Field or the dotted branch below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dot marks a path into a linked object field; the binary comparison method is
                ' given explicitly instead of the Text default set at the top of the file.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' SAFObjectSplitFields is set before the linked value is written, and only on
                    ' this dotted path.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)

                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim lObj As ISAFObject

                    ' Only the first dot splits. Example: "GDOCUMENT.X" has its dot at position
                    ' 10, Left takes "GDOCUMENT" and Mid from 11 gives "X"; any further dots stay
                    ' in the part handed to the linked object.
                    lObj = mData.Field(Left(pIndex, pos - 1))
                    lObj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    ' Plain field names are written with let_Field on mData.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order and Filter are stored and read on mData only.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading returns mData's query, initially "SELECT * FROM CDMOVEMENT"; assigning replaces it.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF report mData's cursor state.
    ''' </summary>
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Delegates validation to mData and keeps its error text for the SAFErrorDescription
    ''' attribute.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim lRet As Boolean

            ' The error text is copied only when validation fails. A later successful check leaves
            ' the previous message in place for SAFErrorDescription.
            lRet = mData.IsValid
            If Not lRet Then mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)) : Return False
            ' After the failure check lRet is True, so both an EOF position and a current record
            ' report valid.
            If mData.EOF Then
                Return True
            End If
            Return lRet
        End Get
    End Property

    ''' <summary>
    ''' Bookmarks are owned by mData; values pass through in both directions without change.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' A few attribute codes are answered here and all others are read from mData; writes always go
    ''' to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim ldepends(,) As Object
            Dim lparams As ISAFParams
            Select Case index
                ' A new parameter set is built on each read: three indexes named
                ' I_CDMovement_<column>, each with its column in "Field_1", plus IDREF as both
                ' clustered and primary key.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    lparams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lparams, "I_CDMovement_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    ParamsValue(lparams, "I_CDMovement_IDPDINVOICE", "Field_1") = "IDPDINVOICE"
                    ParamsValue(lparams, "I_CDMovement_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(lparams, "Clustered") = "IDREF"
                    ParamsValue(lparams, "Primary") = "IDREF"
                    Return lparams
                Case ISAFObjectAttributeEnum.SAFDependencies
                    ' ReDim (37, 2) gives 38 rows of three columns: table name, linking column,
                    ' and a boolean that is True only for VDVoucherRow, BDBookingO and DOPosition.
                    ReDim ldepends(37, 2)
                    ldepends(0, 0) = "CADocRow" : ldepends(0, 1) = "IDCADOCUMENT" : ldepends(0, 2) = False
                    ldepends(1, 0) = "GDPromptDate" : ldepends(1, 1) = "IDCADOCUMENT" : ldepends(1, 2) = False
                    ldepends(2, 0) = "CPMovementRow" : ldepends(2, 1) = "IDCADOCUMENT" : ldepends(2, 2) = False
                    ldepends(3, 0) = "VDVoucherRow" : ldepends(3, 1) = "IDSOURCEDOC" : ldepends(3, 2) = True
                    ldepends(4, 0) = "GRComment" : ldepends(4, 1) = "IDGDOCUMENT" : ldepends(4, 2) = False
                    ldepends(5, 0) = "GDocRel" : ldepends(5, 1) = "IDPREVDOC" : ldepends(5, 2) = False
                    ldepends(6, 0) = "GDocRel" : ldepends(6, 1) = "IDNEXTDOC" : ldepends(6, 2) = False
                    ldepends(7, 0) = "GDTax" : ldepends(7, 1) = "IDGDOCUMENT" : ldepends(7, 2) = False
                    ldepends(8, 0) = "BBooking" : ldepends(8, 1) = "IDDOC" : ldepends(8, 2) = False
                    ldepends(9, 0) = "BDBookingO" : ldepends(9, 1) = "IDSOURCEDOC" : ldepends(9, 2) = True
                    ldepends(10, 0) = "BTBooking" : ldepends(10, 1) = "IDDOC" : ldepends(10, 2) = False
                    ldepends(11, 0) = "BPBookingRow" : ldepends(11, 1) = "IDDOC" : ldepends(11, 2) = False
                    ldepends(12, 0) = "BPDaybookRow" : ldepends(12, 1) = "IDGDOCUMENT" : ldepends(12, 2) = False
                    ldepends(13, 0) = "VPBalanceVoucher" : ldepends(13, 1) = "IDGDOCUMENT" : ldepends(13, 2) = False
                    ldepends(14, 0) = "VPBalanceDoc" : ldepends(14, 1) = "IDGDOCUMENT" : ldepends(14, 2) = False
                    ldepends(15, 0) = "VPIBalanceRow" : ldepends(15, 1) = "IDGDOCUMENT" : ldepends(15, 2) = False
                    ldepends(16, 0) = "VPIBalanceDoc" : ldepends(16, 1) = "IDGDOCUMENT" : ldepends(16, 2) = False
                    ldepends(17, 0) = "VPIBalanceDoc" : ldepends(17, 1) = "IDSOURCEDOC" : ldepends(17, 2) = False
                    ldepends(18, 0) = "VPIBalanceDoc" : ldepends(18, 1) = "IDSDINVOICE" : ldepends(18, 2) = False
                    ldepends(19, 0) = "VPIMadeOutVoucher" : ldepends(19, 1) = "IDGDOCUMENT" : ldepends(19, 2) = False
                    ldepends(20, 0) = "VPIMadeOutDoc" : ldepends(20, 1) = "IDGDOCUMENT" : ldepends(20, 2) = False
                    ldepends(21, 0) = "VPIMadeOutPenalty" : ldepends(21, 1) = "IDGDOCUMENT" : ldepends(21, 2) = False
                    ldepends(22, 0) = "VPFlowRow" : ldepends(22, 1) = "IDGDOCUMENT" : ldepends(22, 2) = False
                    ldepends(23, 0) = "VPFlowDoc" : ldepends(23, 1) = "IDGDOCUMENT" : ldepends(23, 2) = False
                    ldepends(24, 0) = "VPSettlVoucher" : ldepends(24, 1) = "IDGDOCUMENT" : ldepends(24, 2) = False
                    ldepends(25, 0) = "VPSettlDoc" : ldepends(25, 1) = "IDGDOCUMENT" : ldepends(25, 2) = False
                    ldepends(26, 0) = "SAFBTransaction" : ldepends(26, 1) = "IDSOURCEDOC" : ldepends(26, 2) = False
                    ldepends(27, 0) = "SAFBTransaction" : ldepends(27, 1) = "IDGDOCUMENT" : ldepends(27, 2) = False
                    ldepends(28, 0) = "VPTelebankRow" : ldepends(28, 1) = "IDGDOCUMENT" : ldepends(28, 2) = False
                    ldepends(29, 0) = "DOPosition" : ldepends(29, 1) = "IDGDOCUMENT" : ldepends(29, 2) = True
                    ldepends(30, 0) = "DDStoreDRow" : ldepends(30, 1) = "IDGDOCUMENT" : ldepends(30, 2) = False
                    ldepends(31, 0) = "DDStoreDRow" : ldepends(31, 1) = "IDDOC" : ldepends(31, 2) = False
                    ldepends(32, 0) = "SAFNoteRow" : ldepends(32, 1) = "IDGDOCUMENT" : ldepends(32, 2) = False
                    ldepends(33, 0) = "SAFNote" : ldepends(33, 1) = "IDGDOCUMENT" : ldepends(33, 2) = False
                    ldepends(34, 0) = "GDDraft" : ldepends(34, 1) = "IDCREATEDDOC1" : ldepends(34, 2) = False
                    ldepends(35, 0) = "GDDraft" : ldepends(35, 1) = "IDCREATEDDOC2" : ldepends(35, 2) = False
                    ldepends(36, 0) = "BPGLedgerRow" : ldepends(36, 1) = "IDGDOCUMENT" : ldepends(36, 2) = False
                    ldepends(37, 0) = "VPIKMDInf" : ldepends(37, 1) = "IDGDOCUMENT" : ldepends(37, 2) = False
                    Return ldepends
                ' Returns the text IsValid stored on its last failed validation, not mData's
                ' current attribute value.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Help and no-default-edit both answer False here, so mData's values for these
                ' codes are never consulted.
                Case SAFOA_HASHELP
                    Return False
                Case SAFOA_NODEFAULTEDIT
                    Return False
                ' Location is a fixed hexadecimal value returned without consulting mData.
                Case SAFOA_LOCATION
                    Return &HBF1
            End Select
            ' Any code not listed above is answered by mData.
            Return mData.Attributes(index)
        End Get
        Set(value As Object)
            ' Same split as the Field setter: non-string object references through Attributes,
            ' everything else through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag values are stored on mData, not on this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be assigned before any other member is used, since that first assignment is what
    ''' creates mData.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            ' Only the first assignment creates and configures mData; a later assignment replaces
            ' mSAFConnect alone, and mData keeps the connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' mData's Parent is set to this wrapper before its connection is set and the
                ' schema is built.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parent is held only in mParent; mData's Parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
