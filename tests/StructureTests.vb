' The structure update: the conversions CADocRow and CADocument run on a database of an older
' version, through the setup as the host runs it.
Public Class StructureTests
    ''' <summary>
    ''' Columns of the older CADocRow layout that the current one lacks. They are added for the test
    ''' and dropped afterwards.
    ''' </summary>
    Private Const OldColumns As String = "SalesAmount numeric(19,4), SalesAmountBase numeric(19,4), SalesAmountRef numeric(19,4), IDGRArticle integer"

    ''' <summary>Asset 7 with four rows in the older layout, one per document kind.</summary>
    Private Shared Sub OldRows(ByVal connect As SAFConnection)
        ' Replace turns the comma list into one ADD COLUMN clause per column.
        connect.Execute("ALTER TABLE CADocRow ADD COLUMN " & OldColumns.Replace(", ", ", ADD COLUMN "))
        ' The asset's ChargeTo starts at the same placeholder date as receipt row 11. The
        ' conversion is expected to replace it with the receipt date.
        connect.Execute("INSERT INTO CRCapitalAssets (ID, Code, ChargeTo) VALUES (7, 'A7', '1899-12-30')")
        connect.Execute("INSERT INTO GDocument (ID, DocName, DocDate) VALUES (1, 'CDReceipts', '2024-01-10'), (2, 'CDAmortizing', '2024-01-31'), " &
                        "(3, 'CDMovement', '2024-02-10'), (4, 'CDConsumption', '2024-03-10')")
        connect.Execute("INSERT INTO CADocRow (ID, IDCADocument, IDCRCapitalAssets, DocName, DocDate, ChargeTo, BasicCostBase, BasicCostRef, Amount, AmountBase, AmountRef, " &
                        "SalesAmount, SalesAmountBase, SalesAmountRef, IDGRArticle) VALUES " &
                        "(11, 1, 7, 'CDReceipts', '2024-01-10', '1899-12-30', 1000, 500, 900, 900, 450, NULL, NULL, NULL, 3), " &
                        "(12, 2, 7, 'CDAmortizing', '2024-01-31', NULL, 0, 0, 100, 100, 50, NULL, NULL, NULL, 3), " &
                        "(13, 3, 7, 'CDMovement', '2024-02-10', NULL, 1000, 500, 800, 800, 400, NULL, NULL, NULL, 3), " &
                        "(14, 4, 7, 'CDConsumption', '2024-03-10', NULL, 1000, 500, 800, 800, 400, 700, 700, 350, 4)")
    End Sub

    Private Shared Sub DropOldColumns(ByVal connect As SAFConnection)
        ' Keeps only the first word of each definition, the column name. IF EXISTS keeps the drop
        ' from failing when a column is already gone.
        connect.Execute("ALTER TABLE CADocRow DROP COLUMN IF EXISTS " & String.Join(", DROP COLUMN IF EXISTS ", OldColumns.Split(", ").Select(Function(c) c.Split(" "c)(0))))
    End Sub

    Private Shared Function Rows(ByVal connect As SAFConnection) As String()
        Return connect.Query("SELECT ID, BasicCost, DepreciatedCost, DepreciatedCostRef, Amount, AmountRef, IBasicCost, IBasicCostRef, IDepreciatedCost, IDepreciatedCostRef, " &
                             "IDReceiverArticle, ChargeTo FROM CADocRow ORDER BY ID").Rows.Cast(Of System.Data.DataRow)().
            Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: {1:0} {2:0}/{3:0} {4:0}/{5:0} i{6:0}/{7:0}/{8:0}/{9:0} a{10} {11:yyyy-MM-dd}", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub AnOlderDatabaseIsConvertedOnce()
        Using connect = Db.Fresh()
            Try
                OldRows(connect)
                ' A stored structure version is what makes the setup run the conversion. The
                ' following test shows that nothing changes without it.
                connect.SetOption(0, "Database", "LastStrucChange", 38000)
                DatabaseSetup.Run(connect)
                Dim converted = Rows(connect)
                ' The receipt row's Amount moves into DepreciatedCost. Each later row gets the
                ' prior basic cost, 1000/500, as IBasicCost and its own old Amount as
                ' IDepreciatedCost. The consumption row takes 700/350 from the sales columns and
                ' article 4.
                Assert.Equal({"11: 1000 900/450 900/450 i0/0/0/0 a3 2024-01-10",
                              "12: 0 100/50 0/0 i1000/500/900/450 a3 ",
                              "13: 1000 800/400 0/0 i1000/500/800/400 a3 ",
                              "14: 1000 800/400 700/350 i1000/500/800/400 a4 "}, converted)
                Assert.Equal(New Date(2024, 1, 10), CDate(Db.Value(connect, "SELECT ChargeTo FROM CRCapitalAssets WHERE ID = 7")))
                ' The conversion's working table must be gone afterwards.
                Assert.False(ExistsTable(connect, "tmpCADocRowUpdate"))
                Assert.Equal(DatabaseSetup.StructureVersion, CInt(connect.GetOption(0, "Database", "LastStrucChange")))

                ' A second setup run must leave the converted rows unchanged.
                DatabaseSetup.Run(connect)
                Assert.Equal(converted, Rows(connect))
            Finally
                ' Runs even when an assertion fails.
                DropOldColumns(connect)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithoutAStoredVersionNothingIsConverted()
        Using connect = Db.Fresh()
            Try
                OldRows(connect)
                Dim before = Rows(connect)
                ' With no LastStrucChange option set, the setup leaves every row as it was.
                DatabaseSetup.Run(connect)
                Assert.Equal(before, Rows(connect))
            Finally
                DropOldColumns(connect)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The Booking date is copied only for the 37000 version and only when CapitalAssets is still
    ''' 0. A set value of 44000 is kept, and version 37573 leaves 0 in place.
    ''' </summary>
    <Theory>
    <InlineData(37000, 0, "45000")>
    <InlineData(37000, 44000, "44000")>
    <InlineData(37573, 0, "0")>
    Public Sub TheBookingFixedDateIsCopiedForVeryOldDatabases(ByVal version As Integer, ByVal capitalAssets As Integer, ByVal expected As String)
        Using connect = Db.Fresh()
            connect.SetOption(0, "Database", "LastStrucChange", version)
            connect.SetOption(0, "DateFixed", "Booking", 45000)
            connect.SetOption(0, "DateFixed", "CapitalAssets", capitalAssets)
            DatabaseSetup.Run(connect)
            Assert.Equal(expected, CStr(connect.GetOption(0, "DateFixed", "CapitalAssets")))
        End Using
    End Sub
End Class
