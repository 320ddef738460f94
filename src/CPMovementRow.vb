Imports System.Runtime.InteropServices

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM-visible row object for a capital-asset movement. It holds no rows itself: every record call
''' is passed to mData, which exists only after SAFConnect has been assigned. Using any other member
''' first fails with a null reference.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True), ProgId("CPMovementRow_NET.CPMovementRow")> Public Class CPMovementRow
    Implements ISAFObject

    Private mSAFConnect As ISAFConnect
    Private mData As ISAFObject
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""

    'AutoGen

    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Creates params only when the caller gave none. Because params is ByRef, the caller gets
        ' this new instance back. If the caller passed params, pID is ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' There is no name handled here, so every Execute call goes to mData unchanged.
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clear runs first so that a rebuild never leaves duplicate fields. Field order here is the
    ''' order the engine sees.
    ''' </summary>
    Private Sub InitFields()

        Dim field As ISAFField
        'MERGE BEGIN
        'Structure
        With mData.Fields
            .Clear()
            'MERGE START FIELDS
            ' --- Begin code [ID, Integer, 4, a:ej, Index 2Fast Asc, Object Fields.ID] ---
            field = .newField()
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                ' ID is the only field with the primary index. Keep it consistent with the
                ' "Clustered" and "Primary" entries in Attributes.
                .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .IndexType = IndexTypeEnum.SAFPrimary
            End With
            .Add(field)
            ' --- End code [ID] ---
            ' --- Begin code [SYS_FLAGS, Flags, 3, u, Object Fields.SYS_FLAGS] ---
            field = .newField()
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            End With
            .Add(field)
            ' --- End code [SYS_FLAGS] ---
            ' --- Begin code [IDCPMOVEMENT, Integer, 4, jcu] ---
            field = .newField()
            With field
                .Name = "IDCPMOVEMENT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                ' SAFNonUnique here corresponds to I_CPMovementRow_IDCPMOVEMENT in Attributes.
                ' Renaming the field requires changing both.
                .IndexType = IndexTypeEnum.SAFNonUnique
            End With
            .Add(field)
            ' --- End code [IDCPMOVEMENT] ---
            ' --- Begin code [IDCADOCUMENT, Integer, 4, jcu] ---
            field = .newField()
            With field
                .Name = "IDCADOCUMENT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            End With
            .Add(field)
            ' --- End code [IDCADOCUMENT] ---
            ' --- Begin code [IDCADOCROW, Integer, 4, jcu] ---
            field = .newField()
            With field
                .Name = "IDCADOCROW"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUnique
            End With
            .Add(field)
            ' --- End code [IDCADOCROW] ---
            ' --- Begin code [IDCRCAPITALASSETS, Integer, 4, jcu] ---
            field = .newField()
            With field
                .Name = "IDCRCAPITALASSETS"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUnique
            End With
            .Add(field)
            ' --- End code [IDCRCAPITALASSETS] ---
            ' --- Begin code [CPMOVEMENT, CPMovement, 1000, N, Object Fields.CPMOVEMENT] ---
            field = .newField()
            ' Link fields store no column of their own. LinkProperty pairs the linked object's ID
            ' with this row's IDCPMOVEMENT, and it has to stay in step with LinkQuery.
            With field
                .Name = "CPMOVEMENT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "CPMOVEMENT"
                ' All four link fields use the same LinkAttributes value.
                .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDCPMOVEMENT"
                End With
            End With
            .Add(field)
            ' --- End code [CPMOVEMENT] ---
            ' --- Begin code [CADOCUMENT, CADocument, 1000, N] ---
            field = .newField()
            ' Unlike the other links, the accounting document is matched on its IDREF, not its ID.
            With field
                .Name = "CADOCUMENT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "CADOCUMENT"
                .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDCADOCUMENT"
                End With
            End With
            .Add(field)
            ' --- End code [CADOCUMENT] ---
            ' --- Begin code [CADOCROW, CADocRow, 1000, N] ---
            field = .newField()
            With field
                .Name = "CADOCROW"
                .FType = SAFDataType.SAFObject
                .LinkObject = "CADOCROW"
                .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDCADOCROW"
                End With
            End With
            .Add(field)
            ' --- End code [CADOCROW] ---
            ' --- Begin code [CRCAPITALASSETS, CRCapitalAssets, 1000, N] ---
            field = .newField()
            With field
                .Name = "CRCAPITALASSETS"
                .FType = SAFDataType.SAFObject
                .LinkObject = "CRCAPITALASSETS"
                .LinkAttributes = LinkAttributeEnum.safLinkNOUPDATE
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDCRCAPITALASSETS"
                End With
            End With
            .Add(field)
            ' --- End code [CRCAPITALASSETS] ---
            'MERGE END
        End With
        'Query
        mData.Query = "SELECT * FROM CPMOVEMENTROW"
    End Sub
