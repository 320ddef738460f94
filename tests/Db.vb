' Test helper: a connection to an emptied database, set up once per run as the example's setup does.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Db
    Private sReady As Boolean

    ''' <summary>A new connection to a database whose data tables are empty.</summary>
    Public Function Fresh() As SAFConnection
        Dim connect As New SAFConnection()
        If Not sReady Then
            DatabaseSetup.Run(connect)
            sReady = True
        End If
        Dim tables = connect.Query("SELECT table_name FROM information_schema.tables WHERE table_schema = current_schema() AND table_type = 'BASE TABLE'").
            Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CStr(r(0)))
        connect.Execute("TRUNCATE " & String.Join(", ", tables))
        Return connect
    End Function

    ''' <summary>Adds a record through the example's save, as the host would; returns its ID.</summary>
    Public Function Add(ByVal connect As SAFConnection, ByVal type As String, ByVal ParamArray values() As String) As Integer
        Dim obj = connect.Parent.NewObject(type)
        obj.AddNew()
        Assert.Equal(0, Example.Program.Save(obj, Pairs(values), True, New Example.ConsoleCallback(False)))
        Return CInt(obj.Field("ID"))
    End Function

    Public Function Pairs(ByVal values() As String) As List(Of KeyValuePair(Of String, String))
        Return values.Select(Function(s) New KeyValuePair(Of String, String)(s.Split("="c, 2)(0), s.Split("="c, 2)(1))).ToList()
    End Function

    Public Function Value(ByVal connect As SAFConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Return connect.Scalar(sql, values)
    End Function
End Module

Public Module Documents
    ''' <summary>The error number a refused delete raises, 0 when it went through.</summary>
    Public Function DeleteError(ByVal connect As SAFConnection, ByVal type As String, ByVal id As Integer) As Integer
        Try
            Assert.True(connect.Parent.InitObject(type, "", "ID=" & id).Delete())
            Return 0
        Catch ex As Exception
            Return Err().Number
        End Try
    End Function

    ''' <summary>Edits a record through the example's save, with a callback answering yes or no.</summary>
    Public Function Edit(ByVal connect As SAFConnection, ByVal type As String, ByVal id As Integer, ByVal callback As ISAFCallback, ByVal ParamArray values() As String) As Integer
        Return Example.Program.Save(connect.Parent.InitObject(type, "", "ID=" & id), Db.Pairs(values), False, callback)
    End Function
End Module
