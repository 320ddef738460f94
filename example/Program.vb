' The start: a short console that does the host's part. It opens the connection, creates the
' business objects by type name through the server object, and runs what the host's screens would.
Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Each command path returns a process exit code: 0 when it succeeds, 1 when a record is not found
''' or the object refuses, and 2 for bad usage.
''' </summary>
Public Module Program

    Private Const Usage As String =
        "usage: example [--answer yes|no] setup" & vbLf &
        "       example add <Type> Field=Value ..." & vbLf &
        "       example edit <Type> <ID> Field=Value ..." & vbLf &
        "       example delete <Type> <ID>" & vbLf &
        "       example list <Type> [filter] [Field ...]" & vbLf &
        "       example exec <Type> <Command> [Name=Value ...]"

    Public Function Main(ByVal args As String()) As Integer
        Dim rest = args.ToList()
        Dim answer = "no"
        ' Only the first "--answer" and the word after it are removed, wherever they stand, so
        ' "add T --answer yes A=1" becomes "add T A=1". A trailing "--answer" with no value stays
        ' in the list as an ordinary argument.
        Dim at = rest.IndexOf("--answer")
        If at >= 0 AndAlso at + 1 < rest.Count Then
            answer = rest(at + 1)
            rest.RemoveRange(at, 2)
        End If
        ' Only "setup" may stand alone. Every other command needs at least a type name after it.
        If rest.Count = 0 OrElse (rest(0) <> "setup" AndAlso rest.Count < 2) Then
            Console.WriteLine(Usage)
            Return 2
        End If
        ' Every Return inside the Using block still disposes the connection.
        Using connect As New SAFConnection()
            ' Any answer other than "yes", in any letter case, makes message boxes get the non-Yes
            ' result.
            Dim callback As New ConsoleCallback(answer.Equals("yes", StringComparison.OrdinalIgnoreCase))
            Select Case rest(0)
                Case "setup"
                    DatabaseSetup.Run(connect)
                    Console.WriteLine("database ready")
                    Return 0
                Case "add"
                    ' AddNew starts a blank record before Save assigns the fields.
                    Dim obj = connect.Parent.NewObject(rest(1))
                    obj.AddNew()
                    Return Save(obj, Pairs(rest.Skip(2)), True, callback)
                Case "edit"
                    Dim obj = Load(connect, rest(1), rest(2))
                    ' An edit passes isNew as False, so AfterUpdate receives IsCreated False.
                    Return If(obj Is Nothing, 1, Save(obj, Pairs(rest.Skip(3)), False, callback))
                Case "delete"
                    Dim obj = Load(connect, rest(1), rest(2))
                    If obj Is Nothing Then Return 1
                    ' A Delete that returns False prints the object's own error text. An exception
                    ' prints its message and the Visual Basic error number recorded for it.
                    Try
                        If obj.Delete() Then
                            Console.WriteLine("deleted")
                            Return 0
                        End If
                        Console.WriteLine("refused: " & CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
                    Catch ex As Exception
                        Console.WriteLine("refused: " & ex.Message & " (" & Err().Number & ")")
                    End Try
                    Return 1
                Case "list"
                    List(connect, rest(1), rest.Skip(2).ToList())
                    Return 0
                Case "exec"
                    Return Exec(connect, rest(1), rest(2), Pairs(rest.Skip(3)), callback)
            End Select
        End Using
        ' This point is reached only by a command word that matches no Case above.
        Console.WriteLine(Usage)
        Return 2
    End Function

    Private Function Pairs(ByVal items As IEnumerable(Of String)) As List(Of KeyValuePair(Of String, String))
        ' Splits at the first "=" only, so "A=b=c" gives key A and value "b=c", and "Flag" gives
        ' value "". Duplicate keys stay in their original order, which Exec relies on.
        Return items.Select(Function(s) New KeyValuePair(Of String, String)(s.Split("="c, 2)(0), If(s.Contains("="c), s.Split("="c, 2)(1), ""))).ToList()
    End Function

    Private Function Load(ByVal connect As SAFConnection, ByVal type As String, ByVal id As String) As ISAFObject
        ' CInt throws on an ID that is not numeric. EOF right after the load means no record
        ' matched the filter.
        Dim obj = connect.Parent.InitObject(type, "", "ID=" & CInt(id))
        If obj.EOF Then
            Console.WriteLine(type & " " & id & " not found")
            Return Nothing
        End If
        Return obj
    End Function

    ''' <summary>Sets the fields, checks and saves the record, then runs the post-save step as the
    ''' host does: AfterUpdate with ID, IsCreated and the callback. Prints the ID or the refusal.</summary>
    Public Function Save(ByVal obj As ISAFObject, ByVal values As List(Of KeyValuePair(Of String, String)), ByVal isNew As Boolean, ByVal callback As ISAFCallback) As Integer
        ' Fields are set in the order given, so a repeated name keeps its last value.
        For Each kv In values
            obj.Field(kv.Key) = kv.Value
        Next
        ' IsValid is checked first, and OrElse skips Update when the record is invalid. Either
        ' refusal prints the text from Attributes(SAFErrorDescription).
        If Not obj.IsValid OrElse Not obj.Update() Then
            Console.WriteLine("refused: " & CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
            Return 1
        End If
        ' ID is read after Update, so a new record reports the ID it has once saved.
        Dim id = CInt(obj.Field("ID"))
        Dim params = obj.SAFConnect.Parent.NewISAFParams()
        ' ID is passed under index 1. IsCreated and CallBack are passed without an index.
        ParamsValue(params, "ID", 1) = id
        ParamsValue(params, "IsCreated") = isNew
        ParamsValue(params, "CallBack") = callback
        ' The AfterUpdate result is ignored, and the ID is printed either way.
        obj.Execute("AfterUpdate", params)
        Console.WriteLine("ID " & id)
        Return 0
    End Function

    Private Sub List(ByVal connect As SAFConnection, ByVal type As String, ByVal args As List(Of String))
        Dim filter = ""
        ' The first argument counts as a filter only when it is empty or contains "=", "<", ">" or
        ' a space. For example, "list T ID>3 NAME" filters on ID>3 and shows NAME, while "list T
        ' NAME" shows NAME for all rows. Passing "" gives no filter but still consumes the
        ' argument.
        If args.Count > 0 AndAlso (args(0) = "" OrElse args(0).IndexOfAny("=<> ".ToCharArray()) >= 0) Then
            filter = args(0)
            args.RemoveAt(0)
        End If
        ' Rows come back ordered by ID.
        Dim obj = connect.Parent.InitObject(type, "", filter, "ID")
        ' With no column names given, all non-link fields are shown, in the order of Fields.
        If args.Count = 0 Then args = obj.Fields.Cast(Of SAFField)().Where(Function(f) Not f.IsLink).Select(Function(f) f.Name).ToList()
        Console.WriteLine(String.Join(vbTab, args))
        Do Until obj.EOF
            Console.WriteLine(String.Join(vbTab, args.Select(Function(a) Show(obj.Field(a)))))
            obj.NextRec()
        Loop
    End Sub

    Private Function Show(ByVal value As Object) As String
        ' A value whose time of day is exactly midnight prints as the date only. Any other time
        ' adds a 24-hour time.
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd" & If(CDate(value).TimeOfDay.Ticks = 0, "", " HH:mm:ss"))
        ' A linked object prints its row count instead of its contents.
        Return If(TypeOf value Is ISAFObject, "(" & CType(value, ISAFObject).Count & " rows)", CStr(value))
    End Function

    ''' <summary>Runs a command on the object; with an ID it is loaded and positioned on that record. A
    ''' repeated name gives the indexed values 1, 2, ...; ID is always indexed.</summary>
    Public Function Exec(ByVal connect As SAFConnection, ByVal type As String, ByVal command As String, ByVal values As List(Of KeyValuePair(Of String, String)), ByVal callback As ISAFCallback) As Integer
        Dim params = connect.Parent.NewISAFParams()
        For Each group In values.GroupBy(Function(kv) kv.Key, StringComparer.OrdinalIgnoreCase)
            ' Grouping ignores letter case. A name given more than once, and ID even when given
            ' once, is stored under indexes "1", "2" and so on, in input order. For example, "ID=4
            ' ID=7 X=1" gives ID 1=4, ID 2=7 and X=1 unindexed.
            If group.Count() > 1 OrElse group.Key.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                For i = 0 To group.Count() - 1
                    ParamsValue(params, group.Key, CStr(i + 1)) = group(i).Value
                Next
            Else
                ParamsValue(params, group.Key) = group.First().Value
            End If
        Next
        ParamsValue(params, "CallBack") = callback
        Dim firstID = ParamsValue(params, "ID", 1)
        ' With no ID, a fresh object is created and no record is loaded. Otherwise only the first
        ' ID selects the record, and any further IDs reach the command only through params.
        Dim obj = If(firstID Is Nothing, connect.Parent.NewObject(type), connect.Parent.InitObject(type, "", "ID=" & CInt(firstID)))
        Dim result = obj.Execute(command, params)
        Console.WriteLine("result: " & If(result Is Nothing, "Nothing", CStr(result)))
        For Each p As SAFParams In params
            ' AndAlso binds tighter than OrElse. The result is that non-null value types and
            ' strings are printed, while object values such as CallBack are skipped. Names the
            ' user supplied are never echoed back, even if the command changed their values.
            If p.Value IsNot Nothing AndAlso Not IsReference(p.Value) OrElse TypeOf p.Value Is String Then
                If values.All(Function(kv) Not kv.Key.Equals(p.Name, StringComparison.OrdinalIgnoreCase)) Then Console.WriteLine(p.Name & ": " & CStr(p.Value))
            End If
        Next
        ' The exit code is 0 whatever result the command returned.
        Return 0
    End Function
End Module

''' <summary>The client's UI: notices and messages go to the console; a message box answers Yes or No
''' as the --answer option says.</summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    Private ReadOnly mYes As Boolean
    ''' <summary>
    ''' Holds every notice and message line in the order they arrived. The text of a notice goes
    ''' only to the console, not into Trace.
    ''' </summary>
    Public ReadOnly Property Trace As New List(Of String)

    Public Sub New(ByVal yes As Boolean)
        mYes = yes
    End Sub

    ''' <summary>
    ''' Always returns True, whatever the notice.
    ''' </summary>
    Public Function Notify(ByVal id As Integer, ByVal notifyType As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean Implements ISAFCallback.Notify
        Trace.Add("notify " & CInt(notifyType) & If(value Is Nothing, "", " " & CStr(value)))
        Console.WriteLine(Trace.Last() & If(text = "", "", ": " & text))
        Return True
    End Function

    Public Function MsgBox(ByVal id As Integer, ByVal prompt As String, Optional ByVal buttons As SAFMsgBoxStyle = 0, Optional ByVal title As String = "", Optional ByVal helpFile As String = "", Optional ByVal context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Trace.Add("message " & prompt)
        Console.WriteLine(Trace.Last())
        ' Buttons, title, help file and context are ignored. The result is Yes when the option was
        ' "yes", and otherwise the fixed value 7.
        Return If(mYes, SAFMsgBoxResult.la_Yes, CType(7, SAFMsgBoxResult))
    End Function
End Class
