' Wraps a generic data object obtained from the connection and adds the rules for the capital
' asset category table: its field layout, a required Code, DXCode handling and a uniqueness check
' on save, aggregation of records, and fixed answers for some attributes. Nearly every interface
' member passes straight through to mData. Setting SAFConnect must come first, because that
' assignment creates mData and builds the fields, and until then any delegated member has no
' object to call. mErrorDescription is written by IsValid and Update and read back through
' Attributes(SAFErrorDescription). Option Compare Text makes the string comparisons and InStr
' calls here case-insensitive.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), ComVisible(True), _
ProgId("CRCapitalAssetsCat_NET.CRCapitalAssetsCat"), ClassInterface(ClassInterfaceType.None)> _
Public Class CRCapitalAssetsCat
    Implements ISAFObject

    ''' <summary>
    ''' Set through the SAFConnect property and used for translation, parameter creation, ad hoc
    ''' queries, audit checks, logging and user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The generic implementation that almost every member delegates to; it stays Nothing until the
    ''' first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' The last error from IsValid or Update; the SAFErrorDescription attribute returns this value
    ''' rather than asking mData.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' mData's own checks run first, and their message is copied so that this class's error
            ' attribute reports it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            ' At EOF there is no current record, so the empty set counts as valid and the field
            ' check is skipped.
            If mData.EOF Then
                Return True
            End If
            'Begin Custom Validation Code
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field name followed by the translated error text.
                ' Attributes(SAFErrorDescription) returns it.
                mErrorDescription = _
                    mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & _
                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
                Return False
            End If
            Return True
            'End Custom Validation Code
        End Get
    End Property
    'GENERIC FUNCTIONALITY
    'Generic aggregation code
    Private Function AggregateRecords(ByRef params As ISAFParams) As Object
        ' The result stays Nothing, not False, when any source record fails, and becomes True only
        ' when every one succeeds.
        Dim functionReturnValue As Object = Nothing
        Dim vID As Integer, aro As ISAFObject
        Dim aOK As Boolean = True, ap As ISAFParams
        ' Each child under "ID" holds one source record ID. AggrRec gets the whole params, which
        ' also carry TargetID. A failure does not stop the loop, so the remaining IDs are still
        ' processed.
        For Each ap In ParamsObject(params, "ID")
            vID = ParamsValue(ap, "")
            ' The Integer converts to Boolean, so an ID of 0 is False and is skipped without
            ' calling AggrRec.
            If vID AndAlso Not AggrRec(mData, vID, params) Then
                aOK = False
            End If
        Next
        If aOK Then
            ' The log entry is written only when GetAudit returns 4 for REGISTER on this type.
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, 4) = 4 Then
                ' TargetID goes through Val and then CInt, so "12abc" becomes 12 and non-numeric
                ' text becomes 0. That number is what goes into the SQL.
                aro = mSAFConnect.Parent.InitObject( _
                    "SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CInt(Val(ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.rsDocument)
                ' If no target row is found, nothing is logged. The log records the raw TargetID
                ' parameter and the target's Code.
                If Not aro.EOF Then mSAFConnect.WriteLog(LogActionEnum.aUpdate, ISAFObject_SAFType, _
                    ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", aro.Field("Code"), 0)
                aro = Nothing
            End If
            functionReturnValue = True
        End If
        Return functionReturnValue
    End Function
    'END GENERIC FUNCTIONALITY

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a set created here goes back to the caller. A nonzero pID is stored
        ' under ID/"1", the child list that AggregateRecords walks.
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams()
            If (pID) Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Under Option Compare Text the name matches in any letter case, for example
        ' "aggregaterecords".
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)

            ' pID is not passed on here; it reaches mData only through the params created above,
            ' and only when the caller gave no params.
            Case Else
                'MAYBE A QUERY
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Clears the field list and rebuilds it in a fixed order, then sets the default query. It is
    ''' called once, when the first SAFConnect assignment creates mData.
    ''' </summary>
    Private Sub InitFields()

        Dim dxf As ISAFFields = mData.Fields, df As ISAFField

        dxf.Clear()

        df = dxf.newField
        With df
            .Name = "ID"
            .FType = SAFDataType.atInteger
            ' ID is the primary key, which matches "Clustered" and "Primary" in the
            ' SafObjectClusteredDef attribute.
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.itPRIMARY
        End With
        dxf.Add(df)

        df = dxf.newField
        With df
            .Name = "SYS_FLAGS"
            ' Update clears bit 256 of this flag value on every save.
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        dxf.Add(df)

        df = dxf.newField
        With df
            .Name = "RECORD_STATE"
            .FType = SAFDataType.atString
            ' RECORD_STATE holds a single character.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.sSYSTEM_DEFINED) = True
        End With
        dxf.Add(df)

        df = dxf.newField
        With df
            .Name = "TS"
            ' Update overwrites TS with Now() before each save.
            .FType = SAFDataType.atDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        dxf.Add(df)

        df = dxf.newField
        With df
            .Name = "NAME"
            .FType = SAFDataType.atString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sREQUIRED) = True
            .Attributes(ISAFFieldAttributeEnum.sSYSTEM_DEFINED) = True
            ' The secondary index matches I_CRCapitalAssetsCat_NAME in the SafObjectClusteredDef
            ' attribute.
            .IndexType = IndexTypeEnum.itSECONDARY
        End With
        dxf.Add(df)


        df = dxf.newField
        With df
            .Name = "DXCODE"
            .FType = SAFDataType.atString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sREQUIRED) = True
            .Attributes(ISAFFieldAttributeEnum.sSYSTEM_DEFINED) = True
            ' Uniqueness comes from this index together with U_CRCapitalAssetsCat_DXCODE in
            ' Attributes(SafObjectClusteredDef).
            .IndexType = IndexTypeEnum.itUNIQUESECONDARY
        End With
        dxf.Add(df)

        df = dxf.newField
        With df
            .Name = "CODE"
            .FType = SAFDataType.atString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sREQUIRED) = True
            .Attributes(ISAFFieldAttributeEnum.sSYSTEM_DEFINED) = True
            ' CODE is unique through U_CRCapitalAssetsCat_CODE as well, and IsValid rejects an
            ' empty or null Code.
            .IndexType = IndexTypeEnum.itUNIQUESECONDARY
        End With
        dxf.Add(df)

        df = dxf.newField
        With df
            .Name = "CATEGORY"
            .FType = SAFDataType.atString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sREQUIRED) = True
            .Attributes(ISAFFieldAttributeEnum.sSYSTEM_DEFINED) = True
        End With
        dxf.Add(df)
        '**************************************************BACKLINKS************************************************

        df = dxf.newField
        With df
            .Name = "CRCAPITALASSETS"
            ' A table-valued field that lists CRCAPITALASSETS rows. LinkQuery and LinkProperty
            ' both name the child column IDCRCAPITALASSETSCAT, which is paired with this record's
            ' ID.
            .FType = SAFDataType.atTable
            .LinkObject = "CRCAPITALASSETS"
            .LinkAttributes = LinkAttributeEnum.altKeyNotNull
            .LinkQuery = "IDCRCAPITALASSETSCAT=<?>"
            With .LinkProperty
                .Name = "IDCRCAPITALASSETSCAT"
                .value = "ID"
            End With
        End With
        dxf.Add(df)
        '**************************************************BACKLINKS************************************************
        mData.Query = "SELECT * FROM CRCAPITALASSETSCAT"
    End Sub

    ''' <summary>
    ''' This name is also the table name in AggregateRecords' SQL and the object type passed to the
    ''' audit and log calls.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "CRCapitalAssetsCat"
        End Get
    End Property


    'INTERFACE IMPLEMENTATION
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Init and the record-level members below hand the call straight to mData and return its
        ' result.
        Return mData.Init()
    End Function


    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function


    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode gets a generated value. Otherwise, when the system option
        ' GDocument/UpdateRegisterXML is on, DXCode is overwritten with Code, so that option has
        ' an effect only when DXCode is already filled.
        If (CStr(mData.Field("DXCode")) = "") Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(OptionSectionEnum.osSystem, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears bit 256 and keeps every other bit. For 257: 257 Xor 256 = 1,
        ' and 257 And 1 = 1. For 5: 5 Xor 256 = 261, and 5 And 261 = 5, so the value is unchanged.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) _
         And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' An empty string means no unique-field conflict was found; any other text is the error
        ' message.
        Dim wError As String = CheckUniqueFields(mData)

        If (wError <> "") Then
            ' On a conflict the pending edit is cancelled, sCANCELED is set back to False, and the
            ' message goes into both mData and mErrorDescription, so either error attribute
            ' returns it.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.sCANCELED) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = wError
            mErrorDescription = wError
            Return False
        Else
            ' Only a change that passes the uniqueness check reaches mData.Update, and its result
            ' is returned unchanged.
            Return mData.Update()
        End If
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property


    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.foEqual) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' A non-string object is assigned with Field(...) = Value. Strings and other values go
            ' through let_Field. Reads are never split on dots.
            If (IsReference(Value) AndAlso TypeOf Value IsNot String) Then
                mData.Field(pIndex) = Value
            Else
                Dim pInd As Integer
                ' A dotted name such as "Link.Name" splits at the first dot only. It sets the
                ' field in the object held by "Link" and turns on SAFObjectSplitFields.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                    pInd = InStr(1, pIndex, ".")
                    ' For "Link.Name", pInd is 5, Left gives "Link" and Mid gives "Name". For
                    ' "a.b.c", the inner object receives "b.c". A non-object value in the first
                    ' part fails the CType cast.
                    CType(mData.Field(Left(pIndex, pInd - 1)), ISAFObject).Field(Mid(pIndex, pInd + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order() = Value
        End Set
    End Property


    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' InitFields sets this to SELECT * FROM CRCAPITALASSETSCAT; assigning a value here replaces
    ''' that default.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim vParams As ISAFParams
            ' Only the cases listed below are answered here; every other index is read from mData.
            Select Case index
                ' A new parameter set is built on each call: clustered and primary on ID, a
                ' non-unique NAME index, and unique DXCODE and CODE indexes, matching the
                ' IndexType settings in InitFields.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    vParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vParams, "Clustered") = "ID"
                    ParamsValue(vParams, "Primary") = "ID"

                    ParamsValue(vParams, "I_CRCapitalAssetsCat_NAME", "Field_1") = "NAME"


                    ParamsValue(vParams, "U_CRCapitalAssetsCat_DXCODE", "Unique") = True
                    ParamsValue(vParams, "U_CRCapitalAssetsCat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(vParams, "U_CRCapitalAssetsCat_CODE", "Unique") = True
                    ParamsValue(vParams, "U_CRCapitalAssetsCat_CODE", "Field_1") = "CODE"

                    Return vParams
                Case ISAFObjectAttributeEnum.SAFDependencies
                ' The (4, 2) bounds give 5 rows of 3 entries: a type name, the column in it that
                ' points to this type, and a flag. CADocRow appears twice, once for each of its
                ' two columns.
                Dim result(4, 2) As Object
                result(0, 0) = "CRCapitalAssets"
                result(0, 1) = "IDCRCAPITALASSETSCAT"
                result(0, 2) = True
                result(1, 0) = "CADocRow"
                result(1, 1) = "IDSENDERCACAT"
                result(1, 2) = True
                result(2, 0) = "CADocRow"
                result(2, 1) = "IDRECEIVERCACAT"
                result(2, 2) = True
                result(3, 0) = "CPReportRow"
                result(3, 1) = "IDCRCAPITALASSETSCAT"
                result(3, 2) = False
                result(4, 0) = "CPSummaryRow"
                result(4, 1) = "IDCRCAPITALASSETSCAT"
                result(4, 2) = False
                Return result

                ' The getter returns the local copy, but the setter below writes only to mData.
                ' Setting this attribute through the property therefore does not change what it
                ' later returns, which is why Update sets both.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.sFROZEN
                    Return False
                Case ISAFObjectAttributeEnum.sIS_DOCUMENT
                    Return False
                Case ISAFObjectAttributeEnum.sSUBTYPE
                ' A fixed subtype number for this class, returned on every call.
                Return 3063

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter. Every index is written to mData, including those
            ' whose getter returns a fixed local value.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            'REGISTRATION OF THE ISAFCONNECT OBJECT
            mSAFConnect = value
            ' Only the first assignment creates mData, links it back to this wrapper and builds
            ' the fields. Parent and SAFConnect are set before InitFields runs. Later assignments
            ' replace only mSAFConnect; mData keeps the connection it was first given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored as given and only returned by the getter; mData's own Parent is set
            ' separately to this object.
            mParent = value
        End Set
    End Property
End Class
