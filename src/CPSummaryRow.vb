' Wraps an inner ISAFObject and exposes it to COM under its own type name, passing record
' navigation, editing, querying and field access straight through to that inner object. Assigning
' SAFConnect must come first: the first assignment creates the inner object from the connection,
' makes this wrapper its parent and builds the row schema, so any other member used before then
' dereferences a null mData. The schema holds a numeric primary key, a flags column, many editable
' float columns and seven numeric foreign keys. Each key is paired with an attached object field
' linked by ID. Attributes answers index layout, error text and two flags itself and forwards the
' rest. IsValid copies failure text into a field that Attributes later returns.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
Imports Mellaria

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients see only
''' ISAFObject, which is named as the default interface, and late-bound callers create the class
''' through the ProgId string.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
<Runtime.InteropServices.ProgId("CPSummaryRow_NET.CPSummaryRow")> _
<Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class CPSummaryRow
        Implements ISAFObject


	''' <summary>
	''' Connection supplied through SAFConnect; Execute also takes its Parent to create parameter
	''' sets, and Attributes does the same for the clustered definition.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does the real work; it stays Nothing until SAFConnect is first assigned,
	''' and nearly every member below forwards to it.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Held only by this wrapper and never passed to mData, whose own parent is this wrapper.
	''' </summary>
	Private mParent As ISAFObject

    'Default method
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A fresh parameter set is built only when the caller passes none, so pID is ignored
        ' whenever params is supplied, and a pID of 0 adds no ID entry; because params is ByRef,
        ' the caller gets the created set back.
        If params Is Nothing Then
            ' Creating the set dereferences mSAFConnect, so Execute without params also depends on
            ' SAFConnect having been assigned.
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The ID now travels inside params, so 0 is passed for pID and the inner object does not
        ' add its own.
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Set only when IsValid fails, and read back through the SAFErrorDescription
    ''' attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Builds the full column list on the inner object's field collection and sets the default
    ''' query; SAFConnect calls it once, right after the inner object exists.
    ''' </summary>
    Private Sub InitFields()
		Dim newFields As ISAFFields = mData.Fields
		' Clearing first keeps a repeated call from leaving duplicate columns next to the ones
		' added below.
		newFields.Clear()
        Dim newField As ISAFField

        'Add initial fields
		newField = newFields.newField
		' Every column follows the same steps: take a new field from the collection, configure it
		' inside With, then Add it. A field that is configured but never added does not become
		' part of the schema.
		With newField
            .Name = "ID"
            .FType = SAFDataType.SAFNumericType
            ' ID is both primary key and not-null with a clustered index, which matches the
            ' Clustered and Primary entries returned by the SafObjectClusteredDef attribute.
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.SAFClusteredIndexed
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "SYS_FLAGS"
            ' The flags column is the only non-key column marked not-null; every float column
            ' below is editable and carries no not-null attribute.
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            ' Float columns come in groups of three that share a stem: a plain name, the same name
            ' with BASE appended and the same name with REF appended. Some stems also carry an _B
            ' variant group.
            .Name = "BASICCOSTOUT_B"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTOUT_BBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTOUT_BREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTOUT"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTOUTBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTOUTREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIN_B"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIN_BBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIN_BREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIN"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTINBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTINREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIB"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIBBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTIBREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTFB"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTFBBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "BASICCOSTFBREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTOUT_B"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTOUT_BBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTOUT_BREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTOUT"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTOUTBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTOUTREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIN_B"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIN_BBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIN_BREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIN"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTINBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTINREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIB"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIBBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTIBREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTFB"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTFBBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTFBREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            ' AMOUNTAMORT has only the three-column group with no _B variant, like the IB and FB
            ' stems.
            .Name = "AMOUNTAMORT"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTAMORTBASE"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "AMOUNTAMORTREF"
            .FType = SAFDataType.SAFFloatType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttrEditable) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            ' IDCPSUMMARY is the only foreign key given an index. This must stay in step with the
            ' I_CPSummaryRow_IDCPSUMMARY entry in the clustered definition under Attributes.
            .Name = "IDCPSUMMARY"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.SAFIndexed
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            ' The remaining foreign keys are not-null like IDCPSUMMARY but carry no index type.
            .Name = "IDCRCAPITALASSETSCAT"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "IDCRCAPITALASSETS"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.SAFNumericType
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            ' Each object field is named after its linked object type and is attached to this row.
            ' Its link property pairs the linked object's ID with the value of the matching
            ' numeric key column on this row, which the ID=<?> query is shaped to take. Renaming a
            ' key column therefore means renaming the Value here as well.
            .Name = "CPSUMMARY"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "CPSUMMARY"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCPSUMMARY"
            End With
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "CRCAPITALASSETSCAT"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "CRCAPITALASSETSCAT"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCRCAPITALASSETSCAT"
            End With
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "CRCAPITALASSETS"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "CRCAPITALASSETS"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCRCAPITALASSETS"
            End With
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        newFields.Add(newField)
        newField = newFields.newField
        With newField
            .Name = "GRPROJECT"
            .FType = SAFDataType.SAFObjectType
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.SAFAttachedObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        newFields.Add(newField)

        'Set default query for object
        mData.Query = "SELECT * FROM CPSUMMARYROW"
    End Sub

    ''' <summary>
    ''' Fixed type name for this wrapper, independent of the inner object's own SAFType.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
      Get
        Return "CPSummaryRow"
      End Get
    End Property

    ''' <summary>
    ''' Init, AddNew, Update, CancelUpdate and Delete return whatever the inner object reports, with
    ''' no checks of their own.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
      Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
      Return mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
      Return mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
      Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
      Return mData.Delete
    End Function

    ''' <summary>
    ''' Offset and start position are passed unchanged; how a start of Nothing is read is left to
    ''' the inner object.
    ''' </summary>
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

    ''' <summary>
    ''' Record movement and the BOF and EOF flags below all reflect the inner object's cursor; this
    ''' wrapper keeps no position of its own.
    ''' </summary>
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
      Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
      Get
        Return mData.Count
      End Get
    End Property

    ''' <summary>
    ''' The default flags are applied here before forwarding, so a COM caller that omits them gets
    ''' memberQuery True, deep False and localQuery False.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
      Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFirst) As Boolean Implements ISAFObject.Find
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
    ''' The defaults rows -1, start Nothing, fields Nothing and includeBookmarks True are passed on
    ''' as given; their meaning belongs to the inner object.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
      Get
        Return mData.Fields
      End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to the inner object; only the setter adds handling of its own.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
      Get
        Return mData.Field(pIndex)
      End Get
      Set(ByVal value As Object)
        ' Object references are assigned with reference semantics. String is excluded because it
        ' is a .NET reference type but must reach the inner object as a plain value. This test
        ' runs first, so an object value under a dotted name still goes straight to mData.
        If IsReference(value) AndAlso Not (TypeOf value Is String) Then
          mData.Field(pIndex) = value
        ElseIf InStr(1, pIndex, ".") > 0 Then
          ' A dotted name addresses a column of a linked object. Split fields is switched on for
          ' the inner object first and is not switched back off afterwards.
          mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
          ' For "CPSUMMARY.ID", InStr gives 10, Left takes the 9 characters "CPSUMMARY" and Mid
          ' from 11 gives "ID". Only the first dot splits, so any further dots are left for the
          ' linked object's own Field setter.
          Dim i As Integer = InStr(1, pIndex, ".")
          ' The prefix must name an object-typed field such as CPSUMMARY or GRPROJECT; the cast to
          ' ISAFObject fails for a plain column name.
          Dim d As ISAFObject = CType(mData.Field(Left(pIndex, i - 1)), ISAFObject)
          d.Field(Mid(pIndex, i + 1)) = value
        Else
          ' Strings and value types go through let_Field, the by-value assignment path of the
          ' inner object.
          mData.let_Field(pIndex, value)
        End If
      End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
      Get
        Return mData.Order
      End Get
      Set(ByVal value As String)
        mData.Order = value
      End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
      Get
        Return mData.Filter
      End Get
      Set(ByVal value As String)
        mData.Filter = value
      End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
      Get
        Return mData.Query
      End Get
      Set(ByVal value As String)
        mData.Query = value
      End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
      Get
        Return mData.BOF
      End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
      Get
        Return mData.EOF
      End Get
    End Property

    ''' <summary>
    ''' This check adds only the error capture to the inner object's own validation.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
      Get
        ' On failure the inner error text is copied into mErrorDescription. That is the text the
        ' SAFErrorDescription attribute returns. A later successful check does not clear it.
        Dim valid As Boolean = mData.IsValid
        If Not valid Then
          mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
          Return False
        End If
        ' This branch is reached only when valid is True, so the property returns True here
        ' whether or not mData is at EOF.
        If mData.EOF Then
          Return True
        Else
          Return valid
        End If
      End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
      Get
        Return mData.Bookmark
      End Get
      Set(ByVal value As Object)
        mData.Bookmark = value
      End Set
    End Property

	' Not implemented object attributes enums (do not appear in object behavior)
	' SAFObjectAttrReadOnly [R]
	' SAFObjectAttrHandlerEvent [HE]

	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
         ' Four attributes are answered here and never reach the inner object; every other index
         ' falls through to mData after the Select.
         Select Case index
         Case ISAFObjectAttributeEnum.SafObjectClusteredDef
            ' A new parameter set is built on each read, so changes a caller makes to the returned
            ' set do not carry over to the next read.
            Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(params, "Clustered") = "ID"
            ParamsValue(params, "Primary") = "ID"
            ' The index name carries this object's type name and the field it covers, and its
            ' Field_1 entry lists IDCPSUMMARY as the index's first and only field.
            ParamsValue(params, "I_CPSummaryRow_IDCPSUMMARY", "Field_1") = "IDCPSUMMARY"
            Return params
         Case ISAFObjectAttributeEnum.SAFErrorDescription
            ' The setter forwards SAFErrorDescription to mData, but this getter still returns the
            ' text kept by IsValid, so a value set here is not read back.
            Return mErrorDescription
         ' Both flags report False without consulting mData. A value assigned to either is still
         ' forwarded by the setter but never returned by this getter.
         Case ISAFObjectAttributeEnum.SAFObjectAttrReadOnly
            Return False
         Case ISAFObjectAttributeEnum.SAFObjectAttrHandlerEvent
            Return False
         End Select
         Return mData.Attributes(index)
      End Get
      Set(ByVal value As Object)
        ' Uses the same reference-versus-value split as the Field setter, with String again sent
        ' down the value path.
        If IsReference(value) AndAlso Not (TypeOf value Is String) Then
          mData.Attributes(index) = value
        Else
          mData.let_Attributes(index, value)
        End If
      End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, so it is lost if mData is ever replaced.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
      Get
        Return mData.Tag
      End Get
      Set(ByVal value As Object)
        mData.Tag = value
      End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
      Get
        Return mSAFConnect
      End Get
      Set(ByVal newConnect As ISAFConnect)
        ' Each assignment replaces the stored connection, but only the first one creates the inner
        ' object. Later connections are not passed on to mData, which keeps the first one.
        mSAFConnect = newConnect
        If mData Is Nothing Then
          ' The parent is set before the connection and the fields are built last, because
          ' InitFields works on mData.Fields and needs the inner object fully wired.
          mData = mSAFConnect.GetISAFObjectImpl()
          mData.Parent = Me
          mData.SAFConnect = mSAFConnect
          InitFields()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Only stored here; Parent is not forwarded, since mData's parent is this wrapper itself.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
      Get
        Return mParent
      End Get
      Set(ByVal RHS As ISAFObject)
        mParent = RHS
      End Set
    End Property

  End Class
