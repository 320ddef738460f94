' Stand-in for the host's general document object (GDocument), reached through
' NewObject("GDocument"): the checks and links every document kind shares.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.Host

    <ProgId("GDocument_NET.GDocument")>
    Public Class GDocument
        Inherits SAFDataObject

        Public Sub New()
            Query = "SELECT * FROM GDOCUMENT"
        End Sub

        Private ReadOnly Property Connect As SAFConnection
            Get
                Return DirectCast(SAFConnect, SAFConnection)
            End Get
        End Property

        Public Overrides Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
            Select Case name.ToLowerInvariant()
                Case "docupdate" : Return DocUpdate(CType(ParamsValue(params, "DocObj"), ISAFObject))
                Case "createdocument" : Return CreateDocument(params)
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>A document may be saved unless it is dated on or before the fixed date in option
        ''' DateFixed/CapitalAssets (an OLE date number; 0 means none).</summary>
        Private Function DocUpdate(ByVal doc As ISAFObject) As Boolean
            Dim fixedDate = CDbl(Val(Connect.GetOption(0, "DateFixed", "CapitalAssets", 0)))
            Return fixedDate = 0 OrElse doc.Field("DocDate") Is Nothing OrElse CDate(doc.Field("DocDate")) > Date.FromOADate(fixedDate)
        End Function

        ''' <summary>Creates the target document from the source's date, partner and company, links it
        ''' with a GDocRel row and writes its ID into the source's ID&lt;TargetDoc&gt; column. A linked
        ''' target that is not certified is replaced; a certified one stays, and nothing is made.</summary>
        Private Function CreateDocument(ByVal params As ISAFParams) As Object
            Dim sourceDoc = CStr(ParamsValue(params, "SourceDoc")), targetDoc = CStr(ParamsValue(params, "TargetDoc"))
            Dim id = CInt(ParamsValue(params, "ID", 1))
            Dim old = Connect.Query("SELECT D.ID, D.IsCertified FROM GDocument D INNER JOIN GDocRel R ON D.ID = R.IDNextDoc " &
                                    "WHERE R.IDPrevDoc = $1 AND R.NextDocName = $2", id, targetDoc)
            If old.Rows.Count > 0 Then
                If old.Rows(0)("IsCertified") IsNot DBNull.Value AndAlso CBool(old.Rows(0)("IsCertified")) Then Return Nothing
                Connect.Execute("DELETE FROM GDocRel WHERE IDPrevDoc = $1 AND IDNextDoc = $2", id, old.Rows(0)("ID"))
                Connect.Execute("DELETE FROM GDocument WHERE ID = $1", old.Rows(0)("ID"))
            End If
            Dim newID = Connect.Scalar("INSERT INTO GDocument (DocName, RefType, DocDate, IDPartner, IDGRCompany, PartnerName) " &
                "SELECT $1, $1, DocDate, IDPartner, IDGRCompany, PartnerName FROM GDocument WHERE ID = $2 RETURNING ID", targetDoc, id)
            If newID Is Nothing Then Return Nothing
            Connect.Execute("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, $1, $2, $3, $4)", sourceDoc, targetDoc, id, newID)
            If Connect.ColumnDefaults(sourceDoc).ContainsKey(("ID" & targetDoc).ToLowerInvariant()) Then
                Connect.Execute("UPDATE " & sourceDoc & " SET ID" & targetDoc & " = $1 WHERE ID = $2", newID, id)
            End If
            Return newID
        End Function
    End Class
End Namespace
