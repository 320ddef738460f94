' Wraps an inner framework object, mData, and exposes it as a COM-visible data object for a
' capital-assets table, passing almost every interface member straight through to it. Assigning
' SAFConnect creates mData from the connection and defines its field schema and base query, so it
' must be assigned before any other member is used, since every other member dereferences mData.
' IsValid, Update and Attributes add this table's own rules: a non-empty Code, default DXCode and
' ExportCode values, a fresh TS, one cleared SYS_FLAGS bit and a uniqueness check before the save
' is delegated. Attributes also answers index-definition and dependency requests locally, and
' mErrorDescription carries this class's error text back through the SAFErrorDescription
' attribute.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Microsoft.VisualBasic.DateAndTime

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ProgId("CRCapitalAssets_NET.CRCapitalAssets")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class CRCapitalAssets
Implements ISAFObject

  ''' <summary>
  ''' Connection given through the SAFConnect setter; its Parent is used to create parameter sets
  ''' and translate messages, and GetUserOption decides how Update treats DXCode.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner implementation that owns the fields, records, query and cursor; it is created once, on
  ''' the first SAFConnect assignment, and Nothing until then.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Only stored and returned by the Parent property; the inner object's Parent is set to this
  ''' instance instead.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Last error text written by IsValid or Update; the Attributes getter returns it for
  ''' SAFErrorDescription in place of the inner object's own text.
  ''' </summary>
  Private mErrorDescription As String = ""
  
  Public ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' The inner object's validity is checked first, and its error text is copied so the
      ' SAFErrorDescription getter can return it.
      If mData.IsValid = False Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
        Return False
      End If
      ' With no current record there is nothing to check, so an empty set or a position past the
      ' end counts as valid.
      If mData.EOF = True Then Return True
      ' IsDBNull must be tested first, and OrElse stops there, because CStr on DBNull would throw.
      ' For a missing Code the message is the translated "Code" joined directly to the translated
      ' "Err_MustHaveAValue" text, with no separator added here.
      If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
        mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.lUser) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.lUser)
        Return False
      End If

      ISAFObject_IsValid = True

    End Get
  End Property
  
  Public Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

    ' params is ByRef, so a parameter set created here is handed back to the caller.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams()
      ' A pID of 0 means no ID entry; any other value is stored under "ID" with key "1". When the
      ' caller passes its own params, pID is not used at all.
      If pID <> 0 Then
        SAFServFunctions.ParamsValue(params, "ID", "1") = pID
      End If
    End If

    ' The inner Execute is always called with 0 as its third argument, whatever pID was.
    Return mData.Execute(name, params, 0)
  End Function
  
  ''' <summary>
  ''' Clears the inner field list and rebuilds it, so fields are added in the order below; runs
  ''' once, from the first SAFConnect assignment.
  ''' </summary>
  Private Sub InitFields()

    Dim list As ISAFFields
    list = mData.Fields
    list.Clear()

    Dim wField As ISAFField

    ' Integer primary key, matching the "Primary" and "Clustered" entries in the
    ' SafObjectClusteredDef attribute.
    wField = list.newField
    With wField
      .Name = "ID"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .IndexType = IndexTypeEnum.INDEX_PRIMARY
    End With
    list.Add(wField)

    ' Update clears bit &H100 of this value on every save.
    wField = list.newField
    With wField
      .Name = "SYS_FLAGS"
      .FType = SAFDataType.SAFFlags
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "RECORD_STATE"
      .FType = SAFDataType.TYPE_STRING
      .Size = 1
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    ' Update overwrites this with Now on every save.
    wField = list.newField
    With wField
      .Name = "TS"
      .FType = SAFDataType.TYPE_TIMESTAMP
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
    End With
    list.Add(wField)

    ' Indexed to match the I_CRCapitalAssets_NAME entry of the clustered definition.
    wField = list.newField
    With wField
      .Name = "NAME"
      .FType = SAFDataType.TYPE_STRING
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.ATT_CASEINSENSITIVE) = True
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
      .IndexType = IndexTypeEnum.INDEX_INDEXED
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDEPRECIATEDCOSTREF"
      .FType = SAFDataType.TYPE_FLOAT8
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDEPRECIATEDCOST"
      .FType = SAFDataType.TYPE_FLOAT8
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IBASICCOSTREF"
      .FType = SAFDataType.TYPE_FLOAT8
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IBASICCOST"
      .FType = SAFDataType.TYPE_FLOAT8
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "FILESOURCE"
      .FType = SAFDataType.TYPE_STRING
      .Size = 512
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    ' Update fills this from GetDXCode only while it is empty.
    wField = list.newField
    With wField
      .Name = "EXPORTCODE"
      .FType = SAFDataType.TYPE_STRING
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.ATT_CASEINSENSITIVE) = True
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "DXCODE"
      .FType = SAFDataType.TYPE_STRING
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.ATT_CASEINSENSITIVE) = True
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
      ' DXCODE and CODE are the unique indexes. They must stay in step with
      ' U_CRCapitalAssets_DXCODE and U_CRCapitalAssets_CODE in SafObjectClusteredDef.
      .IndexType = IndexTypeEnum.INDEX_UNIQUE
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "DESCRIPTION"
      .FType = SAFDataType.TYPE_MEMO
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    ' IsValid rejects the record when this value is DBNull or empty.
    wField = list.newField
    With wField
      .Name = "CODE"
      .FType = SAFDataType.TYPE_STRING
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.ATT_CASEINSENSITIVE) = True
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
      .IndexType = IndexTypeEnum.INDEX_UNIQUE
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "CHARGETO"
      .FType = SAFDataType.TYPE_TIMESTAMP
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "CATEGORY"
      .FType = SAFDataType.TYPE_STRING
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.ATT_CASEINSENSITIVE) = True
      .Attributes(ISAFFieldAttributeEnum.ATT_SYSTEM) = True
    End With
    list.Add(wField)


    ' Each ID-prefixed integer below is a not-null foreign key; the TYPE_DATAOBJECT field of the
    ' matching name further down reads the linked row through it.
    wField = list.newField
    With wField
      .Name = "IDCRCAPITALASSETSCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
      .IndexType = IndexTypeEnum.INDEX_INDEXED
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDREALEXPENSEACCOUNT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
      .IndexType = IndexTypeEnum.INDEX_INDEXED
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDASSETSACCOUNT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
      .IndexType = IndexTypeEnum.INDEX_INDEXED
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDAMORTACCOUNT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
      .IndexType = IndexTypeEnum.INDEX_INDEXED
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDEXPENSEACCOUNT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
      .IndexType = IndexTypeEnum.INDEX_INDEXED
    End With
    list.Add(wField)

    ' Unlike the four keys above, IDGRUNIT and IDSAFFILE get no IndexType and no entry in the
    ' clustered definition.
    wField = list.newField
    With wField
      .Name = "IDGRUNIT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "IDSAFFILE"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
      .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
    End With
    list.Add(wField)

    ' Link field: LinkProperty pairs the target object's ID with this row's IDCRCAPITALASSETSCAT
    ' for the ID=<?> query, and LATT_SINGLEROW limits the link to one related row.
    wField = list.newField
    With wField
      .Name = "CRCAPITALASSETSCAT"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "CRCAPITALASSETSCAT"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDCRCAPITALASSETSCAT"
      End With
    End With
    list.Add(wField)

    ' The next four link fields all point at BRACCOUNT, each through its own key column, so one
    ' asset can reach four different accounts.
    wField = list.newField
    With wField
      .Name = "REALEXPENSEACCOUNT"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "BRACCOUNT"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDREALEXPENSEACCOUNT"
      End With
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "ASSETSACCOUNT"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "BRACCOUNT"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDASSETSACCOUNT"
      End With
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "AMORTACCOUNT"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "BRACCOUNT"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDAMORTACCOUNT"
      End With
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "EXPENSEACCOUNT"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "BRACCOUNT"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDEXPENSEACCOUNT"
      End With
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "GRUNIT"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "GRUNIT"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRUNIT"
      End With
    End With
    list.Add(wField)

    wField = list.newField
    With wField
      .Name = "SAFFILE"
      .FType = SAFDataType.TYPE_DATAOBJECT
      .LinkObject = "SAFFILE"
      .LinkAttributes = LinkAttributeEnum.LATT_SINGLEROW
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDSAFFILE"
      End With
    End With
    list.Add(wField)


    ' Init query
    mData.Query = "SELECT * FROM CRCAPITALASSETS"

  End Sub

  ''' <summary>
  ''' Fixed type name, independent of the connection or the data.
  ''' </summary>
  Public ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      Return "CRCapitalAssets"
    End Get
  End Property
  
  Public Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    Return mData.Init()
  End Function
  
  Public Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    
    ' Returns the inner AddNew result; no defaults are set here, as DXCode, ExportCode, TS and
    ' SYS_FLAGS are only filled in Update.
    ISAFObject_AddNew = mData.AddNew
    
  End Function
  
  ''' <summary>
  ''' Private, but reachable through the ISAFObject interface. Steps run in order: DXCode, control
  ''' fields, ExportCode, uniqueness check, and only then the inner save.
  ''' </summary>
  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

    'Update DXCode
    If CStr(mData.Field("DXCode")) = "" Then
      ' A blank DXCode is generated from the current record through GetDXCode.
      mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
    Else
      ' When the user option UpdateRegisterXML is true (default 0, so false), an existing DXCode
      ' is replaced by Code on every save.
      If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
        mData.Field("DXCode") = mData.Field("Code")
      End If
    End If

    'Update control fields
    mData.Field("TS") = Now
    ' x And (x Xor &H100) clears bit &H100 and keeps every other bit. With &H105, the Xor gives
    ' &H005 and the And gives &H005; with &H005, the Xor gives &H105 and the And still gives
    ' &H005.
    mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))

    ' GetDXCode is called a second time here, so ExportCode is computed after the DXCode step
    ' above has already run.
    If CStr(mData.Field("ExportCode")) = "" Then mData.Field("ExportCode") = SAFServFunctions.GetDXCode(mData, "")

    'Check unique fields
    Dim wError As String
    ' An empty result means no unique field clashes; any other text is treated as the error
    ' message.
    wError = SAFServFunctions.CheckUniqueFields(mData)

    ' A duplicate cancels the pending edit and writes the message to the inner object's error
    ' description and to mErrorDescription, which this class's SAFErrorDescription getter returns.
    If wError <> "" Then
      ISAFObject_CancelUpdate()
      ' The inner object is taken out of silent mode before the error text is stored on it.
      mData.Attributes(ISAFObjectAttributeEnum.ATT_ISSILENT) = False
      mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = wError
      mErrorDescription = wError
      Return False
    End If

    'Do the job of save/update
    ISAFObject_Update = mData.Update

  End Function
  
  ''' <summary>
  ''' Also called from Update when a uniqueness check fails, which drops the pending edit.
  ''' </summary>
  Public Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate()
  End Function
  
  Public Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete
  End Function
  
  Public Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ' Offset and start are passed through unchanged; no bookmark handling is done here.
    Return mData.Move(off, start)
  End Function
  
  Public Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function
  
  Public Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function
  
  Public Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function
  
  Public Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function
  
  ''' <summary>
  ''' Record count as reported by the inner object.
  ''' </summary>
  Public ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property
    
  ' Requery the record
  Public Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    ' All three flags are forwarded unchanged to the inner Requery.
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function
  
  'Find record
  Public Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
    ' The search text and direction go to the inner object without any parsing here.
    Return mData.Find(vFind, direction)
  End Function
  
  Public Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    ' Replaces the inner structure with newFields, which may differ from the list InitFields
    ' built.
    Return mData.ChangeStructure(newFields)
  End Function
  Public ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property
  
  Public Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    ' Defaults such as rows = -1 are forwarded as given; their meaning is left to the inner
    ' GetRows.
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  Public ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property
  ''' <summary>
  ''' The getter reads straight from the inner object, so dotted names are only split on assignment.
  ''' </summary>
  Public Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)

      ' Objects other than strings are assigned through the property's Set path; strings and value
      ' types go through let_Field.
      If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
        mData.Field(pIndex) = Value
      Else
        ' A dotted name such as "CRCAPITALASSETSCAT.CODE" is split at its first dot: Left gives
        ' "CRCAPITALASSETSCAT", Mid gives "CODE", and the value is set on that linked object. For
        ' "A.B.C", field "B.C" is set on object A.
        If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
          ' SAFObjectSplitFields is switched on here and never switched back in this class.
          mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
          Dim wPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
          ' CType throws InvalidCastException if the named field does not hold an ISAFObject.
          CType(mData.Field(Left(pIndex, wPos - 1)), ISAFObject).Field(Mid(pIndex, wPos + 1)) = Value
        Else
          mData.let_Field(pIndex, Value)
        End If
      End If

    End Set
  End Property
  ''' <summary>
  ''' Order, Filter and Query are plain pass-throughs to the inner object.
  ''' </summary>
  Public Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property
  Public Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property
  ''' <summary>
  ''' InitFields sets the starting query to select everything from CRCAPITALASSETS; assigning here
  ''' replaces it.
  ''' </summary>
  Public Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
    End Set
  End Property
  Public ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property
  Public ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property
  Public Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property

  ''' <summary>
  ''' A few attribute indexes are answered locally; every other index is read from the inner object.
  ''' </summary>
  Public Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get

      Select Case index

        ' A new parameter set is built on each read, naming the clustered and primary key plus one
        ' entry per index, with its uniqueness flag and its field.
        Case ISAFObjectAttributeEnum.SafObjectClusteredDef
          Dim wParams As ISAFParams
          wParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(wParams, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(wParams, "Primary") = "ID"
          SAFServFunctions.ParamsValue(wParams, "I_CRCapitalAssets_NAME", "Field_1") = "NAME"
          SAFServFunctions.ParamsValue(wParams, "U_CRCapitalAssets_DXCODE", "Unique") = True
          SAFServFunctions.ParamsValue(wParams, "U_CRCapitalAssets_DXCODE", "Field_1") = "DXCODE"
          SAFServFunctions.ParamsValue(wParams, "U_CRCapitalAssets_CODE", "Unique") = True
          SAFServFunctions.ParamsValue(wParams, "U_CRCapitalAssets_CODE", "Field_1") = "CODE"
          SAFServFunctions.ParamsValue(wParams, "I_CRCapitalAssets_IDCRCAPITALASSETSCA", "Field_1") = "IDCRCAPITALASSETSCAT"
          SAFServFunctions.ParamsValue(wParams, "I_CRCapitalAssets_IDREALEXPENSEACCOUN", "Field_1") = "IDREALEXPENSEACCOUNT"
          SAFServFunctions.ParamsValue(wParams, "I_CRCapitalAssets_IDASSETSACCOUNT", "Field_1") = "IDASSETSACCOUNT"
          SAFServFunctions.ParamsValue(wParams, "I_CRCapitalAssets_IDAMORTACCOUNT", "Field_1") = "IDAMORTACCOUNT"
          SAFServFunctions.ParamsValue(wParams, "I_CRCapitalAssets_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
          Return wParams

        Case ISAFObjectAttributeEnum.SAFDependencies
          ' Four rows of three values each: a dependent object, its column that refers to this
          ' record's ID, and a flag that is True only for CADocRow.
          Dim linked_from(,) As Object = {{"CADocRow", "IDCRCAPITALASSETS", True}, {"CPMovementRow", "IDCRCAPITALASSETS", False}, {"CPReportRow", "IDCRCAPITALASSETS", False}, {"CPSummaryRow", "IDCRCAPITALASSETS", False}}
          Return linked_from

        ' Returns this class's own error text, not the inner object's.
        Case ISAFObjectAttributeEnum.SAFErrorDescription
          Return mErrorDescription

        ' ATT_UPDATING and ATT_RECINERROR always report False, whatever state the inner object is
        ' in.
        Case ISAFObjectAttributeEnum.ATT_UPDATING
          Return False

        Case ISAFObjectAttributeEnum.ATT_RECINERROR
          Return False

        ' Fixed constant returned for every instance.
        Case ISAFObjectAttributeEnum.ATT_VTABLEID
          Return &HBF6

        Case Else
          Return mData.Attributes(index)

      End Select

    End Get
    Set(ByVal Value As Object)
      ' Mirrors the Field setter's split between Set and Let assignment. Setting
      ' SAFErrorDescription here reaches only the inner object, so the getter above still returns
      ' mErrorDescription.
      If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
        mData.Attributes(index) = Value
      Else
        mData.let_Attributes(index, Value)
      End If
    End Set
  End Property
  ''' <summary>
  ''' Tag is kept on the inner object, not in this class.
  ''' </summary>
  Public Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property

  Public Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal Value As ISAFConnect)
      ' Only the first assignment, while mData is Nothing, builds the inner object. Later
      ' assignments change mSAFConnect alone, and mData keeps the connection it was given first.
      mSAFConnect = Value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        ' Parent and SAFConnect are set on the inner object before InitFields fills its field
        ' list.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored only in mParent and never passed on to the inner object.
  ''' </summary>
  Public Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal Value As ISAFObject)
      mParent = Value
    End Set
  End Property
End Class
