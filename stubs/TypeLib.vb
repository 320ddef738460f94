' Stand-in for the host's type library (SAFTypeLibNET): the interfaces the plug-in classes implement
' and call, and the let_ forms of the COM property Let.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFObject
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        ReadOnly Property SAFType As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Default Property Field(ByVal pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        ReadOnly Property IsValid As Boolean
        Property Bookmark As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
    End Interface

    ''' <summary>COM told the value assignment (Let) from the object assignment (Set); in .NET both are
    ''' the one setter.</summary>
    Public Module ISAFObjectLetExtensions
        <System.Runtime.CompilerServices.Extension()>
        Public Sub let_Field(ByVal obj As ISAFObject, ByVal pIndex As String, ByVal value As Object)
            obj.Field(pIndex) = value
        End Sub

        <System.Runtime.CompilerServices.Extension()>
        Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal value As Object)
            obj.Attributes(index) = value
        End Sub
    End Module

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object
        Function GetOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object
        Sub SetOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, ByVal value As Object, Optional ByVal flag As Boolean = False)
        Function GetUserOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object
        ReadOnly Property UserID As Integer
        Function GetAudit(ByVal userID As Integer, ByVal section As String, ByVal objectType As String, ByVal objectID As Integer, ByVal action As Integer) As Integer
        Sub WriteLog(ByVal action As LogActionEnum, ByVal objectType As String, ByVal objectID As Object, ByVal description As String, ByVal code As Object, ByVal extra As Integer)
        ReadOnly Property DBType As Integer
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
    End Interface

    ''' <summary>The server object behind ISAFConnect.Parent.</summary>
    Public Interface ISAFServer
        Function InitObject(ByVal objectOrSql As String, Optional ByVal query As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal rsType As SAFRecordSetType = 0) As ISAFObject
        Function NewObject(ByVal objectName As String) As ISAFObject
        Function NewISAFParams() As ISAFParams
        Function Translate(ByVal text As String, ByVal language As SAFLanguageEnum, Optional ByVal fallbackLanguage As SAFLanguageEnum = 0) As String
    End Interface

    Public Interface ISAFFields
        Inherits System.Collections.IEnumerable
        Sub Clear()
        Function NewField() As ISAFField
        Sub Add(ByVal field As ISAFField)
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object
        Property IndexType As IndexTypeEnum
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
        Property DefaultValue As Object
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    ''' <summary>The client's UI channel, handed in as params "CallBack".</summary>
    Public Interface ISAFCallback
        Function Notify(ByVal id As Integer, ByVal notifyType As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean
        Function MsgBox(ByVal id As Integer, ByVal prompt As String, Optional ByVal buttons As SAFMsgBoxStyle = 0, Optional ByVal title As String = "", Optional ByVal helpFile As String = "", Optional ByVal context As Integer = 0) As SAFMsgBoxResult
    End Interface
End Namespace
