' Defines a COM-visible business object that wraps a generic ISAFObject implementation obtained
' from the connection and forwards nearly every ISAFObject member to it, adding its own schema and
' a few rules. Setting SAFConnect has to come first: it creates the inner object once, points that
' object's Parent back at this wrapper and runs InitFields to declare the columns, links and
' queries. Delete runs OnDelete before the inner delete, and OnDelete raises an error for a
' certified document or one whose rows match the linked-document query. AddNew stamps REFTYPE, and
' Update fills a null partner address on new records. Execute routes the structure-update command
' through UpdateTableStruc, and Attributes answers index, dependency and error-text queries
' locally. Option Compare Text makes plain string comparisons in this file case-insensitive,
' including the Select Case in Execute and the action check in UpdateTableStruc.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None, COM clients see only the ISAFObject interface named as default.
''' The Private members that implement it are reachable through that interface, but the Public
''' UpdateTableStruc is not on it, so COM callers reach it through Execute("UpdateTableStruc"). The
''' ProgId is the name a COM client uses to create this class.
''' </summary>
<ComVisible(True), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject)), _
ProgId("CADocument_NET.CADocument")> _
Public Class CADocument
	Implements ISAFObject

    ''' <summary>
    ''' Connection stored by the SAFConnect setter; it supplies options, translation, new parameter
    ''' objects and the inner implementation. Nothing here checks it for Nothing, so every member
    ''' that uses it needs SAFConnect set first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation created once by the SAFConnect setter. Almost every ISAFObject member
    ''' forwards to it, so calling any of them before SAFConnect is set dereferences Nothing and
    ''' throws.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent given by the caller; it is only stored and returned here, while the inner object's
    ''' own Parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last failure text captured by IsValid. It starts as an empty string, so the
    ''' SAFErrorDescription attribute returns empty text until a check has failed.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Guard run by Delete before the inner delete; it blocks the delete only by raising an error,
    ''' and returning normally lets the delete proceed. The certified check comes first, so a
    ''' certified document is refused before any database query runs.
    ''' </summary>
    Private Sub OnDelete()
        Dim objAux As ISAFObject
        Dim vIDDoc As String
        ' mData(...) uses the inner object's default member to read the ISCERTIFIED flag of the
        ' current record; a True value stops the delete with error number vbObjectError + 612.
        If mData("ISCertified") Then

            ' Err.Clear drops any earlier error state, then Source and Description are filled
            ' before Raise. Raise is given only the number, so it carries the Source and the
            ' translated Description set just before it. The message text is looked up by key
            ' through the parent's Translate with lUser and lDefault.
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 612)
        End If
        ' CInt then CStr turns the record ID into plain digits for the SQL text, so an ID of 42
        ' becomes "42" and nothing but a number reaches the statement. A value CInt cannot convert
        ' raises a conversion error here, before any query runs.
        vIDDoc = CStr(CInt(mData.Field("ID")))
        ' Asks for at most one of this document's CADocRow entries that either shares
        ' IDCRCapitalAssets with a C_LastCARow row of a different ID, or has a CDAmortizing entry
        ' dated on or after the row's own DocDate. Only whether a row comes back matters; the
        ' returned ID is never read.
        objAux = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID " & _
            "FROM CADocRow A " & _
            "WHERE A.IDCADocument=" & vIDDoc & _
            " AND (EXISTS(SELECT * FROM C_LastCARow X WHERE A.IDCRCapitalAssets=X.IDCRCapitalAssets AND " & _
            "A.ID<>X.ID) OR EXISTS(SELECT * FROM CDAmortizing X WHERE X.DocDate>=A.DocDate))", _
            "", "", "", SAFRecordSetType.Pessimistic)
        ' Not EOF means at least one such row exists, and the delete is refused with vbObjectError
        ' + 525.
        If Not objAux.EOF Then
            ' The recordset reference is released before raising, because Raise leaves the method
            ' and skips the release at its end.
            objAux = Nothing
            Err.Clear()
            Err.Source = "SAFServer"
            ' The message joins the translated Err_ExistsLinkedDoc text, a single space and the
            ' translated name of CADocRow.
            Err.Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & _
                " " & mSAFConnect.Parent.Translate("CADocRow", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
            Err.Raise(vbObjectError + 525)
        End If
        ' Reached only when no matching row was found; releases the recordset before returning and
        ' letting the delete continue.
        objAux = Nothing
    End Sub

    ''' <summary>
    ''' Called by AddNew after the inner record exists. REFTYPE is declared SAFNotNull, and the
    ''' value written is the same string SAFType returns; at 10 characters it fits the field's size
    ''' of 30.
    ''' </summary>
    Private Sub OnAddNew()

        mData("REFTYPE") = "CADocument" 'Do not translate
    End Sub

    ''' <summary>
    ''' Public, but not on ISAFObject; Execute forwards the "UpdateTableStruc" command here with the
    ''' same parameter object. It may copy one stored option, then always passes the command on to
    ''' the inner object, and returns Nothing whatever that call returns.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)

        Dim vValue As Integer
        ' LastStrucChange is read with a default of 0, so a missing option counts as 0 and skips
        ' the option copy entirely.
        vValue = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)) 'Do not translate
        ' The copy is considered only for a nonzero value below 37573: with 37000 it is, with 0 or
        ' 40000 it is not. And evaluates both comparisons, which makes no difference here because
        ' neither has side effects.
        If vValue <> 0 And vValue < 37573 Then
            ' Only the "Update_View" action leads to the copy. Under Option Compare Text the
            ' comparison ignores case, so "update_view" matches as well.
            If SAFServFunctions.ParamsValue(pParams, "Action") = "Update_View" Then
                ' The Booking value is copied into CapitalAssets only when CapitalAssets is still
                ' 0 and Booking is set, so an existing CapitalAssets value is never overwritten.
                ' For example, CapitalAssets 0 and Booking 5 leaves both at 5; CapitalAssets 3
                ' stays 3 whatever Booking holds.
                If CInt(mSAFConnect.GetOption(0, "DateFixed", "CapitalAssets", 0, False)) = 0 And _
                    CInt(mSAFConnect.GetOption(0, "DateFixed", "Booking", 0, False)) <> 0 Then
                    mSAFConnect.SetOption(0, "DateFixed", "CapitalAssets", _
                        mSAFConnect.GetOption(0, "DateFixed", "Booking", 0, False), False)
                End If
           End If
        End If
        ' Runs after the option copy, so the inner structure update already sees the adjusted
        ' option; the copy is not undone if this call fails.
        mData.Execute("UpdateTableStruc", pParams, 0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Entry point for named commands from ISAFObject callers. params is ByRef, so when it arrives
    ''' as Nothing, the new parameter object created here is handed back to the caller as well.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is used only when no params were passed: it becomes the "ID" entry, second key
            ' "1", of the fresh parameters, and a pID of 0 adds nothing. When params are supplied,
            ' pID is ignored.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Because of Option Compare Text, the command name matches regardless of case. Every
        ' command other than UpdateTableStruc goes straight to the inner object, always with pID
        ' 0, since any ID already sits in params.
        Select Case name
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

	''' <summary>
	''' Declares the full structure of the inner object: data columns with type, size, nullability,
	''' attributes and index, then link fields whose values are other objects, then the select
	''' target and queries. Called once, from the SAFConnect setter, right after mData is created,
	''' so the inner object has no fields from this class before that.
	''' </summary>
	Private Sub InitFields()
		Dim vFields As ISAFFields
		Dim vField As ISAFField

		vFields = mData.Fields
		' Clear removes whatever fields the inner object already had, so the declarations below
		' make up the whole structure and a second run would not duplicate them.
		vFields.Clear()

		' Every block follows the same steps: take a blank field from newField, configure it
		' inside With, then Add it to the collection; vField is reused for the next block.
		vField = vFields.newField
		With vField
			.Name = "ID" 'Do not translate
			' ID, SYS_FLAGS, TS, the exchange rates, DOCGUID and the ID* key fields carry the
			' SAFNotNull attribute. None of them has SAFDBSaveChanges.
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' PARTNERNAME, PARTNERADDR, COMPANYNAME and COMPANYADDR are nullable 127-character
			' texts. FILESOURCE holds 512 characters and, like DELIVERYDATE, is not marked
			' nullable. None of these six carries SAFFormulaField, unlike most fields declared
			' after them.
			.Name = "PARTNERNAME" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' Although declared nullable, Update replaces a DBNull value here with a single space
			' when the record is new.
			.Name = "PARTNERADDR" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "FILESOURCE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 512
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DELIVERYDATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_DateTime
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "COMPANYNAME" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "COMPANYADDR" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "SYS_FLAGS" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.SAFFlags
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TS" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_DateTime
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' The amounts come in threes, with no suffix, BASE and REF, for TOTALAMOUNT, TAXAMOUNT
			' and APPROXDIFFERENCE; each is a float carrying both SAFDBSaveChanges and
			' SAFFormulaField.
			.Name = "TOTALAMOUNT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TOTALAMOUNTBASE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TOTALAMOUNTREF" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TAXAMOUNT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TAXAMOUNTBASE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TAXAMOUNTREF" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' Nullable 127-character text with a non-unique index; REFERENCENO and DOCNAME below
			' are 20 characters and are indexed the same way.
			.Name = "SOURCEDOCNO" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "REXCHANGERATEREF" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Double
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "REXCHANGERATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Double
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "REFERENCENO" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 20
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "PROMPTDATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_DateTime
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "PENALTYPERCENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.SAFPercent
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "ISCHANGED" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Boolean
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' The only field with SAFIsCertified; OnDelete reads it and refuses to delete a record
			' where it is True.
			.Name = "ISCERTIFIED" 'Do not translate
			.Attributes(ISAFFieldAttributeEnum.SAFIsCertified) = True
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Boolean
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "ISAPPROXIMATED" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Boolean
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GROSS_NET" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Boolean
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "EXTERNALID" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFNullableField) = True
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "EXPLANATION" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Memo
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' EXCHANGERATEREF and EXCHANGERATE carry SAFDBSaveChanges and no SAFNotNull, the
			' reverse of REXCHANGERATEREF and REXCHANGERATE declared earlier.
			.Name = "EXCHANGERATEREF" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Double
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "EXCHANGERATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Double
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' DOCSTATE and DEALSTATE hold a single character, while BOOKSTATE below holds up to
			' two.
			.Name = "DOCSTATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DOCNO" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DOCNAME" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 20
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DOCGUID" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Binary
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DOCDATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_DateTime
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DESCRIPTION" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Memo
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DEALSTATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DEALDATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_DateTime
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' The only field given a DefaultValue; a new record starts with "N" here unless a
			' caller sets it.
			.Name = "BOOKSTATE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 2
			.DefaultValue = "N"
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "APPROXDIFFERENCE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "APPROXDIFFERENCEBASE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "APPROXDIFFERENCEREF" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Float
			.Attributes(ISAFFieldAttributeEnum.SAFDBSaveChanges) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		' IDSDINVOICE, IDPDINVOICE and IDGRARTICLE are the fields without SAFFormulaField that
		' carry SAFNonUnique, and they are the three indexes listed under SafObjectClusteredDef,
		' so the two lists name the same fields.
		vField = vFields.newField
		With vField
			.Name = "IDSDINVOICE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDPDINVOICE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' IDGRTERMPAYMENT, IDGRTERMDELIVERY and IDGRCOMPCONTPERSON are keys without an index;
			' each supplies the value for the TryLink field of the matching name declared further
			' down.
			.Name = "IDGRTERMPAYMENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRTERMDELIVERY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRCOMPCONTPERSON" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRARTICLE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDREF" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			' IDREF is the key into GDOCUMENT.ID, and it is the same column the select query joins
			' on. It also carries the primary index listed under SafObjectClusteredDef.
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFPrimary
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' Link fields have type adVariant and name an object in LinkObject. LinkQuery holds
			' one condition with the <?> placeholder, LinkProperty.Name repeats that condition's
			' column, and LinkProperty.Value names the field of this document that supplies it;
			' here GDOCUMENT.ID is matched against IDREF. This is the only field marked
			' SAFLinkField.
			.Name = "GDOCUMENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFLinkField) = True
			.LinkAttributes = LinkAttributeEnum.SmartLink + LinkAttributeEnum.CleanOnNullPK + LinkAttributeEnum.PermanentLink
			.LinkQuery = "ID=<?>" 'Do not translate
			.LinkObject = "GDOCUMENT"
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDREF" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' Row collection from CADOCROW whose IDCADOCUMENT equals this document's IDREF;
			' GDPROMPTDATE below uses the same key column and the same source field.
			.Name = "CADOCROW"
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "CADOCROW"
			.LinkAttributes = LinkAttributeEnum.CleanOnNullPK + LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDCADOCUMENT=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDCADOCUMENT" 'Do not translate
				.Value = "IDREF"
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' SDINVOICE and PDINVOICE match the linked object's IDREF, not its ID, taking the
			' values from IDSDINVOICE and IDPDINVOICE.
			.Name = "SDINVOICE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "SDINVOICE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "IDREF=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDREF" 'Do not translate
				.Value = "IDSDINVOICE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "PDINVOICE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "PDINVOICE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "IDREF=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDREF" 'Do not translate
				.Value = "IDPDINVOICE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRTERMPAYMENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "GRTERMPAYMENT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRTERMPAYMENT" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRTERMDELIVERY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "GRTERMDELIVERY" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRTERMDELIVERY" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GDPROMPTDATE"
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "GDPROMPTDATE"
			.LinkAttributes = LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDCADOCUMENT=<?>"
			With .LinkProperty
				.Name = "IDCADOCUMENT" 'Do not translate
				.Value = "IDREF"
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRCOMPCONTPERSON" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "GRCOMPCONTPERSON" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRCOMPCONTPERSON" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRARTICLE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.LinkObject = "GRARTICLE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRARTICLE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		' From here on the key fields carry SAFFormulaField as well as SAFNotNull and
		' SAFForeignKey, and each has a TryLink field declared later that reads it, for example
		' IDGRTAX for GRTAX.
		vField = vFields.newField
		With vField
			.Name = "IDPARTNERBACC" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDOWNERBACC" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRDOCSERIES" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRDOCTYPE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGAREGISTER1" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGAREGISTER2" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGAREGISTER3" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGAREGISTER4" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGAREGISTER5" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGBREGISTER1" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGBREGISTER2" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGBREGISTER3" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGBREGISTER4" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGBREGISTER5" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDDRSTORE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRDEPARTMENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRPROJECT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRTAX" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRCURRENCY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDSAFUSER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDOWNER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDPARTNER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGRCOMPANY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDWORKER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDEREMPLOYEE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDGDCONTRACT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDSAFFILE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "IDBRACCOUNT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Long
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
		End With
		vFields.Add(vField)

		' Set by OnAddNew to "CADocument"; a size of 30 leaves room for that 10-character value.
		vField = vFields.newField
		With vField
			.Name = "REFTYPE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.db_Text
			.Size = 30
			.Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
			.IndexType = SAF.SAFTypeLibNET.IndexTypeEnum.SAFNonUnique
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' From here on the collection links match on this document's ID rather than IDREF,
			' here VDVOUCHERROW rows whose IDSOURCEDOC equals ID. Several of these collections
			' also appear in the SAFDependencies list with the same table and column.
			.Name = "SOURCEDOCVDVROW"
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "VDVOUCHERROW"
			.LinkAttributes = LinkAttributeEnum.Members
			.LinkQuery = "IDSOURCEDOC=<?>"
			With .LinkProperty
				.Name = "IDSOURCEDOC"
				.Value = "ID"
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' PARTNERBACC and OWNERBACC both open GRBANKACCOUNT and differ only in which key
			' field, IDPARTNERBACC or IDOWNERBACC, supplies the ID.
			.Name = "PARTNERBACC" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRBANKACCOUNT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDPARTNERBACC" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "OWNERBACC" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRBANKACCOUNT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDOWNERBACC" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRDOCSERIES" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRDOCSERIES" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRDOCSERIES" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRDOCTYPE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRDOCTYPE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRDOCTYPE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRCOMMENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRCOMMENT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDGDOCUMENT=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDGDOCUMENT" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' PREVDOCREL and NEXTDOCREL read the same GDOCREL object from opposite sides, through
			' IDPREVDOC and IDNEXTDOC.
			.Name = "PREVDOCREL" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GDOCREL" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDPREVDOC=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDPREVDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "NEXTDOCREL" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GDOCREL" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDNEXTDOC=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDNEXTDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GDTAX" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GDTAX" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDGDOCUMENT=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDGDOCUMENT" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' A SmartLink to BBOOKING by IDDOC without Members, unlike the TJOURNALENTRY
			' collection on BTBOOKING declared later.
			.Name = "JOURNALENTRY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "BBOOKING" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.SmartLink + LinkAttributeEnum.PermanentLink
			.LinkQuery = "IDDOC=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' The five GAREGISTER and five GBREGISTER links each pair with the numbered key field
			' of the same suffix, such as GBREGISTER3 with IDGBREGISTER3.
			.Name = "GAREGISTER1" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GAREGISTER1" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGAREGISTER1" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GAREGISTER2" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GAREGISTER2" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGAREGISTER2" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GAREGISTER3" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GAREGISTER3" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGAREGISTER3" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GAREGISTER4" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GAREGISTER4" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGAREGISTER4" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GAREGISTER5" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GAREGISTER5" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGAREGISTER5" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GBREGISTER1" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GBREGISTER1" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGBREGISTER1" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GBREGISTER2" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GBREGISTER2" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGBREGISTER2" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GBREGISTER3" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GBREGISTER3" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGBREGISTER3" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GBREGISTER4" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GBREGISTER4" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGBREGISTER4" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GBREGISTER5" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GBREGISTER5" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGBREGISTER5" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DRSTORE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "DRSTORE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDDRSTORE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRDEPARTMENT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRDEPARTMENT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRDEPARTMENT" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRPROJECT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRPROJECT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRPROJECT" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRTAX" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRTAX" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRTAX" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRCURRENCY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRCURRENCY" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRCURRENCY" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "SAFUSER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "SAFUSER" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDSAFUSER" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' OWNER, PARTNER and GRCOMPANY all open GRCOMPANY, through IDOWNER, IDPARTNER and
			' IDGRCOMPANY respectively, so they can point at three different records.
			.Name = "OWNER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRCOMPANY" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDOWNER" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "PARTNER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRCOMPANY" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDPARTNER" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GRCOMPANY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GRCOMPANY" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGRCOMPANY" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' WORKER opens EREMPLOYEE through IDWORKER, so it and the EREMPLOYEE link below can
			' point at different employees.
			.Name = "WORKER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "EREMPLOYEE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDWORKER" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "EREMPLOYEE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "EREMPLOYEE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDEREMPLOYEE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "BDBOOKINGORDER" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "BDBOOKINGO" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.Members
			.LinkQuery = "IDSOURCEDOC=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDSOURCEDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "TJOURNALENTRY" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "BTBOOKING" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDDOC=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' Two links reach SAFBTRANSACTION: this one by IDSOURCEDOC and the next by
			' IDGDOCUMENT; the dependency list holds both columns.
			.Name = "SOURCEDOCSAFBT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "SAFBTRANSACTION" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.Members
			.LinkQuery = "IDSOURCEDOC=<?>"
			With .LinkProperty
				.Name = "IDSOURCEDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "SAFBTRANSACTION" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "SAFBTRANSACTION" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.Members
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty
				.Name = "IDGDOCUMENT" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "GDCONTRACT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GDCONTRACT"
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDGDCONTRACT" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			' DDSTOREDROW is reached twice: this permanent member link through IDGDOCUMENT, and
			' DOCDDSDROW below through IDDOC with Members only.
			.Name = "DDSTOREDROW" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "DDSTOREDROW" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.CleanOnNullPK + LinkAttributeEnum.PermanentLink + LinkAttributeEnum.Members
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty
				.Name = "IDGDOCUMENT" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DOCDDSDROW" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "DDSTOREDROW" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.Members 'Do not translate
			.LinkQuery = "IDDOC=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDDOC" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "SAFFILE" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "SAFFILE" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDSAFFILE" 'Do not translate
			End With
		End With
		vFields.Add(vField)

        vField = vFields.newField
        With vField
            .Name = "SAFNOTEROW"
            .FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
            .Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.Members
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        vFields.Add(vField)

		vField = vFields.newField
		With vField
			' DOC1DRAFT and DOC2DRAFT both list GDDRAFT rows, one by IDCREATEDDOC1 and one by
			' IDCREATEDDOC2; both pairs appear in the dependency list.
			.Name = "DOC1DRAFT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GDDRAFT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.Members
			.LinkQuery = "IDCREATEDDOC1=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDCREATEDDOC1" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "DOC2DRAFT" 'Do not translate
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "GDDRAFT" 'Do not translate
			.LinkAttributes = LinkAttributeEnum.Members
			.LinkQuery = "IDCREATEDDOC2=<?>" 'Do not translate
			With .LinkProperty
				.Name = "IDCREATEDDOC2" 'Do not translate
				.Value = "ID" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		vField = vFields.newField
		With vField
			.Name = "BRACCOUNT"
			.FType = SAF.SAFTypeLibNET.SAFDataType.adVariant
			.Attributes(ISAFFieldAttributeEnum.SAFFormulaField) = True
			.LinkObject = "BRACCOUNT"
			.LinkAttributes = LinkAttributeEnum.TryLink
			.LinkQuery = "ID=<?>" 'Do not translate
			With .LinkProperty
				.Name = "ID" 'Do not translate
				.Value = "IDBRACCOUNT" 'Do not translate
			End With
		End With
		vFields.Add(vField)

		' SAFSelectTarget names L_CADOCUMENT, and the select query joins it to GDOCUMENT on IDREF
		' = GDOCUMENT.ID, so each result row carries the columns of both tables.
		mData.Attributes(ISAFObjectAttributeEnum.SAFSelectTarget) = "L_CADOCUMENT"
		mData.Attributes(ISAFObjectAttributeEnum.SAFSelectQuery) = "SELECT * " & _
			"FROM L_CADOCUMENT " & _
			"INNER JOIN GDOCUMENT ON L_CADOCUMENT.IDREF = GDOCUMENT.ID"
		' Query is a separate statement on CADOCUMENT; the Query property further down reads and
		' replaces this value.
		mData.Query = "SELECT * FROM CADOCUMENT"

	End Sub

	''' <summary>
	''' Fixed type name; OnAddNew writes the same string into REFTYPE.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			SAFType = "CADocument" 'Do not translate
		End Get
	End Property

	''' <summary>
	''' Forwards to the inner Init, so SAFConnect must already have been set, since that is where
	''' mData is created.
	''' </summary>
	Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		Init = mData.Init
	End Function

	''' <summary>
	''' The inner AddNew runs first so the new record exists when OnAddNew writes REFTYPE; the inner
	''' result is returned, and REFTYPE is written whatever that result was.
	''' </summary>
	Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		AddNew = mData.AddNew
		OnAddNew()
	End Function

	''' <summary>
	''' SAFIsNew is read before the inner Update, so the address filling only touches records being
	''' inserted; existing records keep a DBNull address.
	''' </summary>
	Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		Dim vIsNew As Boolean
		vIsNew = mData.Attributes(ISAFObjectAttributeEnum.SAFIsNew)
		If vIsNew Then
			' A DBNull PartnerAddr becomes a single space before saving; an empty string is not
			' DBNull and is left as it is.
			If IsDBNull(mData.Field("PartnerAddr")) Then 'Do not translate
				mData.Field("PartnerAddr") = " " 'Do not translate
			End If
		End If
		Update = mData.Update
	End Function

	Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate
	End Function

	''' <summary>
	''' OnDelete runs first and raises for a certified or linked document, which leaves this method
	''' before the inner Delete is reached.
	''' </summary>
	Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		OnDelete()
		Delete = mData.Delete()
	End Function

	''' <summary>
	''' Move and the navigation members below forward to the inner object with their arguments
	''' unchanged and return its results; this class keeps no record position of its own.
	''' </summary>
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		Move = mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		FirstRec = mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		LastRec = mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		PrevRec = mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		NextRec = mData.NextRec
	End Function

	Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			Count = mData.Count()
		End Get
	End Property

	''' <summary>
	''' The defaults shown apply when a caller omits arguments through this class; they are passed
	''' on to the inner object as they are.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		Find = mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty()
		End Get
	End Property

	''' <summary>
	''' rows defaults to -1 and includeBookmarks to True; all four arguments are forwarded as given.
	''' </summary>
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal pFields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, pFields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			Fields = mData.Fields()
		End Get
	End Property

	''' <summary>
	''' Reads go straight to the inner object; writes take one of three paths depending on the
	''' value's kind and on whether the name holds a dot.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			Dim vPos As Integer
			Dim vObject As ISAFObject
			' IsReference is True for strings too, hence the extra test that sends strings down
			' the value path. Other objects are assigned with the ordinary set even when pIndex
			' contains a dot, so the split below applies only to strings and value types.
			If IsReference(Value) AndAlso _
				Not TypeOf Value Is String Then

				mData.Field(pIndex) = Value
            Else
                ' CompareMethod.Binary overrides the file's Option Compare Text; for a dot the
                ' result is the same either way.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then 'Do not translate
                    ' SAFObjectSplitFields is switched on for the inner object before the split,
                    ' and nothing in this class switches it off again.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                    ' Only the first dot splits the name. For "OWNER.ID" the dot is at position 6,
                    ' so Left gives "OWNER" and Mid from 7 gives "ID". For "A.B.C", object A
                    ' receives the name "B.C" and is left to handle it itself.
                    vPos = InStr(1, pIndex, ".", CompareMethod.Binary) 'Do not translate
                    ' The part before the dot must name a field holding an object, such as a link
                    ' field; if it yields Nothing, the assignment on the next line throws.
                    vObject = mData.Field(Left(pIndex, vPos - 1))
                    vObject.Field(Mid(pIndex, vPos + 1)) = Value
                Else
                    ' Names without a dot are written through let_Field, the value form of the
                    ' setter.
                    mData.let_Field(pIndex, Value)
                End If
			End If
		End Set
	End Property

	''' <summary>
	''' Order, Filter and Query keep no copy here; each reads and writes the inner object directly.
	''' </summary>
	Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			Order = mData.Order 'Do not translate
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			Filter = mData.Filter 'Do not translate
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	''' <summary>
	''' Setting Query replaces the CADOCUMENT statement set in InitFields for as long as the inner
	''' object lives.
	''' </summary>
	Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			Query = mData.Query 'Do not translate
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			BOF = mData.BOF
		End Get
	End Property

	Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			EOF = mData.EOF
		End Get
	End Property

	''' <summary>
	''' mErrorDescription is refreshed only when the base check fails. After a later successful
	''' check, the SAFErrorDescription attribute still returns the older text.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			Dim vAux As Boolean
			vAux = mData.IsValid
			If Not vAux Then
				' This copy is what Attributes(SAFErrorDescription) returns. The getter answers from
				' mErrorDescription rather than asking mData.
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
				Return False
			Else
				' vAux is True on this path, so both branches return True and the EOF test does
				' not change the result.
				If mData.EOF Then
					Return True
				Else
					Return vAux
				End If
			End If
		End Get
	End Property

	Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	''' <summary>
	''' Six attributes are answered here and all others come from the inner object. The setter
	''' always writes to the inner object, so setting one of the six has no effect on what this
	''' getter returns for it.
	''' </summary>
	Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Dim vParams As ISAFParams

			Select Case index
				Case ISAFObjectAttributeEnum.SafObjectClusteredDef
					' A fresh parameter object is built on every read. Each index entry lists its
					' column under Field_1, and IDREF is named as both Clustered and Primary,
					' matching its SAFPrimary index in InitFields.
					vParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(vParams, "I_CADocument_IDSDINVOICE", "Field_1") = "IDSDINVOICE" 'Do not translate
                    SAFServFunctions.ParamsValue(vParams, "I_CADocument_IDPDINVOICE", "Field_1") = "IDPDINVOICE" 'Do not translate
                    SAFServFunctions.ParamsValue(vParams, "I_CADocument_IDGRARTICLE", "Field_1") = "IDGRARTICLE" 'Do not translate
                    SAFServFunctions.ParamsValue(vParams, "Clustered") = "IDREF"
                    SAFServFunctions.ParamsValue(vParams, "Primary") = "IDREF"
                    Attributes = vParams
				Case ISAFObjectAttributeEnum.SAFDependencies
					' Upper bounds are inclusive, so (37, 2) gives 38 rows of three columns:
					' object name, key column in that object, and a flag. A 39th entry needs the
					' first bound raised to 38, or its index is out of range.
					Dim vDependencies(37, 2) As Object

					' The flag is True only for VDVoucherRow, BDBookingO and DOPosition. Some
					' objects appear more than once with different key columns, such as GDocRel by
					' IDPREVDOC and by IDNEXTDOC, and VPIBalanceDoc by three columns.
					vDependencies(0, 0) = "CADocRow" : vDependencies(0, 1) = "IDCADOCUMENT" : vDependencies(0, 2) = False
					vDependencies(1, 0) = "GDPromptDate" : vDependencies(1, 1) = "IDCADOCUMENT" : vDependencies(1, 2) = False
					vDependencies(2, 0) = "CPMovementRow" : vDependencies(2, 1) = "IDCADOCUMENT" : vDependencies(2, 2) = False
					vDependencies(3, 0) = "VDVoucherRow" : vDependencies(3, 1) = "IDSOURCEDOC" : vDependencies(3, 2) = True
					vDependencies(4, 0) = "GRComment" : vDependencies(4, 1) = "IDGDOCUMENT" : vDependencies(4, 2) = False
					vDependencies(5, 0) = "GDocRel" : vDependencies(5, 1) = "IDPREVDOC" : vDependencies(5, 2) = False
					vDependencies(6, 0) = "GDocRel" : vDependencies(6, 1) = "IDNEXTDOC" : vDependencies(6, 2) = False
					vDependencies(7, 0) = "GDTax" : vDependencies(7, 1) = "IDGDOCUMENT" : vDependencies(7, 2) = False
					vDependencies(8, 0) = "BBooking" : vDependencies(8, 1) = "IDDOC" : vDependencies(8, 2) = False
					vDependencies(9, 0) = "BDBookingO" : vDependencies(9, 1) = "IDSOURCEDOC" : vDependencies(9, 2) = True
					vDependencies(10, 0) = "BTBooking" : vDependencies(10, 1) = "IDDOC" : vDependencies(10, 2) = False
					vDependencies(11, 0) = "BPBookingRow" : vDependencies(11, 1) = "IDDOC" : vDependencies(11, 2) = False
					vDependencies(12, 0) = "BPDaybookRow" : vDependencies(12, 1) = "IDGDOCUMENT" : vDependencies(12, 2) = False
					vDependencies(13, 0) = "VPBalanceVoucher" : vDependencies(13, 1) = "IDGDOCUMENT" : vDependencies(13, 2) = False
					vDependencies(14, 0) = "VPBalanceDoc" : vDependencies(14, 1) = "IDGDOCUMENT" : vDependencies(14, 2) = False
					vDependencies(15, 0) = "VPIBalanceRow" : vDependencies(15, 1) = "IDGDOCUMENT" : vDependencies(15, 2) = False
					vDependencies(16, 0) = "VPIBalanceDoc" : vDependencies(16, 1) = "IDGDOCUMENT" : vDependencies(16, 2) = False
					vDependencies(17, 0) = "VPIBalanceDoc" : vDependencies(17, 1) = "IDSOURCEDOC" : vDependencies(17, 2) = False
					vDependencies(18, 0) = "VPIBalanceDoc" : vDependencies(18, 1) = "IDSDINVOICE" : vDependencies(18, 2) = False
					vDependencies(19, 0) = "VPIMadeOutVoucher" : vDependencies(19, 1) = "IDGDOCUMENT" : vDependencies(19, 2) = False
					vDependencies(20, 0) = "VPIMadeOutDoc" : vDependencies(20, 1) = "IDGDOCUMENT" : vDependencies(20, 2) = False
					vDependencies(21, 0) = "VPIMadeOutPenalty" : vDependencies(21, 1) = "IDGDOCUMENT" : vDependencies(21, 2) = False
					vDependencies(22, 0) = "VPFlowRow" : vDependencies(22, 1) = "IDGDOCUMENT" : vDependencies(22, 2) = False
					vDependencies(23, 0) = "VPFlowDoc" : vDependencies(23, 1) = "IDGDOCUMENT" : vDependencies(23, 2) = False
					vDependencies(24, 0) = "VPSettlVoucher" : vDependencies(24, 1) = "IDGDOCUMENT" : vDependencies(24, 2) = False
					vDependencies(25, 0) = "VPSettlDoc" : vDependencies(25, 1) = "IDGDOCUMENT" : vDependencies(25, 2) = False
					vDependencies(26, 0) = "SAFBTransaction" : vDependencies(26, 1) = "IDSOURCEDOC" : vDependencies(26, 2) = False
					vDependencies(27, 0) = "SAFBTransaction" : vDependencies(27, 1) = "IDGDOCUMENT" : vDependencies(27, 2) = False
					vDependencies(28, 0) = "VPTelebankRow" : vDependencies(28, 1) = "IDGDOCUMENT" : vDependencies(28, 2) = False
					vDependencies(29, 0) = "DOPosition" : vDependencies(29, 1) = "IDGDOCUMENT" : vDependencies(29, 2) = True
					vDependencies(30, 0) = "DDStoreDRow" : vDependencies(30, 1) = "IDGDOCUMENT" : vDependencies(30, 2) = False
					vDependencies(31, 0) = "DDStoreDRow" : vDependencies(31, 1) = "IDDOC" : vDependencies(31, 2) = False
					vDependencies(32, 0) = "SAFNoteRow" : vDependencies(32, 1) = "IDGDOCUMENT" : vDependencies(32, 2) = False
					vDependencies(33, 0) = "SAFNote" : vDependencies(33, 1) = "IDGDOCUMENT" : vDependencies(33, 2) = False
					vDependencies(34, 0) = "GDDraft" : vDependencies(34, 1) = "IDCREATEDDOC1" : vDependencies(34, 2) = False
					vDependencies(35, 0) = "GDDraft" : vDependencies(35, 1) = "IDCREATEDDOC2" : vDependencies(35, 2) = False
					vDependencies(36, 0) = "BPGLedgerRow" : vDependencies(36, 1) = "IDGDOCUMENT" : vDependencies(36, 2) = False
                    vDependencies(37, 0) = "VPIKMDInf" : vDependencies(37, 1) = "IDGDOCUMENT" : vDependencies(37, 2) = False
                    Return vDependencies
				Case ISAFObjectAttributeEnum.SAFErrorDescription
					Return mErrorDescription
				' Both stored-procedure attributes are answered False regardless of what the inner
				' object holds.
				Case ISAFObjectAttributeEnum.SAFDBDeleteWProc
					Return False
				Case ISAFObjectAttributeEnum.SAFDBInsertWProc
					Return False
				Case ISAFObjectAttributeEnum.SAFNaturalTable
					Return 6
				Case Else
					' Any index not listed above is read from the inner object.
					Attributes = mData.Attributes(index)
			End Select
		End Get

		Set(ByVal Value As Object)

			' Same split as the Field setter: objects other than strings use the ordinary set,
			' while strings and value types use let_Attributes.
			If IsReference(Value) AndAlso _
				Not TypeOf Value Is String Then

				mData.Attributes(index) = Value

			Else

				mData.let_Attributes(index, Value)

			End If

		End Set
	End Property

	''' <summary>
	''' Tag is kept on the inner object, not in this class.
	''' </summary>
	Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property


	Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect

		Get
			SAFConnect = mSAFConnect
		End Get

		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)

			' The new connection is always stored, but the inner object is built only on the first
			' set; later sets change mSAFConnect while the inner object keeps the connection it
			' was given at creation.
			mSAFConnect = Value
			' The order of steps matters: mData must exist before its Parent and SAFConnect are
			' set, and InitFields works on the inner object's Fields, so it runs last.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's Parent is this wrapper, not mParent.
                mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If

		End Set

	End Property

	''' <summary>
	''' Kept only in mParent; it is never passed to the inner object, whose Parent stays this
	''' wrapper.
	''' </summary>
	Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
	End Property

End Class
