' Stand-in for the host's generic data object, the one GetISAFObjectImpl returns: it holds a class's
' field layout, its query, the loaded rows and the pending edit, and writes them to PostgreSQL. Its
' Parent is the business class, whose answers (index definitions, back-links, views) it consults.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.Host

    Public Class SAFDataObject
        Implements ISAFObject

        Private mConnect As SAFConnection
        Private mFields As New SAFFields
        Private mQuery As String = ""
        Private mFilter As String = ""
        Private mOrder As String = ""
        Private mRows As DataTable
        Private mPos As Integer
        Private mEdit As Dictionary(Of String, Object)
        Private mIsNew As Boolean
        Private ReadOnly mLinks As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Sub New(ByVal connect As SAFConnection)
            mConnect = connect
        End Sub

        ''' <summary>For a host object created by ProgId, connected afterwards.</summary>
        Protected Sub New()
        End Sub

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(ByVal value As ISAFConnect)
                mConnect = DirectCast(value, SAFConnection)
            End Set
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(Parent Is Nothing, TableName, Parent.SAFType)
            End Get
        End Property

        ''' <summary>The table or view the query reads, which the writes go to.</summary>
        Public ReadOnly Property TableName As String
            Get
                Return Regex.Match(mQuery, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            End Get
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = DirectCast(newFields, SAFFields)
            Return True
        End Function

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(ByVal value As String)
                mQuery = If(value, "")
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mFilter = If(value, "")
            End Set
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal value As String)
                mOrder = If(value, "")
            End Set
        End Property

        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                If index = ISAFObjectAttributeEnum.SAFIsNew Then Return mIsNew
                Return If(mAttributes.ContainsKey(index), mAttributes(index), Nothing)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        ' ---- Loading and navigation ----

        Public Function Init() As Boolean Implements ISAFObject.Init
            Return Requery()
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim sql = mQuery
            If mFilter <> "" OrElse mOrder <> "" Then
                sql = "SELECT * FROM (" & SAFConnection.ToPostgres(mQuery) & ") q"
                If mFilter <> "" Then sql &= " WHERE " & mFilter
                If mOrder <> "" Then sql &= " ORDER BY " & mOrder
            End If
            mRows = mConnect.Query(sql)
            MoveTo(0)
            Return True
        End Function

        Private Function MoveTo(ByVal pos As Integer) As Boolean
            mEdit = Nothing
            mIsNew = False
            mLinks.Clear()
            mPos = Math.Max(-1, Math.Min(pos, Count))
            Return Not EOF AndAlso Not BOF
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return If(mRows Is Nothing, 0, mRows.Rows.Count)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPos >= Count AndAlso Not mIsNew
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return (mPos < 0 OrElse Count = 0) AndAlso Not mIsNew
            End Get
        End Property

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return MoveTo(0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return MoveTo(Count - 1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return MoveTo(mPos + 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return MoveTo(mPos - 1)
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Return MoveTo(If(start Is Nothing, mPos, CInt(start)) + off)
        End Function

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                MoveTo(CInt(value))
            End Set
        End Property

        ''' <summary>Moves to the first row that meets the criterion ("ID=5", "CODE='A1'").</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            If mRows Is Nothing Then Return False
            Dim hits = mRows.Select(vFind)
            Return MoveTo(If(hits.Length = 0, Count, mRows.Rows.IndexOf(hits(0))))
        End Function

        ''' <summary>The rows as a (field, row) array, from the current row on.</summary>
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim first = If(start Is Nothing, Math.Max(mPos, 0), CInt(start))
            Dim n = If(rows < 0, Count - first, Math.Min(rows, Count - first))
            Dim result(mRows.Columns.Count - 1, Math.Max(n, 0) - 1) As Object
            For r = 0 To n - 1
                For c = 0 To mRows.Columns.Count - 1
                    result(c, r) = FromDb(mRows.Rows(first + r)(c))
                Next
            Next
            Return result
        End Function

        ' ---- Fields ----

        Default Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim fld = mFields.Item(pIndex)
                If fld IsNot Nothing AndAlso fld.IsLink Then Return Linked(fld)
                If mEdit IsNot Nothing AndAlso mEdit.ContainsKey(pIndex) Then Return mEdit(pIndex)
                Dim col = If(mRows Is Nothing, Nothing, mRows.Columns(pIndex))
                If col Is Nothing AndAlso fld Is Nothing Then Throw New ArgumentException("No field " & pIndex & " in " & SAFType)
                If mIsNew OrElse col Is Nothing OrElse EOF OrElse BOF Then Return Nothing
                Return FromDb(mRows.Rows(mPos)(col))
            End Get
            Set(ByVal value As Object)
                Dim fld = mFields.Item(pIndex)
                If fld IsNot Nothing AndAlso fld.IsLink Then
                    mLinks(pIndex) = DirectCast(value, ISAFObject)
                    Return
                End If
                If fld Is Nothing AndAlso (mRows Is Nothing OrElse mRows.Columns(pIndex) Is Nothing) Then Throw New ArgumentException("No field " & pIndex & " in " & SAFType)
                If mEdit Is Nothing Then
                    If EOF OrElse BOF Then Throw New InvalidOperationException("No current record in " & SAFType)
                    mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                End If
                mEdit(pIndex) = value
            End Set
        End Property

        Private Shared Function FromDb(ByVal value As Object) As Object
            If value Is DBNull.Value Then Return Nothing
            If TypeOf value Is Guid Then Return value.ToString()
            Return value
        End Function

        ''' <summary>The object a link field names: LinkObject, with LinkQuery's &lt;?&gt; replaced by the
        ''' value of the field LinkProperty.Value names. Kept until the record changes.</summary>
        Private Function Linked(ByVal fld As SAFField) As ISAFObject
            Dim obj As ISAFObject = Nothing
            If mLinks.TryGetValue(fld.Name, obj) Then Return obj
            Dim key = Field(CStr(fld.LinkProperty.Value))
            Dim literal = If(key Is Nothing, "NULL", If(IsNumeric(key) AndAlso TypeOf key IsNot String, CStr(key), "'" & CStr(key).Replace("'", "''") & "'"))
            obj = mConnect.Parent.InitObject(fld.LinkObject, "", fld.LinkQuery.Replace("<?>", literal))
            mLinks(fld.Name) = obj
            Return obj
        End Function

        ' ---- Editing ----

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            MoveTo(Count)
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            mIsNew = True
            For Each f In mFields.Stored()
                If f.DefaultValue IsNot Nothing Then mEdit(f.Name) = f.DefaultValue
            Next
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            MoveTo(If(mIsNew, Count, mPos))
            Return True
        End Function

        ''' <summary>The not-null fields the database does not fill must hold a value.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                If mEdit Is Nothing Then Return True
                For Each f In mFields.Stored()
                    If DenyNull(f) AndAlso mEdit.ContainsKey(f.Name) AndAlso IsEmpty(mEdit(f.Name)) Then
                        mAttributes(ISAFObjectAttributeEnum.SAFErrorDescription) = mConnect.Parent.Translate(f.Name, SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & mConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault)
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Friend Shared Function DenyNull(ByVal f As SAFField) As Boolean
            Return CBool(f.Attributes(ISAFFieldAttributeEnum.SAFNotNull)) AndAlso Not CBool(f.Attributes(ISAFFieldAttributeEnum.SAFForeignKey))
        End Function

        Private Shared Function IsEmpty(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso CStr(value) = "")
        End Function

        ''' <summary>Inserts the new record with an ID from the shared sequence, or updates the current
        ''' one by ID; then rereads it. A refused statement answers False with its text.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            Try
                If CBool(If(Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields), False)) Then
                    For Each linkedObject In mLinks.Values
                        If Not linkedObject.Update() Then Return False
                    Next
                End If
                If mEdit Is Nothing Then Return True
                Dim names As New List(Of String), values As New List(Of Object)
                For Each kv In mEdit
                    If kv.Key.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                    names.Add(kv.Key)
                    values.Add(ToDb(mFields.Item(kv.Key), kv.Value))
                Next
                Dim id As Object
                If mIsNew Then
                    id = If(IsEmpty(Field("ID")), mConnect.Scalar("SELECT nextval('saf_id_seq')::int"), CInt(Field("ID")))
                    names.Insert(0, "ID")
                    values.Insert(0, id)
                    mConnect.Execute("INSERT INTO " & TableName & " (" & String.Join(", ", names) & ") VALUES (" &
                                     String.Join(", ", names.Select(Function(n, i) "$" & (i + 1))) & ")", values.ToArray())
                ElseIf names.Count > 0 Then
                    id = Field("ID")
                    values.Add(id)
                    mConnect.Execute("UPDATE " & TableName & " SET " & String.Join(", ", names.Select(Function(n, i) n & " = $" & (i + 1))) &
                                     " WHERE ID = $" & values.Count, values.ToArray())
                Else
                    id = Field("ID")
                End If
                Reread(id)
                Return True
            Catch ex As Npgsql.PostgresException
                mAttributes(ISAFObjectAttributeEnum.SAFErrorDescription) = ex.MessageText
                Return False
            End Try
        End Function

        ''' <summary>Loads the saved row again in place of the current one (or after the rows).</summary>
        Private Sub Reread(ByVal id As Object)
            Dim fresh = mConnect.Query("SELECT * FROM (" & SAFConnection.ToPostgres(mQuery) & ") q WHERE ID = $1", id)
            If mRows Is Nothing Then mRows = fresh.Clone()
            Dim pos = If(mIsNew, Count, mPos)
            If Not mIsNew Then mRows.Rows.RemoveAt(pos)
            If fresh.Rows.Count > 0 Then
                Dim row = mRows.NewRow()
                For Each col As DataColumn In fresh.Columns
                    If mRows.Columns.Contains(col.ColumnName) Then row(col.ColumnName) = fresh.Rows(0)(col)
                Next
                mRows.Rows.InsertAt(row, pos)
            End If
            MoveTo(pos)
        End Sub

        ''' <summary>A value in the column's type; Nothing, and "" outside the text columns, are NULL.</summary>
        Private Shared Function ToDb(ByVal fld As SAFField, ByVal value As Object) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            If fld Is Nothing Then Return value
            If fld.FType = SAFDataType.SAFString OrElse fld.FType = SAFDataType.SAFMemo Then Return CStr(value)
            If TypeOf value Is String AndAlso CStr(value) = "" Then Return DBNull.Value
            Select Case fld.FType
                Case SAFDataType.SAFFlags, SAFDataType.SAFInteger : Return CInt(value)
                Case SAFDataType.SAFDouble, SAFDataType.SAFCurrency, SAFDataType.SAFPercent, SAFDataType.IT_NUMERIC : Return CDec(value)
                Case SAFDataType.SAFDate : Return CDate(value)
                Case SAFDataType.SAFBoolean : Return CBool(value)
                Case SAFDataType.SAFGUID : Return Guid.Parse(CStr(value))
                Case Else : Return CStr(value)
            End Select
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            If EOF OrElse BOF Then Return False
            Dim id = Field("ID")
            Try
                Dim backLinks = TryCast(If(Parent, Me).Attributes(ISAFObjectAttributeEnum.SAFDependencies), Object(,))
                If backLinks IsNot Nothing Then
                    For i = 0 To backLinks.GetUpperBound(0)
                        If CBool(backLinks(i, 2)) AndAlso ExistsTable(mConnect, CStr(backLinks(i, 0))) AndAlso
                           mConnect.Scalar("SELECT 1 FROM " & CStr(backLinks(i, 0)) & " WHERE " & CStr(backLinks(i, 1)) & " = $1 LIMIT 1", id) IsNot Nothing Then
                            mAttributes(ISAFObjectAttributeEnum.SAFErrorDescription) = mConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & " " & CStr(backLinks(i, 0))
                            Return False
                        End If
                    Next
                End If
                For Each f As SAFField In mFields
                    If f.IsLink AndAlso (f.LinkAttributes And (LinkAttributeEnum.Members Or LinkAttributeEnum.PermanentLink)) = (LinkAttributeEnum.Members Or LinkAttributeEnum.PermanentLink) AndAlso ExistsTable(mConnect, f.LinkObject) Then
                        mConnect.Execute("DELETE FROM " & f.LinkObject & " WHERE " & f.LinkQuery.Replace("<?>", "$1"), Field(CStr(f.LinkProperty.Value)))
                    End If
                Next
                mConnect.Execute("DELETE FROM " & TableName & " WHERE ID = $1", id)
            Catch ex As Npgsql.PostgresException
                mAttributes(ISAFObjectAttributeEnum.SAFErrorDescription) = ex.MessageText
                Return False
            End Try
            mRows.Rows.RemoveAt(mPos)
            MoveTo(mPos)
            Return True
        End Function

        ' ---- Commands ----

        ''' <summary>"UpdateTableStruc" builds the tables and views from the layout; other names do nothing.</summary>
        Public Overridable Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            If name.Equals("UpdateTableStruc", StringComparison.OrdinalIgnoreCase) AndAlso params IsNot Nothing Then
                Select Case CStr(ParamsValue(params, "Action"))
                    Case "Update_Table" : UpdateTable()
                    Case "Update_View" : UpdateView()
                End Select
            End If
            Return Nothing
        End Function

        Private ReadOnly Property ViewQuery As String
            Get
                Return CStr(If(Attributes(ISAFObjectAttributeEnum.SAFSelectQuery), ""))
            End Get
        End Property

        Private ReadOnly Property SelectTarget As String
            Get
                Return CStr(If(Attributes(ISAFObjectAttributeEnum.SAFSelectTarget), ""))
            End Get
        End Property

        ''' <summary>Creates the class's table, or adds the columns it lacks. A class read through a
        ''' view gets no table; one with a select target stores there the fields the joined tables
        ''' don't hold.</summary>
        Private Sub UpdateTable()
            Dim fields = mFields.Stored()
            Dim table = TableName
            If SelectTarget <> "" Then
                table = SelectTarget
                For Each joined As Match In Regex.Matches(ViewQuery, "\bJOIN\s+(\w+)", RegexOptions.IgnoreCase)
                    Dim taken = Columns(joined.Groups(1).Value)
                    fields.RemoveAll(Function(f) taken.Contains(f.Name.ToLowerInvariant()))
                Next
            ElseIf ViewQuery <> "" Then
                Return
            End If
            Dim have = Columns(table)
            Dim defs = fields.Where(Function(f) Not have.Contains(f.Name.ToLowerInvariant())).Select(Function(f) ColumnDefinition(f)).ToList()
            If have.Count = 0 Then
                Dim key = fields.Find(Function(f) f.IndexType = IndexTypeEnum.SAFPrimary)
                If key IsNot Nothing Then defs.Add("PRIMARY KEY (" & key.Name & ")")
                mConnect.Execute("CREATE TABLE " & table & " (" & String.Join(", ", defs) & ")")
            ElseIf defs.Count > 0 Then
                mConnect.Execute("ALTER TABLE " & table & " " & String.Join(", ", defs.Select(Function(d) "ADD COLUMN " & d)))
            End If
        End Sub

        ''' <summary>A class with a view query gets that view; with a select target also the trigger that
        ''' splits the writes between the target and the joined table.</summary>
        Private Sub UpdateView()
            If ViewQuery = "" Then Return
            mConnect.Execute("DROP VIEW IF EXISTS " & TableName & " CASCADE")
            mConnect.Execute("CREATE VIEW " & TableName & " AS " & SAFConnection.ToPostgres(ViewQuery))
            If SelectTarget = "" Then Return
            Dim j = Regex.Match(ViewQuery, "\bJOIN\s+(\w+)\s+ON\s+(\w+)\.(\w+)\s*=\s*(\w+)\.(\w+)", RegexOptions.IgnoreCase)
            Dim host = j.Groups(1).Value, targetKey = j.Groups(3).Value, hostKey = j.Groups(5).Value
            Dim fn = TableName & "_write"
            mConnect.Execute("CREATE OR REPLACE FUNCTION " & fn & "() RETURNS trigger LANGUAGE plpgsql AS $f$ BEGIN " &
                "IF TG_OP = 'DELETE' THEN " &
                "DELETE FROM " & SelectTarget & " WHERE " & targetKey & " = OLD." & hostKey & "; " &
                "DELETE FROM " & host & " WHERE " & hostKey & " = OLD." & hostKey & "; RETURN OLD; " &
                "ELSIF TG_OP = 'INSERT' THEN " &
                "NEW." & targetKey & " := COALESCE(NEW." & targetKey & ", NEW." & hostKey & "); " &
                InsertFrom(host) & InsertFrom(SelectTarget) & "RETURN NEW; " &
                "ELSE " &
                UpdateFrom(host, hostKey) & UpdateFrom(SelectTarget, targetKey) & "RETURN NEW; " &
                "END IF; END $f$")
            mConnect.Execute("CREATE TRIGGER " & fn & " INSTEAD OF INSERT OR UPDATE OR DELETE ON " & TableName & " FOR EACH ROW EXECUTE FUNCTION " & fn & "()")
        End Sub

        Private Function InsertFrom(ByVal table As String) As String
            Dim cols = mConnect.ColumnDefaults(table)
            Return "INSERT INTO " & table & " (" & String.Join(", ", cols.Keys) & ") VALUES (" &
                String.Join(", ", cols.Select(Function(c) If(c.Value Is Nothing, "NEW." & c.Key, "COALESCE(NEW." & c.Key & ", " & c.Value & ")"))) & "); "
        End Function

        Private Function UpdateFrom(ByVal table As String, ByVal key As String) As String
            Return "UPDATE " & table & " SET " & String.Join(", ", mConnect.ColumnDefaults(table).Keys.Select(Function(c) c & " = NEW." & c)) &
                " WHERE " & key & " = OLD." & key & "; "
        End Function

        Private Function Columns(ByVal table As String) As HashSet(Of String)
            Return New HashSet(Of String)(mConnect.ColumnDefaults(table).Keys)
        End Function

        ''' <summary>The column of a field; a not-null field the database fills gets its default.</summary>
        Private Shared Function ColumnDefinition(ByVal f As SAFField) As String
            Dim def = f.Name & " " & ColumnType(f)
            If DenyNull(f) Then
                Dim fill As String
                Select Case f.FType
                    Case SAFDataType.SAFDate : fill = "now()"
                    Case SAFDataType.SAFBoolean : fill = "false"
                    Case SAFDataType.SAFGUID : fill = "gen_random_uuid()"
                    Case SAFDataType.SAFString, SAFDataType.SAFMemo : fill = "''"
                    Case Else : fill = If(f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase), "nextval('saf_id_seq')", "0")
                End Select
                def &= " NOT NULL DEFAULT " & fill
            End If
            Return def
        End Function

        Private Shared Function ColumnType(ByVal f As SAFField) As String
            Select Case f.FType
                Case SAFDataType.SAFFlags, SAFDataType.SAFInteger : Return "integer"
                Case SAFDataType.SAFDouble : Return "numeric(19,6)"
                Case SAFDataType.SAFCurrency, SAFDataType.SAFPercent : Return "numeric(19,4)"
                Case SAFDataType.IT_NUMERIC : Return "numeric(19,5)"
                Case SAFDataType.SAFDate : Return "timestamp"
                Case SAFDataType.SAFBoolean : Return "boolean"
                Case SAFDataType.SAFGUID : Return "uuid"
                Case SAFDataType.SAFString : Return If(f.Size > 0, "varchar(" & f.Size & ")", "text")
                Case Else : Return "text"
            End Select
        End Function
    End Class
End Namespace
