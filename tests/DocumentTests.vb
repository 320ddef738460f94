' The documents: saving through GDocument, their rows, the delete rules, the invoice links and offers.
Public Class DocumentTests
    ''' <summary>
    ''' This is the error number a delete raises when another document's row for the same asset
    ''' exists at or after this document's date.
    ''' </summary>
    Private Const LinkedRows As Integer = -2147220979
    ''' <summary>
    ''' This is the error number a delete raises for a certified document.
    ''' </summary>
    Private Const Certified As Integer = -2147220892

    <Theory>
    <InlineData("CDReceipts")>
    <InlineData("CDMovement")>
    <InlineData("CDConsumption")>
    <InlineData("CDRebuilding")>
    <InlineData("CDAmortizing")>
    <InlineData("CADocument")>
    Public Sub SavingADocumentWritesTheHeaderAndTheKindsView(ByVal kind As String)
        Using connect = Db.Fresh()
            ' An empty PartnerName is passed so that the test can check what the save stores in
            ' its place.
            Dim id = Db.Add(connect, kind, "DocDate=2024-03-10", "PartnerName=")
            Dim header = connect.Query("SELECT DocName, PartnerName, DocGUID::text AS g, RefType FROM GDocument WHERE ID = $1", id).Rows(0)
            ' Each kind writes its own name into GDocument.DocName, while a plain CADocument
            ' leaves it empty or null. RefType is CADocument for all of them.
            Assert.Equal(If(kind = "CADocument", "", kind), If(header("DocName") Is DBNull.Value, "", CStr(header("DocName"))))
            Assert.Equal("CADocument", CStr(header("RefType")))
            ' The GUID's text form has 36 characters, so a GUID was generated on the first save.
            Assert.Equal(36, CStr(header("g")).Length)
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM L_CADocument WHERE IDREF = $1", id)))
            For Each other In {"CDReceipts", "CDMovement", "CDConsumption", "CDRebuilding", "CDAmortizing"}
                ' Only the kind's own table gains a row; every other kind's table stays empty.
                Assert.Equal(If(other = kind, 1L, 0L), CLng(Db.Value(connect, "SELECT count(*) FROM " & other)))
            Next
            ' For the kinds, the empty partner name is stored as a single space.
            If kind <> "CADocument" Then Assert.Equal(" ", CStr(header("PartnerName")))

            Assert.Equal(0, Edit(connect, kind, id, Nothing, "Explanation=again"))
            ' A later save keeps the GUID created by the first one.
            Assert.Equal(CStr(header("g")), CStr(Db.Value(connect, "SELECT DocGUID::text FROM GDocument WHERE ID = $1", id)))
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentOnOrBeforeTheFixedDateIsNotSaved()
        Using connect = Db.Fresh()
            ' The fixed date is stored as an OLE Automation date. A document dated 2024-03-10,
            ' before it, fails Update and leaves GDocument empty.
            connect.SetOption(0, "DateFixed", "CapitalAssets", New Date(2024, 3, 31).ToOADate())
            Dim doc = connect.Parent.NewObject("CDReceipts")
            doc.AddNew()
            doc.Field("DocDate") = "2024-03-10"
            Assert.False(doc.Update())
            Assert.Equal(0L, CLng(Db.Value(connect, "SELECT count(*) FROM GDocument")))
        End Using
    End Sub

    <Fact>
    Public Sub ARowWritesThroughItsLinkIntoTheDocument()
        Using connect = Db.Fresh()
            Dim doc = Db.Add(connect, "CDReceipts", "DocDate=2024-02-01")
            Dim row = Db.Add(connect, "CADocRow", "IDCADocument=" & doc, "IDCRCapitalAssets=7", "DocName=CDReceipts", "DocDate=2024-02-01", "BasicCost=12000", "DepreciationRate=20")
            ' The "CADOCUMENT." prefix sends Explanation through the row's link into the linked
            ' document's GDocument record. In the same save, BasicCost goes into the row itself.
            Assert.Equal(0, Edit(connect, "CADocRow", row, Nothing, "BasicCost=12500", "CADOCUMENT.Explanation=via row"))
            Assert.Equal(12500D, CDec(Db.Value(connect, "SELECT BasicCost FROM CADocRow WHERE ID = $1", row)))
            Assert.Equal("via row", CStr(Db.Value(connect, "SELECT Explanation FROM GDocument WHERE ID = $1", doc)))
        End Using
    End Sub

    <Theory>
    <InlineData("CDReceipts")>
    <InlineData("CDMovement")>
    <InlineData("CDConsumption")>
    <InlineData("CDRebuilding")>
    <InlineData("CADocument")>
    Public Sub ADocumentIsDeletedOnlyWhenNothingFollowsItsRows(ByVal kind As String)
        Using connect = Db.Fresh()
            Dim first = Db.Add(connect, kind, "DocDate=2024-03-10")
            ' Each document gets one row for asset 7. The second document's row has the same date
            ' but is created later.
            Db.Add(connect, "CADocRow", "IDCADocument=" & first, "IDCRCapitalAssets=7", "DocDate=2024-03-10")
            Dim second = Db.Add(connect, "CDMovement", "DocDate=2024-03-10")
            Db.Add(connect, "CADocRow", "IDCADocument=" & second, "IDCRCapitalAssets=7", "DocDate=2024-03-10")

            ' The later movement row for the same asset blocks the first document's delete.
            Assert.Equal(LinkedRows, DeleteError(connect, kind, first))
            Assert.Equal(0, Edit(connect, kind, first, Nothing, "IsCertified=True"))
            ' Certification takes precedence: the delete now fails with Certified instead of
            ' LinkedRows.
            Assert.Equal(Certified, DeleteError(connect, kind, first))
            Assert.Equal(0, Edit(connect, kind, first, Nothing, "IsCertified=False"))
            Dim amortizing = Db.Add(connect, "CDAmortizing", "DocDate=2024-03-31")
            ' An amortizing document dated after the movement also counts as a later document.
            ' Deleting the amortizing document itself goes through, since nothing follows it.
            Assert.Equal(LinkedRows, DeleteError(connect, "CDMovement", second))
            Assert.Equal(0, DeleteError(connect, "CDAmortizing", amortizing))

            Assert.Equal(0, DeleteError(connect, "CDMovement", second))
            ' Documents are deleted in reverse order, and their rows go with them, leaving both
            ' tables empty.
            Assert.Equal(0, DeleteError(connect, kind, first))
            Assert.Equal(0L, CLng(Db.Value(connect, "SELECT count(*) FROM CADocRow")))
            Assert.Equal(0L, CLng(Db.Value(connect, "SELECT count(*) FROM GDocument")))
        End Using
    End Sub

    <Theory>
    <InlineData("CDReceipts", "PDInvoice")>
    <InlineData("CDConsumption", "SDInvoice")>
    Public Sub TheInvoiceLinkFollowsTheDocumentsInvoiceField(ByVal kind As String, ByVal invoice As String)
        Using connect = Db.Fresh()
            Dim doc = Db.Add(connect, kind, "DocDate=2024-03-10")
            Dim oldInvoice = CInt(connect.Scalar("INSERT INTO GDocument (DocName) VALUES ($1) RETURNING ID", invoice))
            Dim newInvoice = CInt(connect.Scalar("INSERT INTO GDocument (DocName) VALUES ($1) RETURNING ID", invoice))
            ' The document starts linked to the old invoice through a GDocRel row that is inserted
            ' directly.
            connect.Execute("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, $1, $2, $3, $4)", kind, invoice, doc, oldInvoice)
            Dim links = Function() connect.Query("SELECT IDNextDoc FROM GDocRel WHERE IDPrevDoc = $1", doc).Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CInt(r(0))).ToList()

            Assert.Equal(0, Edit(connect, kind, doc, Nothing, "ID" & invoice & "=" & newInvoice))
            ' Saving a new ID in the invoice field replaces the old link rather than adding a
            ' second one.
            Assert.Equal({newInvoice}, links())

            Dim obj = connect.Parent.InitObject(kind, "", "ID=" & doc)
            obj.Field("ID" & invoice) = 0
            Assert.True(obj.Update())
            Dim params = connect.Parent.NewISAFParams()
            ParamsValue(params, "ID", 1) = doc
            ParamsValue(params, "IsCreated") = True
            ' A plain Update followed by AfterUpdate with IsCreated set to True leaves the link in
            ' place.
            obj.Execute("AfterUpdate", params)
            Assert.Equal({newInvoice}, links())

            Assert.Equal(0, Edit(connect, kind, doc, Nothing, "Explanation=x"))
            ' The next save through Save, with the invoice field still 0, removes the link.
            Assert.Empty(links())
        End Using
    End Sub

    <Theory>
    <InlineData("CDReceipts", "CreatePDInvoice", "PDInvoice")>
    <InlineData("CDRebuilding", "CreatePDInvoice", "PDInvoice")>
    <InlineData("CDConsumption", "CreateSDInvoice", "SDInvoice")>
    Public Sub TheInvoiceIsCreatedAndLinked(ByVal kind As String, ByVal command As String, ByVal invoice As String)
        Using connect = Db.Fresh()
            Dim doc = Db.Add(connect, kind, "DocDate=2024-03-10", "IDPartner=10")
            ' The created invoice takes the document's date and partner. It is linked through
            ' GDocRel with both document names, and its ID is written back into the document's
            ' invoice field.
            Assert.Equal(0, Example.Program.Exec(connect, kind, command, Db.Pairs({"ID=" & doc}), Nothing))
            Dim created = connect.Query("SELECT D.ID, D.DocName, D.DocDate, D.IDPartner FROM GDocument D INNER JOIN GDocRel R ON R.IDNextDoc = D.ID " &
                                        "WHERE R.IDPrevDoc = $1 AND R.PrevDocName = $2 AND R.NextDocName = $3", doc, kind, invoice).Rows(0)
            Assert.Equal(invoice, CStr(created("DocName")))
            Assert.Equal(New Date(2024, 3, 10), CDate(created("DocDate")))
            Assert.Equal(10, CInt(created("IDPartner")))
            Assert.Equal(CInt(created("ID")), CInt(Db.Value(connect, "SELECT ID" & invoice & " FROM " & kind & " WHERE ID = $1", doc)))
        End Using
    End Sub

    <Theory>
    <InlineData("CDReceipts")>
    <InlineData("CDConsumption")>
    <InlineData("CDRebuilding")>
    Public Sub AfterASaveTheLinkedInvoiceIsOfferedAgain(ByVal kind As String)
        Using connect = Db.Fresh()
            Dim doc = Db.Add(connect, kind, "DocDate=2024-03-10")
            Dim command = If(kind = "CDConsumption", "CreateSDInvoice", "CreatePDInvoice")
            Example.Program.Exec(connect, kind, command, Db.Pairs({"ID=" & doc}), Nothing)
            Dim invoice = Function() CInt(Db.Value(connect, "SELECT IDNextDoc FROM GDocRel WHERE IDPrevDoc = $1", doc))
            Dim before = invoice()

            Dim no As New Example.ConsoleCallback(False)
            ' When the callback answers no, the user is asked with Mes_RecreateInvoice and the
            ' linked invoice stays.
            Edit(connect, kind, doc, no, "Explanation=a")
            Assert.Equal({"message Mes_RecreateInvoice"}, no.Trace)
            Assert.Equal(before, invoice())

            Dim yes As New Example.ConsoleCallback(True)
            Edit(connect, kind, doc, yes, "Explanation=b")
            ' Answering yes replaces the invoice with a new one.
            Assert.NotEqual(before, invoice())

            ' The AlwaysYes answer is stored per user and per kind. With it, the invoice is
            ' recreated without any message.
            connect.SetOption(connect.UserID, kind, "AskDocRel", "AlwaysYes")
            Dim silent As New Example.ConsoleCallback(False)
            before = invoice()
            Edit(connect, kind, doc, silent, "Explanation=c")
            Assert.Empty(silent.Trace)
            Assert.NotEqual(before, invoice())

            connect.Execute("UPDATE GDocument SET IsCertified = true WHERE ID = $1", invoice())
            Dim refused As New Example.ConsoleCallback(True)
            before = invoice()
            Edit(connect, kind, doc, refused, "Explanation=d")
            ' A certified invoice is never recreated: even a yes-answering callback only gets
            ' Mes_NoRecreate_IsCertified.
            Assert.Equal({"message Mes_NoRecreate_IsCertified"}, refused.Trace)
            Assert.Equal(before, invoice())
        End Using
    End Sub
End Class
