' Implements the COM-visible CDRebuilding document object by wrapping an inner ISAFObject and
' forwarding navigation, field access and most attributes to it. SAFConnect must be set first: it
' creates the inner object, points that object's Parent back at this wrapper and builds the field
' and link schema, so other members meet a Nothing reference before that. AddNew stamps DocName
' and REFTYPE. Delete refuses certified documents or asset rows with later entries. Update routes
' the record through GDocument's DocUpdate before saving. Execute dispatches AfterUpdate and
' CreatePDInvoice, and AfterUpdate may offer through a callback to recreate a following PDInvoice.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The class exposes no generated class interface (ClassInterfaceType.None), so COM clients reach
''' it only through ISAFObject, which is marked as the default interface. The ProgId is the name a
''' late-bound host uses to create it. Every ISAFObject member is implemented as Private, so .NET
''' callers holding a CDRebuilding reference see only the Public AfterUpdate and CreatePDInvoice,
''' and must cast to ISAFObject for everything else.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("CDRebuilding_NET.CDRebuilding")> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class CDRebuilding
	Implements ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property. It supplies the translations, object
    ''' creation, ad hoc queries, user options and current UserID that the document rules use. It is
    ''' Nothing until SAFConnect is assigned, so OnDelete, Update, AfterUpdate, CreatePDInvoice,
    ''' Execute without params and the SafObjectClusteredDef attribute all need it set first.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner object that does the real record work; nearly every ISAFObject member here is a
	''' one-line forward to it. It is created on the first SAFConnect assignment and not replaced
	''' afterwards, so the schema from InitFields, and any Query, Filter or Order later set on it,
	''' stay for the life of this wrapper.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Host-assigned parent, only stored and returned by the Parent property; nothing else in this
	''' class reads it. It is distinct from mData.Parent, which the SAFConnect setter points at this
	''' wrapper itself.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Holds the text of the last failed IsValid check and is returned for SAFErrorDescription.
	''' </summary>
	Private mErrorDescription As String = ""

    'Event handlers
    '==========================================================================================================================
    Private Sub OnAddNew()
        ' Runs right after mData.AddNew, so these values land on the freshly added row. The
        ' DocName value is the one the SAFSelectQuery filter (DocName='CDRebuilding') selects on,
        ' which keeps rows created here inside that query. REFTYPE gets the fixed text CADocument,
        ' which fits the 30-character field defined in InitFields.
        mData("DocName") = "CDRebuilding"
        mData("REFTYPE") = "CADocument"
    End Sub
    '==========================================================================================================================
    Private Sub OnDelete()
        ' Delete guard, called by Delete before mData.Delete. It signals refusal only by raising,
        ' and a raised error leaves Delete before the inner delete and its cascading links
        ' (CADOCROW, GDOCUMENT and the others flagged SAFDeleteCascade) can run. Two checks run in
        ' order: the certified flag, which needs no query, then a query for asset rows that later
        ' entries depend on.
        Dim lCADocRows As SAFTypeLibNET.ISAFObject

        ' ISCertified is read from the current record as a Boolean. A True value refuses deletion
        ' with the translated Err_DeleteCertifiedDoc text, and the CADocRow query below is never
        ' issued.
        If mData("ISCertified") Then
            ' Err.Raise called with only a number takes Source and Description from the values
            ' already on Err, so the order matters: Clear removes leftovers from earlier errors,
            ' then Source and Description are filled, then Raise throws with them.
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 612)
        End If

        ' Returns at most one of this document's CADocRow rows that has something after it:
        ' another CADocRow for the same IDCRCapitalAssets that is later, or any CDAmortizing row
        ' dated on or after it. Date ties are broken by ID: a row with ID 10 is followed by a
        ' same-asset row with the same DocDate and ID 12, but not by one with ID 8. The
        ' CDAmortizing test has no asset condition, so any amortizing entry on or after the row's
        ' date blocks deletion. The document ID is concatenated into the SQL text.
        lCADocRows = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID FROM CADocRow A WHERE A.IDCADocument=" & CStr(mData("ID")) & " AND (EXISTS(SELECT * FROM CADocRow X WHERE A.IDCRCapitalAssets=X.IDCRCapitalAssets AND (X.DocDate>A.DocDate OR (X.ID>A.ID AND X.DocDate=A.DocDate))) OR EXISTS(SELECT * FROM CDAmortizing X WHERE X.DocDate>=A.DocDate))", "", "", "", SAFRecordSetType.SAFForwardOnly)
        ' Only existence matters, so TOP 1 and a forward-only recordset suffice: a non-empty
        ' result means at least one row would lose entries that come after it.
        If Not lCADocRows.EOF Then
            ' The recordset reference is dropped before raising because Err.Raise leaves the
            ' method and the release after the If would not be reached.
            lCADocRows = Nothing

            Err.Clear()
            Err.Source = "SAFServer"
            ' The message joins two translations with a space: the generic linked-document text
            ' and the translated name of the CADocRow object, so the user sees which kind of
            ' record blocks the delete. This refusal raises a different error number from the
            ' certified case, so callers can tell the two apart.
            Err.Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & mSAFConnect.Parent.Translate("CADocRow", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 525)
        End If

        ' Reached only when no blocking row was found; OnDelete then returns normally and Delete
        ' goes on to mData.Delete.
        lCADocRows = Nothing
    End Sub
    '==========================================================================================================================
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ' Saves the record in three steps: a new record gets a non-empty PartnerName, the record
        ' is passed to GDocument's DocUpdate as "DocObj", and only if that succeeds is a missing
        ' DocGUID generated and mData.Update called. The Boolean result is either False from a
        ' failed DocUpdate or whatever mData.Update returns.
        Dim lGDocument As SAFTypeLibNET.ISAFObject, lParams As SAFParamsTypeLib.ISAFParams
        Dim lIsNew As Boolean

        ' The new-record flag is read before any field is changed, so the PartnerName default
        ' below applies only to rows added since the last save and not to edits of existing rows.
        lIsNew = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFIsNew)
        If lIsNew Then
            ' An empty PartnerName on a new record becomes a single space, so DocUpdate and the
            ' save receive a non-empty value. A name already filled in, even one holding only
            ' spaces, is kept as it is.
            If CStr(mData("PartnerName")) = "" Then
                mData("PartnerName") = " "
            End If
        End If

        ' A fresh GDocument object carries the shared document logic; this record is handed to it
        ' in the "DocObj" parameter of a new params object.
        lGDocument = mSAFConnect.Parent.NewObject("GDocument")

        lParams = mSAFConnect.Parent.newISAFParams
        SAFServFunctions.ParamsValue(lParams, "DocObj") = mData

        ' When DocUpdate reports failure, the pending edits on mData are cancelled through this
        ' class's own CancelUpdate, the SAFFlagNotValid attribute is cleared, and False is
        ' returned at once, skipping both the GUID step and mData.Update.
        If Not lGDocument.Execute("DocUpdate", lParams) Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFFlagNotValid) = False
            ISAFObject_Update = False
            Exit Function
        End If
        lParams = Nothing

        lGDocument = Nothing

        ' The GUID is created only after DocUpdate succeeded and only when the field is empty, so
        ' an existing DocGUID is not replaced on later saves. Guid.ToString produces the
        ' 36-character hyphenated form, 32 hex digits plus 4 hyphens, which is what goes into the
        ' SAFGUID field.
        If CStr(mData("DocGUID")) = "" Then
            mData("DocGUID") = System.Guid.NewGuid.ToString
        End If

        ' The final result is mData's own Update result; a False here comes after DocUpdate has
        ' already run for the record.
        ISAFObject_Update = mData.Update

    End Function
    '==========================================================================================================================
    Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        ' Post-save hook reached through Execute("AfterUpdate") or called directly. It fills in a
        ' missing "DocObj", runs GDocument's AfterUpdate with the same params, then, only when the
        ' caller supplied a "CallBack", looks for a PDInvoice that follows this document and may
        ' recreate it. It never assigns a return value, so callers, Execute included, receive
        ' Nothing.
        Dim lID As Integer, lDocObj As SAFTypeLibNET.ISAFObject
        Dim lCallBack As SAFTypeLibNET.ISAFCallback
        Dim lGDocument As SAFTypeLibNET.ISAFObject, lRSet As SAFTypeLibNET.ISAFObject

        ' Reading "DocObj" is wrapped in Resume Next, so any error while reading it leaves lDocObj
        ' as Nothing instead of raising. Normal error handling is switched back on right after, so
        ' later failures still raise.
        On Error Resume Next
        lDocObj = SAFServFunctions.ParamsValue(pParams, "DocObj")
        On Error GoTo 0

        ' CallBack is optional and checked with Exists first. Its presence is the only switch for
        ' the invoice-recreation step below, so callers that omit it get only the GDocument
        ' AfterUpdate call.
        If pParams.Exists("CallBack") Then
            lCallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If

        ' ID is read with the extra argument 1, the same form Execute uses when it stores pID into
        ' freshly created params, so an ID passed to Execute as pID is found here.
        lID = SAFServFunctions.ParamsValue(pParams, "ID", 1)

        ' Without a supplied record, one is loaded by ID, using this class's SAFType as the object
        ' name and a filter such as "ID=42" for ID 42, and stored into pParams under "DocObj" so
        ' GDocument's AfterUpdate receives it. lDocObj itself stays Nothing; only the params entry
        ' is filled.
        If lDocObj Is Nothing Then
            SAFServFunctions.ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(Me.SAFType, "", "ID=" & CStr(lID), "", SAFRecordSetType.SAFUserOnline)
        End If

        lGDocument = mSAFConnect.Parent.NewObject("GDocument")

        ' GDocument's AfterUpdate runs with the same params object, including any DocObj just
        ' added. Its return value is not checked, so the PDInvoice step below runs whatever it
        ' reports.
        lGDocument.Execute("AfterUpdate", pParams)

        If Not lCallBack Is Nothing Then
            ' This finds a PDInvoice that follows this one through GDocRel, with this ID as
            ' IDPrevDoc. Because of TOP 1, only one such document is examined even when several
            ' exist.
            lRSet = mSAFConnect.Parent.InitObject("SELECT TOP 1 D.ID, D.IDGRCompany, D.IDPartner, D.IsCertified FROM GDocument D INNER JOIN GDocRel REL ON D.ID=REL.IDNextDoc WHERE REL.NextDocName=N'PDInvoice' AND REL.IDPrevDoc=" & CStr(lID), "", "", "", SAFRecordSetType.SAFNonUpdateable)
            ' An empty result means no PDInvoice follows this document through GDocRel, and
            ' nothing more happens.
            If Not lRSet.EOF Then

                ' A found invoice leads to one of three outcomes. A certified invoice only
                ' produces a warning. Otherwise the AskDocRel user option in the CDRebuilding
                ' section decides: an empty value means ask with a Yes/No box, "AlwaysYes" means
                ' recreate without asking, and any other value means do nothing. Option Compare
                ' Text makes the "AlwaysYes" match case-insensitive. The option is read a second
                ' time when the empty-value test fails.
                If lRSet("ISCertified") Then
                    ' The warning goes through the callback for the current UserID with an OK
                    ' button and an exclamation icon; the invoice is left as it is.
                    Call lCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_IsCertified", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.SAFOKOnly + SAFMsgBoxStyle.SAFExclamation)

                ElseIf CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "CDRebuilding", "AskDocRel", "", False)) = "" Then
                    ' Przed zapytaniem posprawdzamy ustawienia userow czy nie powtarzac zapytania
                    If lCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_RecreateInvoice", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault), SAFMsgBoxStyle.SAFYesNo + SAFMsgBoxStyle.SAFQuestion + SAFMsgBoxStyle.SAFDefaultButton2) = SAFTypeLibNET.SAFMsgBoxResult.SAFYes Then
                        ' Reached only when the user picks Yes in a box whose default is the
                        ' second button, No. NoUI is put into the shared params before
                        ' CreatePDInvoice, which passes the same params object on to GDocument's
                        ' CreateDocument.
                        SAFServFunctions.ParamsValue(pParams, "NoUI") = True
                        CreatePDInvoice(pParams)
                    End If

                ElseIf CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "CDRebuilding", "AskDocRel", "", False)) = "AlwaysYes" Then
                    ' The AlwaysYes option takes the same path as a Yes answer, setting NoUI and
                    ' creating the invoice, but no box is shown.
                    SAFServFunctions.ParamsValue(pParams, "NoUI") = True
                    CreatePDInvoice(pParams)
                End If
            End If
            ' The recordset reference is released inside the CallBack branch because that is the
            ' only place it is created.
            lRSet = Nothing
        End If

        lGDocument = Nothing

    End Function
    '==========================================================================================================================
    Public Function CreatePDInvoice(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        Dim lGDocument As ISAFObject

        ' Asks GDocument to create a PDInvoice from this document type using the params passed in.
        ' "SourceDoc" and "TargetDoc" are written into those params, overwriting entries of the
        ' same names. Everything else already there travels with it, such as ID, DocObj and, when
        ' called from AfterUpdate, NoUI.
        lGDocument = mSAFConnect.Parent.NewObject("GDocument")
        SAFServFunctions.ParamsValue(pParams, "SourceDoc") = "CDRebuilding"
        SAFServFunctions.ParamsValue(pParams, "TargetDoc") = "PDInvoice"
        ' The result of CreateDocument is discarded and the function assigns no return value, so
        ' Execute("CreatePDInvoice") returns Nothing whether or not the invoice was created.
        lGDocument.Execute("CreateDocument", pParams)
        lGDocument = Nothing

    End Function
    '==========================================================================================================================
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute

        ' general implementation
        If params Is Nothing Then
            ' New params are created only when none were passed. pID is applied only in that case
            ' and only when it is non-zero, since an Integer used as a condition is True for any
            ' non-zero value. For example, Execute("AfterUpdate", Nothing, 42) gets new params
            ' with ID 42, while Execute("AfterUpdate", p, 42) uses p as given and does not add 42.
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If

        ' Under Option Compare Text the names match case-insensitively, so "afterupdate" also
        ' reaches AfterUpdate. Only two names are handled here. Every other name goes, with the
        ' possibly new params, to mData.Execute, whose result is returned unchanged.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)

            Case "CreatePDInvoice"
                Return CreatePDInvoice(params)

            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function
    '==========================================================================================================================
    Private Sub InitFields()
        ' Builds the field list of mData in three parts: plain data columns, each with a type, an
        ' optional size and attribute flags; SAFObject link fields that describe how related
        ' records are reached; and finally the select and base queries. It runs from the
        ' SAFConnect setter right after mData is created.
        Dim lField As SAFTypeLibNET.ISAFField
        Dim lFields As SAFTypeLibNET.ISAFFields

        lFields = mData.Fields

        ' Clearing first means a repeated call rebuilds the list rather than appending a second
        ' copy of every field.
        lFields.Clear()

        'ID (Long)
        lField = lFields.newField
        ' ID carries no SAFFlagIsUpdateable, unlike the data fields. It is still the value that
        ' the ID-keyed link fields (GRCOMMENT, PREVDOCREL, NEXTDOCREL and others) use, and it is
        ' what OnDelete and AfterUpdate put into their queries.
        With lField
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'PARTNERNAME WChar(127)
        lField = lFields.newField
        With lField
            ' Update's PartnerName default targets this field. At 127 characters it shares its
            ' size and its searchable and updateable flags with the other name and address fields.
            .Name = "PARTNERNAME"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldSearchable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
        End With
        lFields.Add(lField)

        'PARTNERADDR WChar(127)
        lField = lFields.newField
        With lField
            .Name = "PARTNERADDR"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldSearchable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
        End With
        lFields.Add(lField)

        'FILESOURCE (WChar 512)
        lField = lFields.newField
        With lField
            ' FILESOURCE is the longest text field at 512 characters and, unlike the name fields,
            ' is not marked searchable.
            .Name = "FILESOURCE"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
        End With
        lFields.Add(lField)

        'DELIVERYDATE (Date)
        lField = lFields.newField
        With lField
            .Name = "DELIVERYDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
        End With
        lFields.Add(lField)

        'COMPANYNAME WChar(127)
        lField = lFields.newField
        With lField
            .Name = "COMPANYNAME"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldSearchable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
        End With
        lFields.Add(lField)

        'COMPANYADDR WChar(127)
        lField = lFields.newField
        With lField
            .Name = "COMPANYADDR"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldSearchable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
        End With
        lFields.Add(lField)

        'SYS_FLAGS (Integer)
        lField = lFields.newField
        With lField
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS uses the SAFFlags data type and, like TS below, is not-null but has no
            ' updateable flag.
            .FType = SAFTypeLibNET.SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TS (Date, NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TS"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TOTALAMOUNT (Float NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TOTALAMOUNT"
            ' The amount fields come in groups of three, plain, BASE and REF, for the total, the
            ' tax and the approximation difference. All of them are floats flagged updateable and
            ' not-null.
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TOTALAMOUNTBASE (Float NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TOTALAMOUNTREF (Float NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TOTALAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TAXAMOUNT (Float NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TAXAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TAXAMOUNTBASE (Float NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TAXAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'TAXAMOUNTREF (Float NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "TAXAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'SOURCEDOCNO WChar(127)
        lField = lFields.newField
        With lField
            ' SOURCEDOCNO is one of the simple-indexed text fields. The SafObjectClusteredDef
            ' attribute names only three simple-indexed fields, IDSDINVOICE, IDPDINVOICE and
            ' IDGRARTICLE, and SOURCEDOCNO is not among them.
            .Name = "SOURCEDOCNO"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldSearchable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'REXCHANGERATEREF (Double NOT NULL)
        lField = lFields.newField
        With lField
            ' The two REXCHANGERATE fields are not-null but carry no updateable flag, unlike
            ' EXCHANGERATE and EXCHANGERATEREF further down, which are updateable.
            .Name = "REXCHANGERATEREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'REXCHANGERATE (Double NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "REXCHANGERATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'REFERENCENO ->> (Varchar(20))
        '-----------------------------------------------------------------------------------
        lField = lFields.newField
        With lField
            ' REFERENCENO is limited to 20 characters and simple-indexed.
            .Name = "REFERENCENO"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True

            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)
        '-----------------------------------------------------------------------------------

        'PROMPTDATE (Date NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "PROMPTDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'PENALTYPERCENT (Currency NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "PENALTYPERCENT"
            ' PENALTYPERCENT is the only field of the SAFPercent type.
            .FType = SAFTypeLibNET.SAFDataType.SAFPercent
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'ISCHANGED (Bool NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "ISCHANGED"
            .FType = SAFTypeLibNET.SAFDataType.SAFBool
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'ISCERTIFIED (Bool NOT NULL)
        lField = lFields.newField
        With lField
            ' ISCERTIFIED is the only field flagged SAFFlagFieldCustom. OnDelete reads it to
            ' refuse deleting a certified document, and AfterUpdate's query reads the same column
            ' on the following invoice.
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldCustom) = True
            .FType = SAFTypeLibNET.SAFDataType.SAFBool
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'ISAPPROXIMATED (Bool NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "ISAPPROXIMATED"
            .FType = SAFTypeLibNET.SAFDataType.SAFBool
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'GROSS_NET (Bool NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "GROSS_NET"
            .FType = SAFTypeLibNET.SAFDataType.SAFBool
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'EXTERNALID WChar(127)
        lField = lFields.newField
        With lField
            .Name = "EXTERNALID"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldSearchable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'EXPLANATION Memo
        lField = lFields.newField
        With lField
            .Name = "EXPLANATION"
            .FType = SAFTypeLibNET.SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'EXCHANGERATEREF (Double)
        lField = lFields.newField
        With lField
            .Name = "EXCHANGERATEREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'EXCHANGERATE (Double)
        lField = lFields.newField
        With lField
            .Name = "EXCHANGERATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'DOCSTATE (Char 1)
        lField = lFields.newField
        With lField
            ' DOCSTATE and DEALSTATE hold a single character each.
            .Name = "DOCSTATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'DOCNO (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "DOCNO"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'DOCNAME (Varchar(20))
        lField = lFields.newField
        With lField
            ' DOCNAME holds the document type name that OnAddNew sets and the SAFSelectQuery
            ' filters on; "CDRebuilding" is 12 characters, within the 20 allowed.
            .Name = "DOCNAME"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'DOCGUID (GUID)
        lField = lFields.newField
        With lField
            ' DOCGUID is not-null and indexed but not flagged updateable; its value comes from
            ' Update, which generates one whenever the field is empty.
            .Name = "DOCGUID"
            .FType = SAFTypeLibNET.SAFDataType.SAFGUID
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'DOCDATE (date NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "DOCDATE"
            ' DOCDATE is indexed. The date comparisons in OnDelete use the DocDate columns of
            ' CADocRow and CDAmortizing, not this field.
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'DESCRIPTION (Memo)
        lField = lFields.newField
        With lField
            .Name = "DESCRIPTION"
            .FType = SAFTypeLibNET.SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'DEALSTATE (Char 1)
        lField = lFields.newField
        With lField
            .Name = "DEALSTATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'DEALDATE (Date)
        lField = lFields.newField
        With lField
            .Name = "DEALDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'BOOKSTATE (Varchar 2 NOT NULL)
        lField = lFields.newField
        With lField
            ' BOOKSTATE is the only field given a DefaultValue, a one-character "N" in a field
            ' that allows two characters.
            .Name = "BOOKSTATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'APPROXDIFFERENCE (Float)
        lField = lFields.newField
        With lField
            .Name = "APPROXDIFFERENCE"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'APPROXDIFFERENCEBASE (Float)
        lField = lFields.newField
        With lField
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'APPROXDIFFERENCEREF (Float)
        lField = lFields.newField
        With lField
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.SAFFlagIsUpdateable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDSDINVOICE (Long)
        lField = lFields.newField
        With lField
            ' IDSDINVOICE and IDPDINVOICE are indexed foreign keys named in SafObjectClusteredDef.
            ' Their SDINVOICE and PDINVOICE link fields further down match the target's IDREF, not
            ' its ID.
            .Name = "IDSDINVOICE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'IDPDINVOICE (Long)
        lField = lFields.newField
        With lField
            .Name = "IDPDINVOICE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'IDGRTERMPAYMENT (Long)
        lField = lFields.newField
        With lField
            ' IDGRTERMPAYMENT, IDGRTERMDELIVERY and IDGRCOMPCONTPERSON are foreign keys without an
            ' index and without SAFFlagNotNull. The key block that starts at IDPARTNERBACC carries
            ' SAFFlagNotNull as well.
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        lFields.Add(lField)

        'IDGRTERMDELIVERY (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        lFields.Add(lField)

        'IDGRCOMPCONTPERSON (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        lFields.Add(lField)

        'IDGRARTICLE (Long)
        lField = lFields.newField
        With lField
            ' IDGRARTICLE is the third column named in SafObjectClusteredDef, and the only key of
            ' its group with an index.
            .Name = "IDGRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'IDREF (Long)
        lField = lFields.newField
        With lField
            .Name = "IDREF"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            ' IDREF is the only field with the primary index, and it carries no SAFFlagNotNull.
            ' The index definitions (SafObjectClusteredDef) also make it the clustered index.
            .IndexType = IndexTypeEnum.SAFPrimary
        End With
        lFields.Add(lField)

        'GDOCUMENT (IDREF -> GDocument)
        lField = lFields.newField
        With lField
            ' Link to the GDocument record whose ID equals this row's IDREF. It is the only field
            ' flagged SAFFlagFieldInUpdate and one of two static links, JOURNALENTRY being the
            ' other; it cascades on delete, deep. In every link field, LinkQuery names the same
            ' target column as LinkProperty.Name, and LinkProperty.Value names the field of this
            ' record that supplies the key.
            .Name = "GDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagFieldInUpdate) = True
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFDeleteDeep Or SAFTypeLibNET.LinkAttributeEnum.SAFStaticLink
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        lFields.Add(lField)

        'CADOCROW (IDREF -> CADocRow)
        lField = lFields.newField
        With lField
            ' CADocRow rows are reached through IDCADOCUMENT equal to IDREF and are deleted in
            ' cascade, deep. OnDelete checks CADocRow for rows with later entries before
            ' mData.Delete is called, so this cascade only starts after that check passes.
            .Name = "CADOCROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "CADOCROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFDeleteDeep Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With
        lFields.Add(lField)

        'SDINVOICE (IDSDINVOICE -> SDINVOICE)
        lField = lFields.newField
        With lField
            ' SDINVOICE and PDINVOICE carry SAFDeleteFree instead of SAFDeleteCascade, as do the
            ' other reference links to master records below.
            .Name = "SDINVOICE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "SDINVOICE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDSDINVOICE"
            End With
        End With
        lFields.Add(lField)

        'PDINVOICE (IDPDINVOICE -> PDINVOICE)
        lField = lFields.newField
        With lField
            ' AfterUpdate does not use this link to find an invoice; it goes through GDocRel
            ' instead.
            .Name = "PDINVOICE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "PDINVOICE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDPDINVOICE"
            End With
        End With
        lFields.Add(lField)

        'GRTERMPAYMENT (IDGRTERMPAYMENT -> GRTERMPAYMENT)
        lField = lFields.newField
        With lField
            .Name = "GRTERMPAYMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With
        lFields.Add(lField)

        'GRTERMDELIVERY (IDGRTERMDELIVERY -> GRTERMDELIVERY)
        lField = lFields.newField
        With lField
            .Name = "GRTERMDELIVERY"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With
        lFields.Add(lField)

        'GDPromptDate (IDREF -> GDPromptDate)
        lField = lFields.newField
        With lField
            ' GDPROMPTDATE is the third link keyed on IDREF through IDCADOCUMENT. It cascades
            ' without SAFDeleteDeep, unlike CADOCROW.
            .Name = "GDPROMPTDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "GDPROMPTDATE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDCADOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDCADOCUMENT"
                .Value = "IDREF"
            End With
        End With
        lFields.Add(lField)

        'GRCOMPCONTPERSON (IDGRCOMPCONTPERSON -> GRCOMPCONTPERSON)
        lField = lFields.newField
        With lField
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With
        lFields.Add(lField)

        'GRARTICLE (IDGRARTICLE -> GRARTICLE)
        lField = lFields.newField
        With lField
            .Name = "GRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        lFields.Add(lField)

        'IDPARTNERBACC (Long)
        lField = lFields.newField
        With lField
            .Name = "IDPARTNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDOWNERBACC (Long)
        lField = lFields.newField
        With lField
            .Name = "IDOWNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGRDOCSERIES (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDGRDOCSERIES"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGRDOCTYPE (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDGRDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'DIMENSIONS
        'IDGAREGISTER1 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGAREGISTER2 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGAREGISTER3 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGAREGISTER4 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGAREGISTER5 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGBREGISTER1 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGBREGISTER2 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGBREGISTER3 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGBREGISTER4 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGBREGISTER5 (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDDRSTORE (Long)
        lField = lFields.newField
        With lField
            .Name = "IDDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGRDEPARTMENT (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGRPROJECT (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        ' IDGRTAX (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        ' IDGRCURRENCY (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDSAFUSER (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDSAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDOWNER (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDOWNER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDPARTNER (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDPARTNER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'IDGRCOMPANY (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'IDWORKER (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDWORKER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDEREMPLOYEE (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDGDCONTRACT (Long)
        lField = lFields.newField
        With lField
            .Name = "IDGDCONTRACT"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDSAFFILE (Long)
        lField = lFields.newField
        With lField
            .Name = "IDSAFFILE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'IDBRACCOUNT (Long NOT NULL)
        lField = lFields.newField
        With lField
            .Name = "IDBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
        End With
        lFields.Add(lField)

        'REFTYPE (Varchar 30 NOT NULL)
        lField = lFields.newField
        With lField
            ' REFTYPE is a 30-character indexed text field marked SAFForeignKey; OnAddNew stores
            ' "CADocument" in it.
            .Name = "REFTYPE"
            .FType = SAFTypeLibNET.SAFDataType.SAFWChar
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFSimpleIndex
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
        End With
        lFields.Add(lField)

        'SOURCEDOCVDVROW (ID -> VDVOUCHERROW)
        lField = lFields.newField
        With lField
            ' The links from here on are keyed on this row's ID or on one of its foreign keys, not
            ' on IDREF. SOURCEDOCVDVROW reaches voucher rows through IDSOURCEDOC and, having only
            ' SAFCalculatedLink, carries no delete attributes.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        '-------------------------------------------------------------------------------
        'PartnerBAcc (IDPARTNERBACC -> GRBankAccount)
        lField = lFields.newField
        With lField
            .Name = "PARTNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        lFields.Add(lField)

        ' OwnerBAcc (IDOWNERBACC -> GRBankAccount)
        lField = lFields.newField
        With lField
            .Name = "OWNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        lFields.Add(lField)
        'GRDocSeries (IDGRDOCSERIES -> GRDocSeries)
        lField = lFields.newField
        With lField
            .Name = "GRDOCSERIES"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        lFields.Add(lField)

        'GRDocType (IDGRDOCTYPE -> GRDoctype)
        lField = lFields.newField
        With lField
            .Name = "GRDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        lFields.Add(lField)

        'GRComment (IDGDocument -> GRComment)
        lField = lFields.newField
        With lField
            .Name = "GRCOMMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'PrevDocRel (IDPREVDOC -> GDocRel)
        lField = lFields.newField
        With lField
            ' PREVDOCREL collects GDocRel rows in which this document is the previous one.
            ' AfterUpdate's PDInvoice query follows the same relation, IDPrevDoc equal to the ID,
            ' to find the next document.
            .Name = "PREVDOCREL"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'NextDocRel (IDNEXTDOC -> GDocRel)
        lField = lFields.newField
        With lField
            ' NEXTDOCREL is the opposite direction, the rows in which this document is the next
            ' one. Both relation links cascade on delete.
            .Name = "NEXTDOCREL"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'GDTax (IDGDocument -> GDTax)
        lField = lFields.newField
        With lField
            .Name = "GDTAX"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'JournalEntry (IDDoc -> BBooking)
        lField = lFields.newField
        With lField
            ' JOURNALENTRY is a static link to BBooking rows with cascade but without
            ' SAFDeleteDeep. TJOURNALENTRY further down reaches BTBooking through the same IDDOC
            ' column, but as a calculated link.
            .Name = "JOURNALENTRY"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFStaticLink
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'GARegister1 (IDRegister1 -> GARegister1)
        lField = lFields.newField
        With lField
            ' Each of the five GAREGISTER and five GBREGISTER links pairs with the like-numbered
            ' IDGAREGISTER or IDGBREGISTER key defined above, so adding another dimension needs
            ' both a key field and a link field.
            .Name = "GAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        lFields.Add(lField)

        'GARegister2 (IDRegister2 -> GARegister2)
        lField = lFields.newField
        With lField
            .Name = "GAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        lFields.Add(lField)

        'GARegister3 (IDRegister3 -> GARegister3)
        lField = lFields.newField
        With lField
            .Name = "GAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        lFields.Add(lField)

        'GARegister4 (IDRegister4 -> GARegister4)
        lField = lFields.newField
        With lField
            .Name = "GAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        lFields.Add(lField)

        'GARegister5 (IDRegister5 -> GARegister5)
        lField = lFields.newField
        With lField
            .Name = "GAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        lFields.Add(lField)

        'GBRegister1 (IDRegister1 -> GBRegister1)
        lField = lFields.newField
        With lField
            .Name = "GBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        lFields.Add(lField)

        'GBRegister2 (IDRegister2 -> GBRegister2)
        lField = lFields.newField
        With lField
            .Name = "GBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        lFields.Add(lField)

        'GBRegister3 (IDRegister3 -> GBRegister3)
        lField = lFields.newField
        With lField
            .Name = "GBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        lFields.Add(lField)

        'GBRegister4 (IDRegister4 -> GBRegister4)
        lField = lFields.newField
        With lField
            .Name = "GBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        lFields.Add(lField)

        'GBRegister5 (IDRegister5 -> GBRegister5)
        lField = lFields.newField
        With lField
            .Name = "GBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        lFields.Add(lField)

        'DRStore (IDDRStore -> DRStore)
        lField = lFields.newField
        With lField
            .Name = "DRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        lFields.Add(lField)

        'GRDepartment (IDGRDepartment -> GRDepartment)
        lField = lFields.newField
        With lField
            .Name = "GRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        lFields.Add(lField)

        'GRProject (IDGRProject -> GRProject)
        lField = lFields.newField
        With lField
            .Name = "GRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        lFields.Add(lField)

        ' GRTax (IDGRTax -> GRTax)
        lField = lFields.newField
        With lField
            .Name = "GRTAX"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        lFields.Add(lField)

        ' GRCurrency (IDGRCurrency -> GRCurrency)
        lField = lFields.newField
        With lField
            .Name = "GRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        lFields.Add(lField)

        'SAFUser (IDSAFUser -> SAFUser)
        lField = lFields.newField
        With lField
            .Name = "SAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        lFields.Add(lField)

        'Owner (IDOwner -> GRCompany)
        lField = lFields.newField
        With lField
            .Name = "OWNER"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        lFields.Add(lField)

        'Partner (IDPartner -> GRCompany)
        lField = lFields.newField
        With lField
            .Name = "PARTNER"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        lFields.Add(lField)

        'GRCompany (IDGRCompany -> GRCompany)
        lField = lFields.newField
        With lField
            .Name = "GRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        lFields.Add(lField)

        'Worker (IDWorker -> EREmployee)
        lField = lFields.newField
        With lField
            .Name = "WORKER"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        lFields.Add(lField)

        'EREmployee (IDEREmployee -> EREmployee)
        lField = lFields.newField
        With lField
            .Name = "EREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        lFields.Add(lField)

        'BDBookingOrder (IDSOURCEDOC -> BDBookingO)
        lField = lFields.newField
        With lField
            .Name = "BDBOOKINGORDER"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'TJournalEntry (IDDoc -> BTBooking)
        lField = lFields.newField
        With lField
            .Name = "TJOURNALENTRY"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'SourceDocSAFBT (IDSOURCEDOC -> SAFBTransaction)
        lField = lFields.newField
        With lField
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)
        'SAFBTransaction (IDGDOCUMENT -> SAFBTransaction)
        lField = lFields.newField
        With lField
            ' Two links reach SAFBTRANSACTION, one through IDSOURCEDOC and one through
            ' IDGDOCUMENT, matching its two rows in SAFDependencies.
            .Name = "SAFBTRANSACTION"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'GDContract (IDGDCONTRACT -> GDContract)
        lField = lFields.newField
        With lField
            .Name = "GDCONTRACT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        lFields.Add(lField)

        'DDStoredRow (IDGDDocument -> DDStoredRow)
        lField = lFields.newField
        With lField
            ' Two links reach DDStoredRow: this one through IDGDOCUMENT, cascading deeply, and
            ' DOCDDSDROW below through IDDOC as a calculated link only. Both columns also appear
            ' in SAFDependencies.
            .Name = "DDSTOREDROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteCascade Or SAFTypeLibNET.LinkAttributeEnum.SAFDeleteDeep Or SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'DocDDSDRow (IDDoc -> DDStoredRow)
        lField = lFields.newField
        With lField
            .Name = "DOCDDSDROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'SAFFile (IDSAFFile -> SAFFile)
        lField = lFields.newField
        With lField
            .Name = "SAFFILE"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        lFields.Add(lField)

        'SAFNoteRow (IDGDDocument -> SAFNoteRow)
        lField = lFields.newField
        With lField
            .Name = "SAFNOTEROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'Doc1Draft (IDCreatedDoc1 -> GDDraft)
        lField = lFields.newField
        With lField
            ' DOC1DRAFT and DOC2DRAFT reach GDDraft through the two created-document columns,
            ' matching the two GDDraft rows in SAFDependencies.
            .Name = "DOC1DRAFT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'Doc2Draft (IDCreatedDoc2 -> GDDraft)
        lField = lFields.newField
        With lField
            .Name = "DOC2DRAFT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCalculatedLink
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        'BRAccount (IDBRAccount -> BRAccount)
        lField = lFields.newField
        With lField
            .Name = "BRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFObject
            .Attributes(ISAFFieldAttributeEnum.SAFFlagNotNull) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFDeleteFree
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        lFields.Add(lField)

        '-----------------------------------------------------------------------------------
        mData.Attributes(ISAFObjectAttributeEnum.SAFSelectQuery) = "SELECT * FROM CADocument WHERE DocName='CDRebuilding'"
        ' The select query reads from CADocument restricted to DocName='CDRebuilding', while Query
        ' names CDREBUILDING. OnAddNew stamps the same DocName, so added rows match the filter.
        ' Setting the Query property later replaces only this second value.
        mData.Query = "SELECT * FROM CDREBUILDING"
        '-----------------------------------------------------------------------------------

    End Sub
    '==========================================================================================================================
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' The same name is used as DocName, as SourceDoc in CreatePDInvoice and as the
            ' user-option section in AfterUpdate. AfterUpdate also reads it through Me.SAFType as
            ' the object name when it reloads the record, so only that use follows a change here.
            Return "CDRebuilding"
        End Get
    End Property
    '==========================================================================================================================
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' Forwards to mData, which by this point holds the schema InitFields built.
        Return mData.Init()
    End Function
    '==========================================================================================================================
    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ' The inner AddNew result becomes the return value, but OnAddNew runs regardless of it, so
        ' DocName and REFTYPE are written even when AddNew reported False.
        AddNew = mData.AddNew()
        OnAddNew()
    End Function
    '==========================================================================================================================
    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ' Update also calls this when DocUpdate fails, dropping the pending edits before it
        ' returns False.
        Return mData.CancelUpdate
    End Function
    '==========================================================================================================================
    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ' OnDelete must come first: if it raises, the exception leaves Delete and mData.Delete is
        ' never called. Otherwise the result is mData's own.
        OnDelete()
        Return mData.Delete()
    End Function
    '==========================================================================================================================
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ' Navigation belongs to mData and this wrapper keeps no cursor of its own, so Move,
        ' FirstRec, LastRec, PrevRec and NextRec, as well as BOF, EOF and Bookmark, all act on the
        ' same position.
        Return mData.Move(off, start)
    End Function
    '==========================================================================================================================
    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    '==========================================================================================================================
    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    '==========================================================================================================================
    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    '==========================================================================================================================
    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function
    '==========================================================================================================================
    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ' Count is whatever mData reports for its current result set.
            Return mData.Count()
        End Get
    End Property
    '==========================================================================================================================
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ' Requery forwards its three options to mData unchanged; the separate SAFRequerySupport
        ' attribute that this class answers itself is False.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    '==========================================================================================================================
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindFromBeginning) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ' Find searches with mData's own rules; without a direction it starts from the beginning
        ' of the set.
        Return mData.Find(vFind, direction)
    End Function
    '==========================================================================================================================
    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ' ChangeStructure hands the new field collection to mData without going through
        ' InitFields.
        Return mData.ChangeStructure(newFields)
    End Function
    '==========================================================================================================================
    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ' Returns mData's LinkProperty; this class defines none of its own.
            Return mData.LinkProperty
        End Get
    End Property
    '==========================================================================================================================
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ' GetRows forwards all arguments; -1 is the row count passed when the caller gives none.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    '==========================================================================================================================
    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ' Fields returns mData's collection, the one InitFields filled.
            Return mData.Fields
        End Get
    End Property
    '==========================================================================================================================
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ' Reading does not split dotted names; only the setter below interprets a dot, so a
            ' dotted read reaches mData as one name.
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            Dim lPos As Integer
            Dim lLinkObject As SAFTypeLibNET.ISAFObject

            ' Object values other than strings (IsReference is True and the value is not a String)
            ' are stored as they are, without looking for a dot in the name. Strings and other
            ' values go on to the dotted-name handling below.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name such as "PARTNER.NAME" sets a field of a linked object. The first
                ' dot, found by a case-sensitive Binary search, is at position 8, so Left gives
                ' the link field "PARTNER" and Mid from position 9 gives "NAME". Only the first
                ' dot splits, so "A.B.C" targets field "B.C" on the object in link field A.
                ' SAFObjectSplitFields is set to True on mData first and is not reset here.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectSplitFields) = True
                    lPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                    lLinkObject = mData.Field(Left(pIndex, lPos - 1))
                    lLinkObject.Field(Mid(pIndex, lPos + 1)) = Value
                Else
                    ' A name without a dot is set directly on mData.
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property
    '==========================================================================================================================
    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ' The sort order lives on mData; setting it here changes the inner object's ordering.
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    '==========================================================================================================================
    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ' Filter is stored and read on mData; this class keeps no copy of it.
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    '==========================================================================================================================
    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ' Query starts as "SELECT * FROM CDREBUILDING" from InitFields; setting it replaces
            ' that value on mData, while the SAFSelectQuery attribute is left as it was.
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    '==========================================================================================================================
    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property
    '==========================================================================================================================
    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ' IsValid reads mData.EOF directly rather than through this property.
            Return mData.EOF

        End Get
    End Property
    '==========================================================================================================================
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim lIsValid As Boolean

            ' Validation itself is mData's; this class adds no checks of its own and only changes
            ' how the failure text is reported.
            lIsValid = mData.IsValid

            If Not lIsValid Then
                ' The validation text is copied before False is returned, and
                ' Attributes(SAFErrorDescription) returns this copy, not mData's. A later successful
                ' check does not clear it.
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            Else
                If mData.EOF Then
                    Return True
                Else
                    Return lIsValid
                End If
            End If

        End Get
    End Property
    '==========================================================================================================================
    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    '==========================================================================================================================
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim lParams As SAFParamsTypeLib.ISAFParams
            Dim lDependencies(,) As Object
            ' Six attributes are answered here instead of by mData: the index definitions, the
            ' dependency table, the stored error text, two fixed False flags and the class id. The
            ' index and dependency results are built fresh on every read.
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SafObjectClusteredDef
                    ' The index definition is a new params object per read: three named indexes,
                    ' each listing its single column under "Field_1", plus "Clustered" and
                    ' "Primary", both naming IDREF. The three columns are the foreign keys
                    ' IDSDINVOICE, IDPDINVOICE and IDGRARTICLE, which InitFields also marks with
                    ' SAFSimpleIndex.
                    lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, "I_CDRebuilding_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    SAFServFunctions.ParamsValue(lParams, "I_CDRebuilding_IDPDINVOICE", "Field_1") = "IDPDINVOICE"
                    SAFServFunctions.ParamsValue(lParams, "I_CDRebuilding_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(lParams, "Clustered") = "IDREF"
                    SAFServFunctions.ParamsValue(lParams, "Primary") = "IDREF"
                    Return lParams
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDependencies
                    ' ReDim (37, 2) gives 38 rows, 0 to 37, and 3 columns, 0 to 2: the related
                    ' object name, its column that refers to this document, and a Boolean. A new
                    ' dependency needs the first bound raised by one, or the extra assignment
                    ' raises an index-out-of-range error. Only VDVoucherRow, BDBookingO and
                    ' DOPosition have True in the third column.
                    ReDim lDependencies(37, 2)
                    ' The first three rows refer through IDCADOCUMENT, the column that the
                    ' IDREF-keyed links CADOCROW and GDPROMPTDATE use. The remaining rows refer
                    ' through IDGDOCUMENT, IDSOURCEDOC, IDDOC or another column of this document.
                    lDependencies(0, 0) = "CADocRow" : lDependencies(0, 1) = "IDCADOCUMENT" : lDependencies(0, 2) = False
                    lDependencies(1, 0) = "GDPromptDate" : lDependencies(1, 1) = "IDCADOCUMENT" : lDependencies(1, 2) = False
                    lDependencies(2, 0) = "CPMovementRow" : lDependencies(2, 1) = "IDCADOCUMENT" : lDependencies(2, 2) = False
                    lDependencies(3, 0) = "VDVoucherRow" : lDependencies(3, 1) = "IDSOURCEDOC" : lDependencies(3, 2) = True

                    lDependencies(4, 0) = "GRComment" : lDependencies(4, 1) = "IDGDOCUMENT" : lDependencies(4, 2) = False

                    lDependencies(5, 0) = "GDocRel" : lDependencies(5, 1) = "IDPREVDOC" : lDependencies(5, 2) = False
                    lDependencies(6, 0) = "GDocRel" : lDependencies(6, 1) = "IDNEXTDOC" : lDependencies(6, 2) = False
                    lDependencies(7, 0) = "GDTax" : lDependencies(7, 1) = "IDGDOCUMENT" : lDependencies(7, 2) = False
                    lDependencies(8, 0) = "BBooking" : lDependencies(8, 1) = "IDDOC" : lDependencies(8, 2) = False
                    lDependencies(9, 0) = "BDBookingO" : lDependencies(9, 1) = "IDSOURCEDOC" : lDependencies(9, 2) = True
                    lDependencies(10, 0) = "BTBooking" : lDependencies(10, 1) = "IDDOC" : lDependencies(10, 2) = False
                    lDependencies(11, 0) = "BPBookingRow" : lDependencies(11, 1) = "IDDOC" : lDependencies(11, 2) = False
                    lDependencies(12, 0) = "BPDaybookRow" : lDependencies(12, 1) = "IDGDOCUMENT" : lDependencies(12, 2) = False
                    lDependencies(13, 0) = "VPBalanceVoucher" : lDependencies(13, 1) = "IDGDOCUMENT" : lDependencies(13, 2) = False
                    lDependencies(14, 0) = "VPBalanceDoc" : lDependencies(14, 1) = "IDGDOCUMENT" : lDependencies(14, 2) = False
                    lDependencies(15, 0) = "VPIBalanceRow" : lDependencies(15, 1) = "IDGDOCUMENT" : lDependencies(15, 2) = False
                    lDependencies(16, 0) = "VPIBalanceDoc" : lDependencies(16, 1) = "IDGDOCUMENT" : lDependencies(16, 2) = False
                    ' VPIBalanceDoc appears three times, once per referring column. An object
                    ' referring through several columns needs one row per column, as GDocRel,
                    ' SAFBTransaction, DDStoreDRow and GDDraft also show.
                    lDependencies(17, 0) = "VPIBalanceDoc" : lDependencies(17, 1) = "IDSOURCEDOC" : lDependencies(17, 2) = False
                    lDependencies(18, 0) = "VPIBalanceDoc" : lDependencies(18, 1) = "IDSDINVOICE" : lDependencies(18, 2) = False
                    lDependencies(19, 0) = "VPIMadeOutVoucher" : lDependencies(19, 1) = "IDGDOCUMENT" : lDependencies(19, 2) = False
                    lDependencies(20, 0) = "VPIMadeOutDoc" : lDependencies(20, 1) = "IDGDOCUMENT" : lDependencies(20, 2) = False
                    lDependencies(21, 0) = "VPIMadeOutPenalty" : lDependencies(21, 1) = "IDGDOCUMENT" : lDependencies(21, 2) = False
                    lDependencies(22, 0) = "VPFlowRow" : lDependencies(22, 1) = "IDGDOCUMENT" : lDependencies(22, 2) = False
                    lDependencies(23, 0) = "VPFlowDoc" : lDependencies(23, 1) = "IDGDOCUMENT" : lDependencies(23, 2) = False
                    lDependencies(24, 0) = "VPSettlVoucher" : lDependencies(24, 1) = "IDGDOCUMENT" : lDependencies(24, 2) = False
                    lDependencies(25, 0) = "VPSettlDoc" : lDependencies(25, 1) = "IDGDOCUMENT" : lDependencies(25, 2) = False

                    lDependencies(26, 0) = "SAFBTransaction" : lDependencies(26, 1) = "IDSOURCEDOC" : lDependencies(26, 2) = False
                    lDependencies(27, 0) = "SAFBTransaction" : lDependencies(27, 1) = "IDGDOCUMENT" : lDependencies(27, 2) = False

                    lDependencies(28, 0) = "VPTelebankRow" : lDependencies(28, 1) = "IDGDOCUMENT" : lDependencies(28, 2) = False

                    ' DOPosition is one of the three rows with True in the third column, and
                    ' InitFields defines no link field for it.
                    lDependencies(29, 0) = "DOPosition" : lDependencies(29, 1) = "IDGDOCUMENT" : lDependencies(29, 2) = True

                    lDependencies(30, 0) = "DDStoreDRow" : lDependencies(30, 1) = "IDGDOCUMENT" : lDependencies(30, 2) = False
                    lDependencies(31, 0) = "DDStoreDRow" : lDependencies(31, 1) = "IDDOC" : lDependencies(31, 2) = False

                    lDependencies(32, 0) = "SAFNoteRow" : lDependencies(32, 1) = "IDGDOCUMENT" : lDependencies(32, 2) = False
                    lDependencies(33, 0) = "SAFNote" : lDependencies(33, 1) = "IDGDOCUMENT" : lDependencies(33, 2) = False

                    lDependencies(34, 0) = "GDDraft" : lDependencies(34, 1) = "IDCREATEDDOC1" : lDependencies(34, 2) = False
                    lDependencies(35, 0) = "GDDraft" : lDependencies(35, 1) = "IDCREATEDDOC2" : lDependencies(35, 2) = False

                    lDependencies(36, 0) = "BPGLedgerRow" : lDependencies(36, 1) = "IDGDOCUMENT" : lDependencies(36, 2) = False
                    lDependencies(37, 0) = "VPIKMDInf" : lDependencies(37, 1) = "IDGDOCUMENT" : lDependencies(37, 2) = False

                    Return lDependencies
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns the copy IsValid made on its last failed check, or the field's
                    ' initial value if no check has failed yet.
                    Return mErrorDescription
                ' SAFRequerySupport and SAFDeferredDeleteFlag are answered with a fixed False,
                ' whatever mData would report.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFRequerySupport
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDeferredDeleteFlag
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFThisClassId
                    Return 3058
                Case Else
                    ' Every other attribute, including SAFErrorDescription for mData's own use,
                    ' passes through to the inner object.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)

            ' Every attribute write is forwarded to mData, SAFErrorDescription included, so
            ' writing that attribute does not change the text this class's getter returns from
            ' mErrorDescription.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property
    '==========================================================================================================================
    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag is mData's; any value a host attaches is stored there.
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    '==========================================================================================================================
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Each assignment replaces the stored connection, but mData is created only on the
            ' first one. A later assignment with a different connection updates mSAFConnect alone,
            ' and mData keeps the connection it was given when it was created.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' Creation order matters: the inner object comes from the connection, its Parent
                ' is set to this wrapper and its connection is assigned, and only then does
                ' InitFields run, since it needs mData to exist before it can define fields on it.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    '==========================================================================================================================
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ' Parent is kept here and not passed on to mData, whose own Parent is this wrapper.
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
    '==========================================================================================================================

End Class
