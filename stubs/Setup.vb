' Stand-in for the host's database setup and structure update: the host's own objects from
' Schema.sql, then UpdateTableStruc with Action "Update_Table" and then "Update_View" on every
' business class, as the host's structure update runs it; then it records the version applied.
Imports System.IO
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.Host

    Public Module DatabaseSetup

        ''' <summary>The structure version the classes' conversions bring a database to.</summary>
        Public Const StructureVersion As Integer = 39238

        Public Sub Run(ByVal connect As SAFConnection)
            Dim schema As String
            Using reader As New StreamReader(GetType(DatabaseSetup).Assembly.GetManifestResourceStream("Schema.sql"))
                schema = reader.ReadToEnd()
            End Using
            Dim parts = schema.Split("-- after the tables")
            connect.Execute(parts(0))
            Dim server = DirectCast(connect.Parent, SAFServer)
            Dim objects = server.ClassNames().Select(Function(n) server.NewObject(n)).ToList()
            ' A view with a select target is the base of the other views: it goes first.
            objects = objects.OrderBy(Function(o) CStr(o.Attributes(ISAFObjectAttributeEnum.SAFSelectTarget)) = "").ToList()
            StructureUpdate(connect, objects, "Update_Table")
            connect.Execute(parts(1))
            StructureUpdate(connect, objects, "Update_View")
            connect.SetOption(0, "Database", "LastStrucChange", StructureVersion)
        End Sub

        Private Sub StructureUpdate(ByVal connect As SAFConnection, ByVal objects As List(Of ISAFObject), ByVal action As String)
            For Each obj In objects
                Dim params = connect.Parent.NewISAFParams()
                ParamsValue(params, "Action") = action
                obj.Execute("UpdateTableStruc", params)
            Next
        End Sub
    End Module
End Namespace
