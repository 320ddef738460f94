' The reports: CPReport's asset state on the worked examples, its currency switch and codes, and
' CPMovement's movement list with its filters and codes; the row objects read through their links.
Public Class ReportTests

    ''' <summary>A callback that answers every notice, but refuses the given step notice.</summary>
    Private Class Refusing
        Implements ISAFCallback
        ''' <summary>
        ''' Records each Notify call as its numeric notify type, with ":" and the value appended
        ''' when a value is passed, and each MsgBox call as its prompt, in call order.
        ''' </summary>
        Public ReadOnly Trace As New List(Of String)
        ''' <summary>
        ''' The number of the type-2 notice at which Notify returns False. Zero never refuses,
        ''' because the counter is raised before the comparison and so is at least 1 whenever it is
        ''' compared.
        ''' </summary>
        Private ReadOnly mRefuse As Integer
        ''' <summary>
        ''' Counts only the type-2 notices seen so far.
        ''' </summary>
        Private mSteps As Integer

        Public Sub New(ByVal refuseStep As Integer)
            mRefuse = refuseStep
        End Sub

        Public Function Notify(ByVal id As Integer, ByVal notifyType As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean Implements ISAFCallback.Notify
            Trace.Add(CInt(notifyType) & If(value Is Nothing, "", ":" & CStr(value)))
            ' The step counter is raised before the answer is computed, so Refusing(2) answers
            ' True to the first step notice and False to the second.
            If CInt(notifyType) = 2 Then mSteps += 1
            ' False comes only from a type-2 notice whose running count equals mRefuse. Every
            ' other notice, including later step notices, gets True.
            Return mSteps <> mRefuse OrElse CInt(notifyType) <> 2
        End Function

        ''' <summary>
        ''' The prompt goes into the same trace as the notices, so a test can check where a message
        ''' fell among them. The zero return is the enum's default value.
        ''' </summary>
        Public Function MsgBox(ByVal id As Integer, ByVal prompt As String, Optional ByVal buttons As SAFMsgBoxStyle = 0, Optional ByVal title As String = "", Optional ByVal helpFile As String = "", Optional ByVal context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Trace.Add(prompt)
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Builds a parameter set holding the object's ID and the optional callback, then runs the
    ''' command on the object loaded for that ID. The command's return value is stored under Result,
    ''' and the whole set is returned so a test can also read what the command wrote, such as
    ''' ReturnID or Cancelled.
    ''' </summary>
    Private Shared Function Run(ByVal connect As SAFConnection, ByVal type As String, ByVal id As Integer, ByVal callback As ISAFCallback, Optional ByVal command As String = "MakeReport") As ISAFParams
        Dim params = connect.Parent.NewISAFParams()
        ParamsValue(params, "ID", "1") = id
        ' With a Nothing callback the set has no CallBack entry at all, which is how the untraced
        ' runs are made.
        If callback IsNot Nothing Then ParamsValue(params, "CallBack") = callback
        ParamsValue(params, "Result") = connect.Parent.InitObject(type, "", "ID=" & id).Execute(command, params)
        Return params
    End Function

    ''' <summary>The common setup: year 2024, one receipt of asset 1 on 2024-01-15, flag N.</summary>
    Private Shared Sub Receipt(ByVal connect As SAFConnection, Optional ByVal begin As String = "N")
        ' The accounting year starting on 2024-01-01 is inserted before the receipt that falls in
        ' it.
        connect.Execute("INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2024-01-01')")
        Dim doc = Db.Add(connect, "CDReceipts", "DocDate=2024-01-15")
        ' Asset 1 is received at 12000 base and 6000 ref, at a 20 rate, going to category 5 and
        ' worker 7. The begin flag is passed through unchanged from the caller.
        Db.Add(connect, "CADocRow", "IDCADocument=" & doc, "IDCRCapitalAssets=1", "DocName=CDReceipts", "DocDate=2024-01-15", "BasicCost=12000",
               "BasicCostRef=6000", "DepreciatedCost=12000", "DepreciatedCostRef=6000", "BaseQuantity=1", "DepreciationRate=20",
               "DepreciationBegin=" & begin, "IDReceiverCACat=5", "IDReceiverWorker=7", "ChargeTo=2024-01-15")
    End Sub

    Private Shared Function ReportRow(ByVal connect As SAFConnection, ByVal report As Integer) As String
        ' Only the first row is read. The column order here must match the numbered slots of the
        ' format string below.
        Dim rows = connect.Query("SELECT IDCRCapitalAssetsCat, IDEREmployee, DocDate, BasicCost, BasicCostRef, Amount, AmountRef, TotalAmount, TotalAmountRef, " &
                                 "AmountYear, AmountYearRef, AmountMonth, AmountMonthRef, Quantity, ChargeTo FROM CPReportRow WHERE IDCPReport = $1", report).Rows
        ' An empty string stands for a report that produced no row.
        If rows.Count = 0 Then Return ""
        ' Invariant culture keeps the dates and decimals independent of the machine's locale. Each
        ' "x/y" pair is a base value followed by its ref value.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "c{0} w{1} {2:yyyy-MM-dd} {3:0}/{4:0} {5:0.##}/{6:0.##} {7:0.##}/{8:0.##} {9:0.##}/{10:0.##} {11:0.##}/{12:0.##} q{13:0} {14:yyyy-MM-dd}", rows(0).ItemArray)
    End Function

    ''' <summary>
    ''' The figures agree with 12000 at 20 a year: 2400 a year and 200 a month. Five months to June
    ''' give 1000 as TotalAmount, leaving 11000 as Amount, and 12000 / 2400 = 5 years runs to
    ''' 2029-01-31. The ref column is half of each.
    ''' </summary>
    Private Const ExampleA As String = "c5 w7 2029-01-31 12000/6000 11000/5500 1000/500 2400/1200 200/100 q1 2024-01-15"

    <Fact>
    Public Sub TheReportShowsEachAssetsStateOnItsDate()
        Using connect = Db.Fresh()
            Receipt(connect)
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30")
            ' Refusing(0) never refuses, so here it only records the notices.
            Dim trace As New Refusing(0)
            Dim params = Run(connect, "CPReport", report, trace)
            Assert.True(CBool(ParamsValue(params, "Result")))
            Assert.Equal(report, CInt(ParamsValue(params, "ReturnID")))
            Assert.Equal(ExampleA, ReportRow(connect, report))
            ' A single type-1 notice carrying 10, then nine step notices, then a single type-3
            ' notice.
            Assert.Equal({"1:10"}.Concat(Enumerable.Repeat("2", 9)).Append("3"), trace.Trace)
        End Using
    End Sub

    <Fact>
    Public Sub EarlierAmortizationGivesTheSameState()
        Using connect = Db.Fresh()
            Receipt(connect)
            ' Two amortization rows of 200/100 each, for February and March, are already posted
            ' before the report date.
            Dim amortizing = Db.Add(connect, "CDAmortizing", "DocDate=2024-03-31")
            For Each rowDate In {"2024-02-29", "2024-03-31"}
                Db.Add(connect, "CADocRow", "IDCADocument=" & amortizing, "IDCRCapitalAssets=1", "DocName=CDAmortizing", "DocDate=" & rowDate,
                       "DepreciatedCost=200", "DepreciatedCostRef=100", "DepreciationRate=20")
            Next
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30")
            Assert.True(CBool(ParamsValue(Run(connect, "CPReport", report, Nothing), "Result")))
            ' The same row as with no amortization, so the result does not depend on those months
            ' being posted already.
            Assert.Equal(ExampleA, ReportRow(connect, report))
        End Using
    End Sub

    <Fact>
    Public Sub ADisposedAssetLeavesNoRow()
        Using connect = Db.Fresh()
            Receipt(connect)
            Dim consumption = Db.Add(connect, "CDConsumption", "DocDate=2024-05-20")
            ' A consumption row with flag C, dated before the report date, follows the receipt of
            ' the same asset.
            Db.Add(connect, "CADocRow", "IDCADocument=" & consumption, "IDCRCapitalAssets=1", "DocName=CDConsumption", "DocDate=2024-05-20", "DepreciationBegin=C",
                   "BasicCost=12000", "BasicCostRef=6000", "DepreciatedCost=11400", "DepreciatedCostRef=5700", "BaseQuantity=1")
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30")
            Assert.True(CBool(ParamsValue(Run(connect, "CPReport", report, Nothing), "Result")))
            ' The report produces no row for this asset.
            Assert.Equal("", ReportRow(connect, report))
        End Using
    End Sub

    <Fact>
    Public Sub TheReportFiltersByCategoryAndEmployeeAndIgnoresTextFields()
        Using connect = Db.Fresh()
            Receipt(connect)
            ' Employee 7 is linked to employee category 70, so the category filter below can match
            ' the receiving worker.
            connect.Execute("INSERT INTO EREmployeeCatRel VALUES (7, 70)")
            connect.Execute("INSERT INTO EREmployee (ID, Code) VALUES (7, 'W7')")
            ' WorkerCodes is expected to be filled from EREmployee.Code. WorkerCtgr is a text
            ' field that the runs below never filter on.
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30", "WorkerIDs=7", "WorkerCtgr=Drivers")
            Assert.Equal("W7", CStr(Db.Value(connect, "SELECT WorkerCodes FROM CPReport WHERE ID = $1", report)))
            ' The edits add up, since each one keeps the fields set before it. The first run
            ' excludes the row through asset category 1, because the receipt went to category 5.
            ' Clearing that category brings the row back while worker category 70 still passes.
            ' Employee 8 excludes the row, and employee 7 with category 70 brings it back.
            For Each criteria In {({"WorkerCatIDs=70", "CRCAssetsCatIDs=1"}, ""), ({"CRCAssetsCatIDs="}, ExampleA), ({"EREmployeeIDs=8"}, ""), ({"EREmployeeIDs=7", "EREmployeeCatIDs=70"}, ExampleA)}
                ' Each edit is expected to return 0 before the report is run again.
                Assert.Equal(0, Edit(connect, "CPReport", report, Nothing, criteria.Item1))
                Assert.True(CBool(ParamsValue(Run(connect, "CPReport", report, Nothing), "Result")))
                Assert.Equal(criteria.Item2, ReportRow(connect, report))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedStepCancelsTheReport()
        Using connect = Db.Fresh()
            Receipt(connect)
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30")
            ' Refuses the second step notice.
            Dim refusing As New Refusing(2)
            Dim params = Run(connect, "CPReport", report, refusing)
            ' A cancelled run leaves Result as Nothing rather than False, and marks Cancelled.
            Assert.Null(ParamsValue(params, "Result"))
            Assert.True(CBool(ParamsValue(params, "Cancelled")))
            ' No type-3 notice follows a refused step.
            Assert.DoesNotContain("3", refusing.Trace)
        End Using
    End Sub

    <Fact>
    Public Sub TheCurrencySwitchRewritesTheMainColumns()
        Using connect = Db.Fresh()
            Receipt(connect)
            ' In Ref mode the main columns carry the ref values, so each pair reads ref/ref, for
            ' example 6000/6000.
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30", "CurrencyMode=Ref")
            Run(connect, "CPReport", report, Nothing)
            Assert.Equal("c5 w7 2029-01-31 6000/6000 5500/5500 500/500 1200/1200 100/100 q1 2024-01-15", ReportRow(connect, report))
            Assert.Equal(0, Edit(connect, "CPReport", report, Nothing, "CurrencyMode=Base"))
            ' Only the switch command runs here, not MakeReport. It must restore the base values
            ' into the main columns on the rows already written.
            Run(connect, "CPReport", report, Nothing, "SwitchBaseRefFields")
            Assert.Equal(ExampleA, ReportRow(connect, report))
        End Using
    End Sub

    <Fact>
    Public Sub SavingAReportClearsZeroReferences()
        Using connect = Db.Fresh()
            ' A zero user reference is expected to be stored as NULL.
            Dim report = Db.Add(connect, "CPReport", "IDSAFUser=0")
            Assert.Null(Db.Value(connect, "SELECT IDSAFUser FROM CPReport WHERE ID = $1", report))
            Dim movement = Db.Add(connect, "CPMovement", "IDSAFUser=0")
            Assert.Null(Db.Value(connect, "SELECT IDSAFUser FROM CPMovement WHERE ID = $1", movement))
        End Using
    End Sub

    ''' <summary>The movement data of the worked example, report 7 with every document type ticked.</summary>
    Private Shared Sub Movements(ByVal connect As SAFConnection)
        ' Document 100 carries partner 10 and employee 30. Document 101 carries partner 11 and
        ' employee 31.
        connect.Execute("INSERT INTO GDocument (ID, IDPartner, IDGRCompany, IDEREmployee) VALUES (100, 10, 20, 30), (101, 11, 21, 31)")
        ' Asset 1 is in category 1 and asset 2 in category 2.
        connect.Execute("INSERT INTO CRCapitalAssets (ID, Code, IDCRCapitalAssetsCat) VALUES (1, 'A1', 1), (2, 'A2', 2)")
        ' Five rows, one per document type. Row 4 is dated before 2024 and row 5 after March,
        ' which the date filter cases rely on.
        connect.Execute("INSERT INTO CADocRow (ID, DocName, DocDate, IDCRCapitalAssets, IDCADocument, IDReceiverDepartment, IDSenderDepartment, " &
            "IDReceiverStore, IDSenderStore, IDReceiverWorker, IDSenderWorker, IDReceiverGARegister3, IDSenderGARegister3) VALUES " &
            "(1, 'CDReceipts', '2024-01-10', 1, 100, 5, 6, 50, 60, 30, 31, 300, 301), (2, 'CDMovement', '2024-02-10', 1, 101, 7, 5, 70, 50, 31, 30, 301, 300), " &
            "(3, 'CDConsumption', '2024-03-10', 2, 100, 6, 5, 60, 50, 31, 30, 301, 300), (4, 'CDAmortizing', '2023-12-31', 2, 101, 5, 8, 50, 80, 30, 32, 300, 302), " &
            "(5, 'CDRebuilding', '2024-06-01', 1, 100, 8, 5, 80, 50, 32, 30, 302, 300)")
        ' Stale rows: one already in list 7, one with no list, and one in list 8. A run must drop
        ' 999 from list 7 and leave exactly one of the other two.
        connect.Execute("INSERT INTO CPMovementRow (IDCPMovement, IDCADocRow) VALUES (7, 999), (NULL, 998), (8, 997)")
        ' Company category 2's name contains a doubled apostrophe, to check quoting. Partners 10
        ' and 20 are in Suppliers and partner 11 is in O'Brien.
        connect.Execute("INSERT INTO GRCompanyCat VALUES (1, 'Suppliers'), (2, 'O''Brien'); INSERT INTO GRCompanyCatRel VALUES (10, 1), (11, 2), (20, 1); " &
            "INSERT INTO GRDepartmentCat VALUES (1, 'Plant'); INSERT INTO GRDepartmentCatRel VALUES (5, 1); INSERT INTO EREmployeeCat VALUES (1, 'Drivers'); " &
            "INSERT INTO EREmployeeCatRel VALUES (30, 1); INSERT INTO GARegister3Cat VALUES (1, 'R3'); INSERT INTO GARegister3CatRel VALUES (300, 1)")
        connect.Execute("INSERT INTO CPMovement (ID, CDReceipts, CDMovement, CDConsumption, CDAmortizing, CDRebuilding) VALUES (7, true, true, true, true, true)")
    End Sub

    ''' <summary>
    ''' The IDs of list 7's rows in ascending order, comma-joined. The result is empty when the list
    ''' has none.
    ''' </summary>
    Private Shared Function Listed(ByVal connect As SAFConnection) As String
        Return String.Join(",", connect.Query("SELECT IDCADocRow FROM CPMovementRow WHERE IDCPMovement = 7 ORDER BY IDCADocRow").Rows.Cast(Of System.Data.DataRow)().Select(Function(r) r(0)))
    End Function

    ''' <summary>
    ''' PartnerCtgr 'suppliers' lists nothing, although partner 10 is in Suppliers, so the name
    ''' match is case-sensitive. With both an asset list and an asset category set, asset 2 decides
    ''' and gives rows 3 and 4. The department, worker and register filters leave out rows 4 and 5
    ''' even though the matching value is on them. DocEndDate includes row 3, which falls on that
    ''' day.
    ''' </summary>
    <Theory>
    <InlineData("", "1,2,3,4,5")>
    <InlineData("CDConsumption=False, CDAmortizing=False, CDRebuilding=False", "1,2")>
    <InlineData("DocBegDate='2024-01-01', DocEndDate='2024-03-10'", "1,2,3")>
    <InlineData("CRCAssetsIDs='2', CRCAssetsCatIDs='1'", "3,4")>
    <InlineData("CRCAssetsCatIDs='1'", "1,2,5")>
    <InlineData("PartnerIDs='10'", "1,3,5")>
    <InlineData("PartnerCatIDs='2'", "2,4")>
    <InlineData("PartnerCtgr='O''Brien'", "2,4")>
    <InlineData("PartnerCtgr='suppliers'", "")>
    <InlineData("GRDepartmentIDs='5'", "1,2,3")>
    <InlineData("GRDepartmentCtgr='Plant'", "1,2,3")>
    <InlineData("EREmployeeIDs='30'", "1,3,5")>
    <InlineData("WorkerIDs='30'", "1,2,3")>
    <InlineData("GARegister3Ctgr='R3'", "1,2,3")>
    Public Sub TheMovementListFollowsItsCriteria(ByVal criteria As String, ByVal expected As String)
        Using connect = Db.Fresh()
            Movements(connect)
            ' Criteria are pasted into the SQL as is, which is why the InlineData strings quote
            ' their own values.
            If criteria <> "" Then connect.Execute("UPDATE CPMovement SET " & criteria & " WHERE ID = 7")
            Dim trace As New Refusing(0)
            Dim params = Run(connect, "CPMovement", 7, trace)
            Assert.True(CBool(ParamsValue(params, "Result")))
            Assert.Equal(7, CInt(ParamsValue(params, "ReturnID")))
            Assert.Equal(expected, Listed(connect))
            ' Of the stale rows outside list 7, exactly one must remain.
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM CPMovementRow WHERE IDCPMovement <> 7 OR IDCPMovement IS NULL")))
            ' Four step notices between the announcement of 4 and the closing type-3 notice.
            Assert.Equal({"1:4", "2", "2", "2", "2", "3"}, trace.Trace)
        End Using
    End Sub

    <Fact>
    Public Sub AMovementListThatFailsOrIsCancelledSaysSo()
        Using connect = Db.Fresh()
            Movements(connect)
            Dim missing As New Refusing(0)
            ' No movement list 999 exists. The run answers False and shows the error message
            ' between the opening and closing notices.
            Assert.False(CBool(ParamsValue(Run(connect, "CPMovement", 999, missing), "Result")))
            Assert.Equal({"1:4", "Mes_ReportError", "3"}, missing.Trace)

            ' An empty entry in the asset ID list makes the run fail, and no ReturnID is written.
            connect.Execute("UPDATE CPMovement SET CRCAssetsIDs = '1,,2' WHERE ID = 7")
            Dim bad As New Refusing(0)
            Dim params = Run(connect, "CPMovement", 7, bad)
            Assert.Null(ParamsValue(params, "ReturnID"))
            Assert.Contains("Mes_ReportError", bad.Trace)

            connect.Execute("UPDATE CPMovement SET CRCAssetsIDs = NULL WHERE ID = 7")
            Dim cancel As New Refusing(2)
            params = Run(connect, "CPMovement", 7, cancel)
            Assert.True(CBool(ParamsValue(params, "Cancelled")))
            ' A cancelled run leaves list 7 without rows.
            Assert.Equal("", Listed(connect))
            Assert.DoesNotContain("3", cancel.Trace)
        End Using
    End Sub

    <Fact>
    Public Sub SavingAMovementListFillsItsCodes()
        Using connect = Db.Fresh()
            connect.Execute("INSERT INTO CRCapitalAssets (ID, Code) VALUES (1, 'A1'), (2, 'A2'); INSERT INTO EREmployee (ID, Code) VALUES (7, 'W7')")
            ' The codes are filled in the order of the listed IDs.
            Dim movement = Db.Add(connect, "CPMovement", "CDReceipts=True", "CRCAssetsIDs=1,2", "WorkerIDs=7")
            Assert.Equal("A1,A2 W7", CStr(Db.Value(connect, "SELECT CRCAssetsCodes || ' ' || WorkerCodes FROM CPMovement WHERE ID = $1", movement)))
            ' Editing the IDs recomputes the codes from the new list.
            Assert.Equal(0, Edit(connect, "CPMovement", movement, Nothing, "CRCAssetsIDs=2"))
            Assert.Equal("A2", CStr(Db.Value(connect, "SELECT CRCAssetsCodes FROM CPMovement WHERE ID = $1", movement)))
        End Using
    End Sub

    <Fact>
    Public Sub TheRowObjectsReachTheirDocumentsAndAssets()
        Using connect = Db.Fresh()
            Movements(connect)
            ' These document rows are what the rows' CADOCUMENT link is expected to reach.
            connect.Execute("INSERT INTO L_CADocument (IDREF) VALUES (100), (101)")
            Run(connect, "CPMovement", 7, Nothing)
            ' After the run, the list's CPMOVEMENTROW field holds the five listed rows.
            Dim rows = CType(connect.Parent.InitObject("CPMovement", "", "ID=7").Field("CPMOVEMENTROW"), ISAFObject)
            Assert.Equal(5, rows.Count)
            ' Row 3 belongs to document 100 and asset 2.
            Dim row = connect.Parent.InitObject("CPMovementRow", "", "IDCADocRow=3")
            Assert.Equal(100, CInt(CType(row.Field("CADOCUMENT"), ISAFObject).Field("ID")))
            Assert.Equal("A2", CStr(CType(row.Field("CRCAPITALASSETS"), ISAFObject).Field("Code")))

            ' Asset 1 from the movement data is the one received here.
            Receipt(connect)
            Dim report = Db.Add(connect, "CPReport", "DocDate=2024-06-30")
            Run(connect, "CPReport", report, Nothing)
            Dim reportRow = connect.Parent.InitObject("CPReportRow", "", "IDCPReport=" & report)
            Assert.Equal(report, CInt(CType(reportRow.Field("CPREPORT"), ISAFObject).Field("ID")))

            Dim summary = Db.Add(connect, "CPSummaryRow", "IDCRCapitalAssets=1", "BasicCostIn=100")
            Dim stored = connect.Parent.InitObject("CPSummaryRow", "", "ID=" & summary)
            Assert.Equal(100D, CDec(stored.Field("BasicCostIn")))
            Assert.Equal("A1", CStr(CType(stored.Field("CRCAPITALASSETS"), ISAFObject).Field("Code")))
            ' Delete is expected to report success for the summary row that was just stored.
            Assert.True(stored.Delete())
        End Using
    End Sub
End Class
