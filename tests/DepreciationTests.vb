' Depreciation: CreateCDAmortizing on the worked examples, its refusals, and CADocRow's
' CalculateMovementAmounts.
Public Class DepreciationTests

    ''' <summary>The common data: accounting year 2023, one receipt of asset 100 on 2023-01-17.</summary>
    Private Shared Function Receipt(ByVal connect As SAFConnection, ByVal begin As String, ByVal ParamArray extra() As String) As Integer
        ' The accounting year row goes straight into the table, while the receipt document and its
        ' row go through Db.Add. That way the example's save rules run on the two records the
        ' amortizing reads.
        connect.Execute("INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2023-01-01')")
        Dim doc = Db.Add(connect, "CDReceipts", "DocDate=2023-01-17")
        ' The receipt row carries cost 12000 (Ref 6000) at a 20% yearly rate, so the expected
        ' monthly charge is 12000 × 20 / 100 / 12 = 200, and 6000 × 20 / 100 / 12 = 100 for Ref.
        ' The receiver category, store, unit, article, account and worker given here reappear on
        ' the amortizing rows.
        Return Db.Add(connect, "CADocRow", {"IDCADocument=" & doc, "DocName=CDReceipts", "DocDate=2023-01-17", "IDCRCapitalAssets=100",
            "BaseQuantity=1", "BasicCost=12000", "BasicCostRef=6000", "DepreciatedCost=12000", "DepreciatedCostRef=6000", "DepreciationRate=20",
            "DepreciationBegin=" & begin, "IDReceiverCACat=5", "IDReceiverWorker=7", "IDReceiverStore=3", "IDGRUnit=1", "IDReceiverArticle=9",
            "IDBRAccount=2001"}.Concat(extra).ToArray())
    End Function

    ''' <summary>
    ''' The document ID goes in under "ID" with index "1", each extra "key=value" goes in as a
    ''' string, and CallBack is set only when a callback is given. The same params object is
    ''' returned so the caller can read what the command wrote back into it.
    ''' </summary>
    Private Shared Function Amortize(ByVal connect As SAFConnection, ByVal doc As Integer, ByVal callback As ISAFCallback, ByVal ParamArray extra() As String) As ISAFParams
        Dim params = connect.Parent.NewISAFParams()
        ParamsValue(params, "ID", "1") = doc
        For Each kv In Db.Pairs(extra)
            ParamsValue(params, kv.Key) = kv.Value
        Next
        If callback IsNot Nothing Then ParamsValue(params, "CallBack") = callback
        ' A refused run returns Nothing, which the tests then read back as a null Result. A
        ' successful one also leaves ReturnID and DocObj in params, as the first theory asserts.
        ParamsValue(params, "Result") = connect.Parent.InitObject("CDAmortizing", "", "ID=" & doc).Execute("CreateCDAmortizing", params)
        Return params
    End Function

    ''' <summary>The document's rows: date, charge, charge Ref, opening cost, opening remaining value.</summary>
    Private Shared Function Rows(ByVal connect As SAFConnection, ByVal doc As Integer) As String()
        ' The format prints the row date, then the charge/charge Ref, the opening cost with no
        ' decimals, and the opening remaining value/Ref with up to two decimals, so 7408.20 prints
        ' as 7408.2. It ends with "w" and the sender/receiver worker; a null worker prints as
        ' nothing, giving "w/".
        Return connect.Query("SELECT DocDate, DepreciatedCost, DepreciatedCostRef, IBasicCost, IDepreciatedCost, IDepreciatedCostRef, IDSenderWorker, IDReceiverWorker " &
                             "FROM CADocRow WHERE IDCADocument = $1 ORDER BY DocDate", doc).Rows.Cast(Of System.Data.DataRow)().
            Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyy-MM-dd} {1:0.00}/{2:0.00} {3:0} {4:0.##}/{5:0.##} w{6}/{7}", r.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' With "N" the first charge falls in the month after the 2023-01-17 receipt (February); with
    ''' "C" it starts in the receipt's own month. Up to the 2023-03-31 document date there is one
    ''' row per month end, and each row's opening value is the previous one less 200 (Ref 100):
    ''' 12000, 11800, 11600.
    ''' </summary>
    <Theory>
    <InlineData("N", "2023-02-28 200.00/100.00 12000 12000/6000 w7/7", "2023-03-31 200.00/100.00 12000 11800/5900 w7/7")>
    <InlineData("C", "2023-01-31 200.00/100.00 12000 12000/6000 w7/7", "2023-02-28 200.00/100.00 12000 11800/5900 w7/7", "2023-03-31 200.00/100.00 12000 11600/5800 w7/7")>
    Public Sub TheFirstDocumentChargesEveryMonthFromTheReceipt(ByVal begin As String, ByVal ParamArray expected() As String)
        Using connect = Db.Fresh()
            Receipt(connect, begin)
            Dim doc = Db.Add(connect, "CDAmortizing", "DocDate=2023-03-31")
            Dim trace As New Example.ConsoleCallback(False)
            Dim params = Amortize(connect, doc, trace)
            Assert.True(CBool(ParamsValue(params, "Result")))
            Assert.Equal(doc, CInt(ParamsValue(params, "ReturnID")))
            Assert.IsAssignableFrom(Of ISAFObject)(ParamsValue(params, "DocObj"))
            Assert.Equal(expected, Rows(connect, doc))
            ' The same trace is expected for both begin values, so the number of progress
            ' notifications does not follow the number of rows written. The six "notify 2" entries
            ' match the 6 carried by the opening "notify 1".
            Assert.Equal({"notify 1 6", "notify 2", "notify 2", "notify 2", "notify 2", "notify 2", "notify 2", "notify 3"}, trace.Trace)
            ' Only the row on the document's own date is checked for these values. It takes the
            ' sender category, store, unit, article and account from the receipt, and the project
            ' stays null.
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM CADocRow WHERE IDSenderCACat = 5 AND IDReceiverCACat = 5 AND IDSenderStore = 3 " &
                "AND IDGRUnit = 1 AND IDReceiverArticle = 9 AND IDBRAccount = 2001 AND IDReceiverProject IS NULL AND IDCADocument = $1 AND DocDate = '2023-03-31'", doc)))
        End Using
    End Sub

    <Fact>
    Public Sub AFollowingDocumentStartsFromTheBalancesTheFirstLeft()
        Using connect = Db.Fresh()
            Receipt(connect, "N")
            Dim first = Db.Add(connect, "CDAmortizing", "DocDate=2023-03-31")
            Amortize(connect, first, Nothing)
            Dim second = Db.Add(connect, "CDAmortizing", "DocDate=2023-04-30", "IDWorker=8")
            Assert.True(CBool(ParamsValue(Amortize(connect, second, Nothing), "Result")))
            ' The second document writes one April row whose opening 11600/5800 is what the first
            ' document's two charges left (12000 − 2 × 200). Its receiver worker 8 comes from the
            ' document's IDWorker, while the sender keeps 7.
            Assert.Equal({"2023-04-30 200.00/100.00 12000 11600/5800 w7/8"}, Rows(connect, second))

            Dim refused As New Example.ConsoleCallback(False)
            ' Once a later amortizing document exists, recomputing the first is refused with
            ' Err_ExistsLinkedDoc. Its two rows stay in place.
            Assert.Null(ParamsValue(Amortize(connect, first, refused), "Result"))
            Assert.Contains("message Err_ExistsLinkedDoc CDAmortizing", refused.Trace)
            Assert.Equal(2, Rows(connect, first).Length)

            ' NoCheck=True lets the same recomputation through despite the later document.
            Assert.True(CBool(ParamsValue(Amortize(connect, first, Nothing, "NoCheck=True"), "Result")))
        End Using
    End Sub

    <Fact>
    Public Sub ACertifiedDocumentIsNotRecomputed()
        Using connect = Db.Fresh()
            Receipt(connect, "N")
            Dim doc = Db.Add(connect, "CDAmortizing", "DocDate=2023-03-31", "IsCertified=True")
            Dim trace As New Example.ConsoleCallback(False)
            ' A certified document is refused with Err_ChangeCertifiedDoc. It still ends with the
            ' closing "notify 3" and writes no rows.
            Assert.Null(ParamsValue(Amortize(connect, doc, trace), "Result"))
            Assert.Contains("message Err_ChangeCertifiedDoc", trace.Trace)
            Assert.Equal("notify 3", trace.Trace.Last())
            Assert.Empty(Rows(connect, doc))
        End Using
    End Sub

    ''' <summary>
    ''' First case, begin C from 2023-01-10 at 100%: the monthly charge is 1000/12 = 83.33 (Ref
    ''' 41.67) in January, against 150/75 left. In February only 66.67/33.33 is left, so the charge
    ''' is capped there. March then has nothing to charge and gets no row. Second case: 7408.20 × 20
    ''' / 100 / 12 = 123.47. With approximation the charge becomes 123.45, the nearest five cents,
    ''' while the Ref charge stays 123.47.
    ''' </summary>
    <Theory>
    <InlineData("1000", "500", "150", "75", "100", "2023-03-31", False, "2023-01-31 83.33/41.67 1000 150/75 w/", "2023-02-28 66.67/33.33 1000 66.67/33.33 w/")>
    <InlineData("7408.20", "7408.20", "7408.20", "7408.20", "20", "2023-01-31", True, "2023-01-31 123.45/123.47 7408 7408.2/7408.2 w/")>
    Public Sub TheChargeStopsAtTheRemainingValueAndIsApproximatedToFiveCents(ByVal cost As String, ByVal costRef As String, ByVal left As String, ByVal leftRef As String,
            ByVal rate As String, ByVal docDate As String, ByVal approximated As Boolean, ByVal ParamArray expected() As String)
        Using connect = Db.Fresh()
            connect.Execute("INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2023-01-01')")
            Db.Add(connect, "CADocRow", "IDCADocument=" & Db.Add(connect, "CDReceipts", "DocDate=2023-01-10"), "DocName=CDReceipts", "DocDate=2023-01-10", "IDCRCapitalAssets=100",
                   "DepreciationBegin=C", "BaseQuantity=1", "BasicCost=" & cost, "BasicCostRef=" & costRef, "DepreciatedCost=" & left, "DepreciatedCostRef=" & leftRef, "DepreciationRate=" & rate)
            Dim doc = Db.Add(connect, "CDAmortizing", "DocDate=" & docDate)
            ' Pairs passes the flag as the string "True" or "False".
            Amortize(connect, doc, Nothing, "IsApproximated=" & approximated)
            Assert.Equal(expected, Rows(connect, doc))
        End Using
    End Sub

    <Fact>
    Public Sub AnAmortizingDocumentIsDeletedOnlyWhenNoLaterOneExists()
        Using connect = Db.Fresh()
            Dim first = Db.Add(connect, "CDAmortizing", "DocDate=2023-03-31")
            Dim sameDay = Db.Add(connect, "CDAmortizing", "DocDate=2023-03-31")
            Dim later = Db.Add(connect, "CDAmortizing", "DocDate=2023-04-30")
            ' The first document cannot be deleted while the April one exists. The error number is
            ' the one DocumentTests names LinkedRows.
            Assert.Equal(-2147220979, DeleteError(connect, "CDAmortizing", first))
            Assert.Equal(0, DeleteError(connect, "CDAmortizing", later))
            ' The document on the same date does not block the delete once the later one is gone.
            Assert.Equal(0, DeleteError(connect, "CDAmortizing", first))
            Assert.Equal(0, Edit(connect, "CDAmortizing", sameDay, Nothing, "IsCertified=True"))
            ' Certifying a document makes its delete fail with the other number, named Certified
            ' in DocumentTests.
            Assert.Equal(-2147220892, DeleteError(connect, "CDAmortizing", sameDay))
        End Using
    End Sub

    ''' <summary>
    ''' The receipt of asset 7 leaves 9000/4500 at 200 (Ref 100) a month. With C, February to April
    ''' is three charges, so 9000 − 600 = 8400 and 4500 − 300 = 4200. With N, March and April give
    ''' 8200/4100. The months are counted by the movement row's own begin value, since the receipt's
    ''' begin is C in every case.
    ''' </summary>
    <Theory>
    <InlineData("C", False, "8400.0000 8400.0000 4200.0000")>
    <InlineData("N", False, "8200.0000 8200.0000 4100.0000")>
    <InlineData("C", True, "8400.0000 8400.0000 4200.0000")>
    Public Sub AMovementRowGetsTheValueLeftOnItsDate(ByVal begin As String, ByVal amortized As Boolean, ByVal expected As String)
        Using connect = Db.Fresh()
            Dim receipt = Db.Add(connect, "CDReceipts", "DocDate=2024-02-01")
            Dim movement = Db.Add(connect, "CDMovement", "DocDate=2024-05-15")
            Db.Add(connect, "CADocRow", "IDCADocument=" & receipt, "IDCRCapitalAssets=7", "DocName=CDReceipts", "DocDate=2024-02-01", "DepreciationBegin=C",
                   "DepreciationRate=20", "BasicCost=12000", "BasicCostBase=12000", "BasicCostRef=6000", "Amount=9000", "AmountBase=9000", "AmountRef=4500")
            Dim row = Db.Add(connect, "CADocRow", "IDCADocument=" & movement, "IDCRCapitalAssets=7", "DocName=CDMovement", "DocDate=2024-05-15",
                             "DepreciationBegin=" & begin, "DepreciationRate=20")
            If amortized Then
                Dim amortizing = Db.Add(connect, "CDAmortizing", "DocDate=2024-03-31")
                ' The amortizing row books 400/200 up to 2024-03-31, equal to the February and
                ' March charges. The expected result therefore stays 8400/4200.
                Db.Add(connect, "CADocRow", "IDCADocument=" & amortizing, "IDCRCapitalAssets=7", "DocName=CDAmortizing", "DocDate=2024-03-31",
                       "Amount=400", "AmountBase=400", "AmountRef=200")
            End If
            Assert.Equal(0, Example.Program.Exec(connect, "CADocRow", "CalculateMovementAmounts", Db.Pairs({"ID=" & row, "DocDate=2024-05-15"}), Nothing))
            Dim r = connect.Query("SELECT BasicCost, BasicCostRef, Amount, AmountBase, AmountRef FROM CADocRow WHERE ID = $1", row).Rows(0)
            ' Cost and cost Ref are taken unchanged from the receipt. The expected strings carry
            ' four decimals because that is how the column values print.
            Assert.Equal("12000.0000 6000.0000", r(0).ToString() & " " & r(1).ToString())
            Assert.Equal(expected, String.Join(" ", r(2), r(3), r(4)))
        End Using
    End Sub
End Class
