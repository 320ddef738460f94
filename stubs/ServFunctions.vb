' Stand-in for the host's service functions (ServFunctions): the helpers the plug-in classes call
' unqualified. A Module, so that its members are reached through the namespace import alone.
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.Host

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>The node params.name (the node itself for ""), or its child index: 1 and "1" are one
        ''' key, and a number with no such key is the n-th child.</summary>
        Private Function ParamsNode(ByVal params As ISAFParams, ByVal name As String, ByVal index As Object, ByVal create As Boolean) As SAFParams
            Dim node = DirectCast(params, SAFParams)
            If name <> "" Then node = node.Child(name, create)
            If node Is Nothing OrElse index Is Nothing Then Return node
            Dim sub1 = node.Child(CStr(index), create)
            If sub1 Is Nothing AndAlso IsNumeric(index) AndAlso CInt(index) >= 1 AndAlso CInt(index) <= node.Children.Count Then
                sub1 = node.Children(CInt(index) - 1)
            End If
            Return sub1
        End Function

        Public Property ParamsValue(ByVal params As ISAFParams, ByVal name As String, Optional ByVal index As Object = Nothing) As Object
            Get
                Dim node = ParamsNode(params, name, index, False)
                Return If(node Is Nothing, Nothing, node.Value)
            End Get
            Set(ByVal value As Object)
                ParamsNode(params, name, index, True).Value = value
            End Set
        End Property

        ''' <summary>The node name, whose For Each gives its indexed children; empty when missing.</summary>
        Public Function ParamsObject(ByVal params As ISAFParams, ByVal name As String, Optional ByVal index As Object = Nothing) As ISAFParams
            Return If(ParamsNode(params, name, index, False), New SAFParams With {.Name = name})
        End Function

        Public Function ParamsCount(ByVal params As ISAFParams, ByVal name As String) As Integer
            Dim node = ParamsNode(params, name, Nothing, False)
            Return If(node Is Nothing, 0, node.Children.Count)
        End Function

        ''' <summary>A quoted date literal: the day, with its time, or its last second.</summary>
        Public Function SQLDate(ByVal value As Object, Optional ByVal withTime As Boolean = False, Optional ByVal endOfDay As Boolean = False) As String
            Dim d As Date = If(value Is Nothing, Date.MinValue, CDate(value))
            Dim format As String = If(endOfDay, "yyyy-MM-dd 23:59:59", If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"))
            Return "'" & d.ToString(format, CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function SQLDouble(ByVal value As Object) As String
            Return Convert.ToString(If(value, 0), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Rounds half away from zero.</summary>
        Public Function Round(ByVal value As Object, Optional ByVal digits As Integer = 0) As Double
            Return CDbl(Math.Round(CDec(If(value, 0)), digits, MidpointRounding.AwayFromZero))
        End Function

        Public Function RunQuery(ByVal connect As ISAFConnect, ByVal sql As String) As Boolean
            Try
                DirectCast(connect, SAFConnection).Query(sql)
                Return True
            Catch ex As Npgsql.PostgresException
                Return False
            End Try
        End Function

        Public Function ExistsTable(ByVal connect As ISAFConnect, ByVal tableName As String) As Boolean
            Return DirectCast(connect, SAFConnection).Scalar("SELECT to_regclass(lower($1))::text", tableName) IsNot Nothing
        End Function

        Public Function SQLDelete(ByVal connect As ISAFConnect, ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Boolean
            Try
                connect.ExecuteSQL(sql, options)
                Return True
            Catch ex As Npgsql.PostgresException
                Return False
            End Try
        End Function

        Public Function CountCABalance(ByVal connect As ISAFConnect, ByVal idCRCapitalAssets As Object, ByVal idCADocRow As Object, ByVal toDate As Date, ByRef iBasicCost As Decimal, ByRef iBasicCostRef As Decimal, ByRef iDepreciatedCost As Decimal, ByRef iDepreciatedCostRef As Decimal) As Boolean
            Dim db = DirectCast(connect, SAFConnection)
            If CInt(If(idCRCapitalAssets, 0)) = 0 Then Return False
            Dim cost = "COALESCE(SUM(CASE X.DocName WHEN 'CDMovement' THEN 0 WHEN 'CDConsumption' THEN -COALESCE(X.{0}, 0) ELSE COALESCE(X.{0}, 0) END), 0)"
            Dim depreciation = "COALESCE(SUM(CASE WHEN X.DocName = 'CDMovement' THEN 0 WHEN X.DocName IN ('CDAmortizing', 'CDConsumption') THEN -COALESCE(X.{0}, 0) ELSE COALESCE(X.{0}, 0) END), 0)"
            Dim sums = db.Query("SELECT " & String.Format(cost, "BasicCost") & ", " & String.Format(cost, "BasicCostRef") & ", " &
                String.Format(depreciation, "DepreciatedCost") & ", " & String.Format(depreciation, "DepreciatedCostRef") &
                " FROM CADocRow A LEFT JOIN CADocRow X ON X.IDCRCapitalAssets = $1 AND (X.DocDate < A.DocDate OR (X.DocDate = A.DocDate AND X.ID < A.ID))" &
                If(toDate = #12/30/1899#, "", " AND X.DocDate <= $3") & " WHERE A.ID = $2 GROUP BY A.ID", CInt(idCRCapitalAssets), CInt(idCADocRow), toDate)
            If sums.Rows.Count = 0 Then Return False
            iBasicCost = CDec(sums.Rows(0)(0))
            iBasicCostRef = CDec(sums.Rows(0)(1))
            iDepreciatedCost = CDec(sums.Rows(0)(2))
            iDepreciatedCostRef = CDec(sums.Rows(0)(3))
            Return True
        End Function

        Public Function GetDXCode(ByVal obj As ISAFObject, ByVal prefix As String) As String
            Return prefix & Guid.NewGuid().ToString("N")
        End Function

        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Dim connect = DirectCast(obj.SAFConnect, SAFConnection)
            Dim defs = DirectCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.SafObjectClusteredDef), SAFParams)
            For Each def As SAFParams In defs
                If Not CBool(If(ParamsValue(def, "Unique"), False)) Then Continue For
                Dim names = def.Children.Where(Function(c) c.Name.StartsWith("Field_", StringComparison.OrdinalIgnoreCase)).Select(Function(c) CStr(c.Value)).ToList()
                Dim values = names.Select(Function(n) obj.Field(n)).Append(If(obj.Field("ID"), 0)).ToArray()
                Dim where = String.Join(" AND ", names.Select(Function(n, i) n & " = $" & (i + 1)))
                If connect.Scalar("SELECT 1 FROM " & obj.Parent.SAFType & " WHERE " & where & " AND ID <> $" & values.Length & " LIMIT 1", values) IsNot Nothing Then
                    Return connect.Parent.Translate("Err_NotUnique", SAFLanguageEnum.lUser, SAFLanguageEnum.lDefault) & ": " & String.Join(", ", names)
                End If
            Next
            Return ""
        End Function

        Public Function CheckIDFields(ByVal obj As ISAFObject) As Boolean
            For Each f As SAFField In obj.Fields
                If CBool(f.Attributes(ISAFFieldAttributeEnum.SAFForeignKey)) AndAlso Not f.IsLink Then
                    Dim v = obj.Field(f.Name)
                    If v IsNot Nothing AndAlso (CStr(v).Trim() = "" OrElse (IsNumeric(v) AndAlso CDbl(v) = 0)) Then obj.Field(f.Name) = Nothing
                End If
            Next
            Return True
        End Function

        Public Function SwitchCurFields(ByVal connect As ISAFConnect, ByVal tableName As String, ByVal params As ISAFParams, ByVal filter As String) As Boolean
            Dim db = DirectCast(connect, SAFConnection)
            Dim mode = ParamsValue(params, "CurrencyMode")
            If mode Is Nothing AndAlso tableName.EndsWith("Row", StringComparison.OrdinalIgnoreCase) Then
                mode = db.Scalar("SELECT CurrencyMode FROM " & tableName.Substring(0, tableName.Length - 3) & " WHERE ID = $1", CInt(ParamsValue(params, "ID", "1")))
            End If
            Dim suffix = If(String.Equals(CStr(mode), "Ref", StringComparison.OrdinalIgnoreCase), "ref", "base")
            Dim columns = db.ColumnDefaults(tableName).Keys.ToList()
            Dim amounts = columns.Where(Function(c) columns.Contains(c & "base") AndAlso columns.Contains(c & "ref")).ToList()
            If amounts.Count = 0 Then Return True
            Try
                db.Execute("UPDATE " & tableName & " SET " & String.Join(", ", amounts.Select(Function(c) c & " = " & c & suffix)) & " WHERE " & filter)
                Return True
            Catch ex As Npgsql.PostgresException
                Return False
            End Try
        End Function

        Public Function GetTableFilter(ByVal connect As ISAFConnect, ByVal tableName As String, ByVal flag1 As Boolean, ByVal text As String, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As String
            Return ""
        End Function

        ''' <summary>Each *CODES field, from the *IDS field and the register it lists.</summary>
        Private ReadOnly CodeSources As Dictionary(Of String, Tuple(Of String, String)) = MakeCodeSources()

        Private Function MakeCodeSources() As Dictionary(Of String, Tuple(Of String, String))
            Dim result As New Dictionary(Of String, Tuple(Of String, String)) From {
                {"WORKERCODES", Tuple.Create("WORKERIDS", "EREmployee")}, {"STORECODES", Tuple.Create("DRSTOREIDS", "DRStore")},
                {"PROJECTCODES", Tuple.Create("GRPROJECTIDS", "GRProject")}, {"PARTNERCODES", Tuple.Create("PARTNERIDS", "GRCompany")},
                {"EMPLOYEECODES", Tuple.Create("EREMPLOYEEIDS", "EREmployee")}, {"DEPARTMENTCODES", Tuple.Create("GRDEPARTMENTIDS", "GRDepartment")},
                {"CRCASSETSCODES", Tuple.Create("CRCASSETSIDS", "CRCapitalAssets")}, {"COMPANYCODES", Tuple.Create("GRCOMPANYIDS", "GRCompany")},
                {"ARTICLECODES", Tuple.Create("GRARTICLEIDS", "GRArticle")}}
            For n = 1 To 5
                result("AREGISTER" & n & "CODES") = Tuple.Create("GAREGISTER" & n & "IDS", "GARegister" & n)
                result("BREGISTER" & n & "CODES") = Tuple.Create("GBREGISTER" & n & "IDS", "GBRegister" & n)
            Next
            Return result
        End Function

        Public Function FillCodes(ByVal obj As ISAFObject) As Boolean
            Dim db = DirectCast(obj.SAFConnect, SAFConnection)
            For Each kv In CodeSources
                If DirectCast(obj.Fields, SAFFields).Item(kv.Key) Is Nothing Then Continue For
                Dim idList As String = CStr(obj.Field(kv.Value.Item1) & "")
                Dim ids = idList.Split(","c).Where(Function(x) IsNumeric(x)).Select(Function(x) CInt(x)).ToArray()
                Dim codes = ids.Select(Function(i) CStr(db.Scalar("SELECT Code FROM " & kv.Value.Item2 & " WHERE ID = $1", i))).Where(Function(c) c IsNot Nothing)
                obj.Field(kv.Key) = String.Join(",", codes)
            Next
            Return obj.Update()
        End Function

        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByRef params As ISAFParams) As Boolean
            Dim connect = DirectCast(obj.SAFConnect, SAFConnection)
            Dim target = CInt(Val(ParamsValue(params, "TargetID")))
            If id = target Then Return True
            Try
                If connect.Scalar("SELECT 1 FROM " & obj.Parent.SAFType & " WHERE ID = $1", target) Is Nothing Then Return False
                Dim backLinks = DirectCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.SAFDependencies), Object(,))
                For i = 0 To backLinks.GetUpperBound(0)
                    If ExistsTable(connect, CStr(backLinks(i, 0))) Then
                        connect.Execute("UPDATE " & CStr(backLinks(i, 0)) & " SET " & CStr(backLinks(i, 1)) & " = $1 WHERE " & CStr(backLinks(i, 1)) & " = $2", target, id)
                    End If
                Next
                connect.Execute("DELETE FROM " & obj.Parent.SAFType & " WHERE ID = $1", id)
                Return True
            Catch ex As Npgsql.PostgresException
                Return False
            End Try
        End Function
    End Module
End Namespace
