' Stand-in for the host's server object (ISAFConnect.Parent): creates the business classes by their
' ProgId "<Type>_NET.<Type>", as the host loads its plug-ins, and generic objects over a SELECT.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Host

    Public Class SAFServer
        Implements ISAFServer

        Private ReadOnly mConnect As SAFConnection
        Private Shared sClasses As Dictionary(Of String, Type)

        Public Sub New(ByVal connect As SAFConnection)
            mConnect = connect
        End Sub

        ''' <summary>A type name gives that business class, a SELECT a generic object over it: filtered,
        ''' ordered and loaded; never Nothing.</summary>
        Public Function InitObject(ByVal objectOrSql As String, Optional ByVal query As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal rsType As SAFRecordSetType = 0) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As ISAFObject
            If objectOrSql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                obj = New SAFDataObject(mConnect) With {.Query = objectOrSql}
            Else
                obj = NewObject(objectOrSql)
                If query <> "" Then obj.Query = query
            End If
            obj.Filter = filter
            obj.Order = order
            obj.Init()
            Return obj
        End Function

        ''' <summary>The class with ProgId "name_NET.name", connected; a generic object over the table
        ''' of that name when there is none.</summary>
        Public Function NewObject(ByVal objectName As String) As ISAFObject Implements ISAFServer.NewObject
            Dim t As Type = Nothing
            If Not Classes().TryGetValue(objectName & "_NET." & objectName, t) Then
                Return New SAFDataObject(mConnect) With {.Query = "SELECT * FROM " & objectName}
            End If
            Dim obj = DirectCast(Activator.CreateInstance(t), ISAFObject)
            obj.SAFConnect = mConnect
            Return obj
        End Function

        Public Function NewISAFParams() As ISAFParams Implements ISAFServer.NewISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>There are no texts here: every key stands for itself.</summary>
        Public Function Translate(ByVal text As String, ByVal language As SAFLanguageEnum, Optional ByVal fallbackLanguage As SAFLanguageEnum = 0) As String Implements ISAFServer.Translate
            Return text
        End Function

        ''' <summary>The type names of the business classes.</summary>
        Public Function ClassNames() As IEnumerable(Of String)
            Return Classes().Keys.Select(Function(k) k.Substring(k.IndexOf("."c) + 1)).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The ISAFObject classes by ProgId, from the loaded assemblies and the plug-in
        ''' assemblies beside the program.</summary>
        Private Shared Function Classes() As Dictionary(Of String, Type)
            If sClasses IsNot Nothing Then Return sClasses
            Dim found As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            For Each file In Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
                Try
                    Assembly.LoadFrom(file)
                Catch ex As BadImageFormatException
                End Try
            Next
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    Continue For
                End Try
                For Each t In types
                    Dim progId = t.GetCustomAttribute(Of ProgIdAttribute)()
                    If progId IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(t) Then found(progId.Value) = t
                Next
            Next
            sClasses = found
            Return found
        End Function
    End Class
End Namespace