#Region "Implements ISAFObject"

    ''' <summary>
    ''' This fixed type name is what callers see as SAFType, whatever the ProgId.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "CPMovementRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    'Changing persistence methods
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        'MERGE BEGIN
        ISAFObject_AddNew = mData.AddNew()
        'MERGE END
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        'MERGE BEGIN
        ISAFObject_Update = mData.Update()
        'MERGE END
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        'MERGE BEGIN
        ISAFObject_Delete = mData.Delete()
        'MERGE END
    End Function

    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        'MERGE BEGIN
        ISAFObject_FirstRec = mData.FirstRec()
        'MERGE END
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        'MERGE BEGIN
        ISAFObject_LastRec = mData.LastRec()
        'MERGE END
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        'MERGE BEGIN
        ISAFObject_PrevRec = mData.PrevRec()
        'MERGE END
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        'MERGE BEGIN
        ISAFObject_NextRec = mData.NextRec()
        'MERGE END
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            'MERGE BEGIN
            ISAFObject_Count = mData.Count
            'MERGE END
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        'MERGE BEGIN
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
        'MERGE END
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        'MERGE BEGIN
        ISAFObject_Find = mData.Find(vFind, direction)
        'MERGE END
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        'MERGE BEGIN
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
        'MERGE END
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            'MERGE BEGIN
            ISAFObject_LinkProperty = mData.LinkProperty
            'MERGE END
        End Get
    End Property

    'Get Rows to an Array Variant and return it

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        'MERGE BEGIN
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
        'MERGE END
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            'MERGE BEGIN
            ISAFObject_Fields = mData.Fields
            'MERGE END
        End Get
    End Property

    ''' <summary>
    ''' Names with a dot write into a linked object, and the string is split at the first dot only.
    ''' For example, "CPMOVEMENT.NAME" has its dot at 11, so field "CPMOVEMENT" receives "NAME".
    ''' "A.B.C" passes "B.C" on to field "A".
    ''' </summary>
    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            'MERGE BEGIN
            ISAFObject_Field = mData.Field(pIndex)
            'MERGE END
        End Get
        Set
            'MERGE BEGIN
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' SAFObjectSplitFields is raised on this object's engine before the linked object is
                ' written, and it stays set even if that write fails.
                mData.Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields) = True
                Dim ptr As Integer = InStr(1, pIndex, ".")
                ' The part before the dot must name a field holding an ISAFObject, such as one of
                ' the four link fields. Otherwise CType throws InvalidCastException.
                CType(mData.Field(Left(pIndex, ptr - 1)), ISAFObject).Field(Mid(pIndex, ptr + 1)) = Value
            Else
                mData.Field(pIndex) = Value
            End If
            'MERGE END
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            'MERGE BEGIN
            ISAFObject_Order = mData.Order
            'MERGE END
        End Get
        Set
            'MERGE BEGIN
            mData.Order = Value
            'MERGE END
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            'MERGE BEGIN
            ISAFObject_Filter = mData.Filter
            'MERGE END
        End Get
        Set
            'MERGE BEGIN
            mData.Filter = Value
            'MERGE END
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            'MERGE BEGIN
            ISAFObject_Query = mData.Query
            'MERGE END
        End Get
        Set
            'MERGE BEGIN
            mData.Query = Value
            'MERGE END
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            'MERGE BEGIN
            ISAFObject_BOF = mData.BOF
            'MERGE END
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            'MERGE BEGIN
            ISAFObject_IsValid = mData.IsValid
            ' Attributes(SAFErrorDescription) returns the text captured here. It changes only when
            ' a validity check fails.
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
            Else
                If mData.EOF Then ISAFObject_IsValid = True
            End If
            'MERGE END
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            'MERGE BEGIN
            ISAFObject_Bookmark = mData.Bookmark
            'MERGE END
        End Get
        Set
            'MERGE BEGIN
            mData.Bookmark = Value
            'MERGE END
        End Set
    End Property

    Private Property ISAFObject_Attributes(index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' The index list is rebuilt on every read and must match InitFields. ID has
                ' the primary index and is both clustered and primary. Each SAFNonUnique field gets
                ' one named single-field index. IDCADOCUMENT has neither, so it appears in neither
                ' place.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    Dim key As ISAFParams
                    key = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(key, "Clustered") = "ID"
                    ParamsValue(key, "Primary") = "ID"
                    ParamsValue(key, "I_CPMovementRow_IDCPMOVEMENT", "Field_1") = "IDCPMOVEMENT"
                    ParamsValue(key, "I_CPMovementRow_IDCADOCROW", "Field_1") = "IDCADOCROW"
                    ParamsValue(key, "I_CPMovementRow_IDCRCAPITALASSETS", "Field_1") = "IDCRCAPITALASSETS"
                    ISAFObject_Attributes = key
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                ' These two are always False for this object. They never reach mData.
                Case ISAFObjectAttributeEnum.safObjMASTERLOCK
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.safObjMEMBERLOCK
                    ISAFObject_Attributes = False
                Case Else
                    'MERGE BEGIN
                    ISAFObject_Attributes = mData.Attributes(index)
                    'MERGE END
            End Select
        End Get
        Set
            'MERGE BEGIN
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
            'MERGE END
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            'MERGE BEGIN
            ISAFObject_Tag = mData.Tag
            'MERGE END
        End Get
        Set
            'MERGE BEGIN
            mData.Tag = Value
            'MERGE END
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            'MERGE BEGIN
            ISAFObject_SAFConnect = mSAFConnect
            'MERGE END
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                ' mData is built only on the first assignment. Assigning another connection later
                ' updates mSAFConnect, but mData keeps the connection it was given here.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs last, once mData has this object as parent and has its
                ' connection.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is only stored here. mData's own parent is always this object.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region
End Class
