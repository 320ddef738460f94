' Report-row records exposed to COM through ISAFObject, with almost every member forwarding to an
' inner ISAFObject held in mData. Assigning SAFConnect is the entry point: the first assignment
' gets mData from the connection, makes this class its parent and builds the column schema with
' InitFields. Any other member used before that fails, because mData is still Nothing. Three
' members add their own logic: Field writes can reach into a referenced object through a dotted
' name, Attributes supplies index definitions, lock flags and the stored error text, and IsValid
' records the error text when validation fails.
Option Strict On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None combined with ComDefaultInterface means COM clients reach this class
''' only through ISAFObject, created by the ProgId given here; all members are private interface
''' implementations.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
 ComVisible(True), _
 ProgId("CPReportRow_NET.CPReportRow"), _
 ComDefaultInterface(GetType(ISAFObject))> _
Public Class CPReportRow
  Implements ISAFObject

#Region "Implements ISAFObject"


    ''' <summary>
    ''' Set through the SAFConnect property. Execute and Attributes both use its Parent to create
    ''' new ISAFParams objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work. It is created once, on the first SAFConnect
    ''' assignment, and is never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent; mData's own parent is this instance, not this value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Starts empty and is written only by IsValid when validation fails, so it can still hold text
    ''' from an earlier failed check.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Forwards to mData.Execute. params is ByRef, so a params object created here is handed back
    ''' to the caller. pID is used only when no params are passed: Execute("X", , 42) sends new
    ''' params holding 42 under "ID", Execute("X") sends empty new params, and with caller params
    ''' any pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ISAFObject_Execute = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the schema by clearing mData's fields and adding them in a fixed order: the ID key,
    ''' SYS_FLAGS, the stored value columns, the integer foreign keys, and then one reference field
    ''' per foreign key. It ends by setting the base query. Because the collection is cleared first,
    ''' running it again rebuilds the list instead of adding duplicates.
    ''' </summary>
    Private Sub InitFields()
        Dim ff As ISAFFields, f As ISAFField
        ff = mData.Fields
        Call ff.Clear()
        ' Each field is created by the collection, configured inside the With block and then
        ' added. The variable f is reused for the next field.
        f = ff.newField
        With f
            .Name = "ID"
            .FType = SAFDataType.saftINTEGER
            ' ID is the primary key; Attributes(SafObjectClusteredDef) also names ID as the
            ' clustered and primary index, so both places must change together.
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.safIdxPRIMARYKEY
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.saftCURRENCY
            ' This column and every value column after it, down to AMOUNTREF, carry
            ' safFldNOUPDATE. SYS_FLAGS and the ID columns do not.
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "QUANTITY"
            .FType = SAFDataType.saftFLOAT
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "DOCDATE"
            .FType = SAFDataType.saftDATE
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "DEPRECIATIONRATE"
            .FType = SAFDataType.saftFLOAT
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "CHARGETO"
            .FType = SAFDataType.saftDATE
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "BASICCOST"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "BASICCOSTBASE"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "BASICCOSTREF"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTYEAR"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTYEARBASE"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTYEARREF"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTMONTH"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTMONTHBASE"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTMONTHREF"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNT"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTBASE"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "AMOUNTREF"
            .FType = SAFDataType.saftCURRENCY
            .Attributes(ISAFFieldAttributeEnum.safFldNOUPDATE) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDCPREPORT"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            ' This secondary key corresponds to the I_CPReportRow_IDCPREPORT index listed under
            ' SafObjectClusteredDef.
            .IndexType = IndexTypeEnum.safIdxSECONDARYKEY
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            ' This and the following ID columns are NOT NULL foreign keys with no IndexType. Only
            ' IDCPREPORT gets a secondary index.
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDCRCAPITALASSETSCAT"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDCRCAPITALASSETS"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDDRSTORE"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "IDCADOCROW"
            .FType = SAFDataType.saftINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            ' Each reference field is paired with the integer column named the same with an ID
            ' prefix. LinkProperty maps the linked object's ID to that column, and LinkQuery
            ' "ID=<?>" is the lookup form. Adding a new reference means adding both the integer
            ' column and its reference field.
            .Name = "CPREPORT"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "CPREPORT"
            ' All reference fields use safLinkNOUPDATE.
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCPREPORT"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "CRCAPITALASSETSCAT"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "CRCAPITALASSETSCAT"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCRCAPITALASSETSCAT"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "CRCAPITALASSETS"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "CRCAPITALASSETS"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCRCAPITALASSETS"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "DRSTORE"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "GRCOMPANY"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "GRPROJECT"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "GRARTICLE"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "BRACCOUNT"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        Call ff.Add(f)
        f = ff.newField
        With f
            .Name = "CADOCROW"
            .FType = SAFDataType.saftREFERENCE
            .LinkObject = "CADOCROW"
            .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCADOCROW"
            End With
        End With
        Call ff.Add(f)
        ' Set only after the fields exist; the Query property can later replace this statement.
        mData.Query = "SELECT * FROM CPREPORTROW"
    End Sub

  Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      ' Fixed type name, independent of the ProgId.
      ISAFObject_SAFType = "CPReportRow"
    End Get
  End Property

  ''' <summary>
  ''' Forwards only; the schema is already in place from the SAFConnect setter.
  ''' </summary>
  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    ISAFObject_Init = mData.Init

  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    ISAFObject_AddNew = mData.AddNew()
  End Function

  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    ISAFObject_Update = mData.Update()
  End Function

  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ISAFObject_CancelUpdate = mData.CancelUpdate
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    ISAFObject_Delete = mData.Delete()
  End Function

  ''' <summary>
  ''' start is passed through as given, Nothing by default.
  ''' </summary>
  Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ISAFObject_Move = mData.Move(off, start)
  End Function

  Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    ISAFObject_FirstRec = mData.FirstRec()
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
      ISAFObject_Count = mData.Count
    End Get
  End Property

  ''' <summary>
  ''' The default flags pass through unchanged: member query on, deep off, local query off.
  ''' </summary>
  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindNEXT) As Boolean Implements ISAFObject.Find
    ISAFObject_Find = mData.Find(vFind, direction)
  End Function

  Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  ''' <summary>
  ''' The default rows of -1 is handed to mData as is; this method does not interpret it.
  ''' </summary>
  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      ISAFObject_Fields = mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Reads pass the index straight to mData, so a dotted name is not split on read. Only the setter
  ''' handles the dot path.
  ''' </summary>
  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      ISAFObject_Field = mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      ' IsReference is also True for strings, so strings are excluded here. Strings and value
      ' types go through let_Field, and other objects are assigned as references through Field.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      Else
        ' Only the first dot splits the name. For "CPREPORT.ID", ind is 9, topInd is "CPREPORT"
        ' and propInd is "ID". For "A.B.C", "B.C" is passed on whole to the referenced object.
        If InStr(1, pIndex, ".") > 0 Then
          ' Set on mData before the referenced object is resolved, and never reset afterwards.
          mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
          Dim ind As Integer = InStr(1, pIndex, ".")
          Dim topInd As String = Left(pIndex, ind - 1)
          Dim propInd As String = Mid(pIndex, ind + 1)
          ' The field named before the dot must hold an ISAFObject, such as one of the reference
          ' fields; otherwise CType throws.
          Dim refObj As ISAFObject = CType(mData.Field(topInd), ISAFObject)
          refObj.Field(propInd) = value
        Else
          mData.let_Field(pIndex, value)
        End If
      End If
    End Set
  End Property

  Private Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      ISAFObject_Order = mData.Order
    End Get
    Set(ByVal value As String)
      ' Forwards without checks; the value is handed to mData as is.
      mData.Order = value
    End Set
  End Property

  Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      ISAFObject_Filter = mData.Filter
    End Get
    Set(ByVal value As String)
      mData.Filter = value
    End Set
  End Property

  Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      ISAFObject_Query = mData.Query
    End Get
    Set(ByVal value As String)
      ' Replaces the SELECT statement set in InitFields.
      mData.Query = value
    End Set
  End Property

  Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  ''' <summary>
  ''' When mData fails validation, its error text is copied into mErrorDescription so that
  ''' Attributes(SAFErrorDescription) can return it. A passing check leaves the previous text in place.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      Dim res As Boolean

      ' When the check fails, the text is read from mData at that moment, and the method returns
      ' False at once.
      res = mData.IsValid

      If Not res Then
        mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
        Return False
      End If

      If mData.EOF Then Return True

      Return res
    End Get
  End Property


  Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      ' Bookmark values come from mData and are meant to be passed back to mData unchanged.
      Return mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property

  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      ' Four attributes are answered here and never consult mData; all others are forwarded.
      Select Case index

        Case ISAFObjectAttributeEnum.SafObjectClusteredDef
          ' A new params object is built on every read. It declares the clustered and primary
          ' index on ID and the secondary index I_CPReportRow_IDCPREPORT on its first field
          ' IDCPREPORT, matching the IndexType values set in InitFields.
          Dim defParams As ISAFParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(defParams, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(defParams, "Primary") = "ID"
          SAFServFunctions.ParamsValue(defParams, "I_CPReportRow_IDCPREPORT", "Field_1") = "IDCPREPORT"
          Return defParams

        ' Returns the text saved by IsValid, not mData's current error description.
        Case ISAFObjectAttributeEnum.SAFErrorDescription
          Return mErrorDescription

        ' Both lock attributes always report False here, even if a value is set through the
        ' setter.
        Case ISAFObjectAttributeEnum.safObjMASTERLOCK
          Return False

        Case ISAFObjectAttributeEnum.safObjMEMBERLOCK
          Return False

        Case Else
          Return mData.Attributes(index)
      End Select

    End Get
    Set(ByVal value As Object)
      ' Same split as the Field setter: object references other than strings are assigned as
      ' references, and strings and value types go through let_Attributes. Writes always reach
      ' mData, even for the four attributes the getter answers itself.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
      End If
    End Set
  End Property

  Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal value As Object)
      ' Forwards in both directions; the value is kept only inside mData.
      mData.Tag = value
    End Set
  End Property

  Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
      ' Later assignments replace only mSAFConnect. mData keeps the connection it received on the
      ' first assignment.
      mSAFConnect = value
      If mData Is Nothing Then
        ' Order matters: mData must exist, know its parent and have its connection before
        ' InitFields reads mData.Fields.
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        Call InitFields()
      End If
    End Set
  End Property

  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal value As ISAFObject)
      ' Stored only; it does not change mData.Parent, which stays this instance.
      mParent = value
    End Set
  End Property

#End Region

End Class
