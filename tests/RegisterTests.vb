' The asset register and its categories: saving, validation, uniqueness and merging.
Public Class RegisterTests

    <Fact>
    Public Sub SavingAnAssetFillsTheCodesStampAndFlags()
        Using connect = Db.Fresh()
            ' The value 261 is saved as 5, so the save clears the 256 bit of SYS_FLAGS. It also
            ' fills DXCODE and EXPORTCODE with different values and stamps TS with the current
            ' time.
            Dim id = Db.Add(connect, "CRCapitalAssets", "Code=A1", "SYS_FLAGS=261")
            Dim asset = connect.Parent.InitObject("CRCapitalAssets", "", "ID=" & id)
            Assert.Equal(5, CInt(asset.Field("SYS_FLAGS")))
            Assert.NotEqual("", CStr(asset.Field("DXCODE")))
            Assert.NotEqual(CStr(asset.Field("DXCODE")), CStr(asset.Field("EXPORTCODE")))
            Assert.True(Math.Abs((CDate(asset.Field("TS")) - Now).TotalMinutes) < 1)

            ' With this option set, changing the code rewrites DXCODE to the new code, "A1X".
            connect.SetOption(0, "GDocument", "UpdateRegisterXML", 1)
            asset.Field("Code") = "A1X"
            Assert.True(asset.Update())
            Assert.Equal("A1X", CStr(Db.Value(connect, "SELECT DXCODE FROM CRCapitalAssets WHERE ID = $1", id)))
        End Using
    End Sub

    <Theory>
    <InlineData("CRCapitalAssets")>
    <InlineData("CRCapitalAssetsCat")>
    Public Sub AnEmptyCodeIsRefused(ByVal type As String)
        Using connect = Db.Fresh()
            Dim obj = connect.Parent.NewObject(type)
            obj.AddNew()
            obj.Field("Code") = ""
            ' The empty code already makes the object invalid on assignment, before any Update,
            ' and the error text is left in SAFErrorDescription.
            Assert.False(obj.IsValid)
            Assert.Equal("CodeErr_MustHaveAValue", CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
        End Using
    End Sub

    <Theory>
    <InlineData("CRCapitalAssets")>
    <InlineData("CRCapitalAssetsCat")>
    Public Sub ADuplicateCodeIsRefusedWithTheMessage(ByVal type As String)
        Using connect = Db.Fresh()
            Db.Add(connect, type, "Code=A1")
            Dim obj = connect.Parent.NewObject(type)
            obj.AddNew()
            obj.Field("Code") = "A1"
            ' Validation passes because uniqueness is only checked when Update writes the record.
            ' The refused Update then names the column and leaves one row in the table.
            Assert.True(obj.IsValid)
            Assert.False(obj.Update())
            Assert.Equal("Err_NotUnique: CODE", CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM " & type)))
        End Using
    End Sub

    <Fact>
    Public Sub AnAssetIsDeleted()
        Using connect = Db.Fresh()
            Dim id = Db.Add(connect, "CRCapitalAssets", "Code=A1")
            Assert.True(connect.Parent.InitObject("CRCapitalAssets", "", "ID=" & id).Delete())
            Assert.Equal(0L, CLng(Db.Value(connect, "SELECT count(*) FROM CRCapitalAssets")))
        End Using
    End Sub

    <Fact>
    Public Sub MergingCategoriesMovesEveryReferenceAndLogs()
        Using connect = Db.Fresh()
            Dim target = Db.Add(connect, "CRCapitalAssetsCat", "Code=C1")
            Dim a = Db.Add(connect, "CRCapitalAssetsCat", "Code=C2")
            Dim b = Db.Add(connect, "CRCapitalAssetsCat", "Code=C3")
            Db.Add(connect, "CRCapitalAssets", "Code=X", "IDCRCapitalAssetsCat=" & a)
            Db.Add(connect, "CRCapitalAssets", "Code=Y", "IDCRCapitalAssetsCat=" & b)
            Db.Add(connect, "CADocRow", "IDSenderCACat=" & a, "IDReceiverCACat=" & b)
            connect.Execute("INSERT INTO SAF_AuditLevel VALUES ('REGISTER', 'CRCapitalAssetsCat', 4)")

            ' Categories a and b are merged into the target, with an ID of 0 passed among them,
            ' and the merge still answers 0. Audit level 4 for the register is inserted first so
            ' that the merge is logged.
            Assert.Equal(0, Example.Program.Exec(connect, "CRCapitalAssetsCat", "AggregateRecords",
                Db.Pairs({"ID=" & a, "ID=0", "ID=" & b, "TargetID=" & target}), Nothing))

            Assert.Equal(2L, CLng(Db.Value(connect, "SELECT count(*) FROM CRCapitalAssets WHERE IDCRCapitalAssetsCat = $1", target)))
            ' The one document row had a as sender and b as receiver; both columns now point at
            ' the target.
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM CADocRow WHERE IDSenderCACat = $1 AND IDReceiverCACat = $1", target)))
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM CRCapitalAssetsCat")))
            ' The log entry carries the target's ID as text and the target's code, C1.
            Assert.Equal("C1", CStr(Db.Value(connect, "SELECT Code FROM SAF_Log WHERE ObjectID = $1 AND Description = 'CRCapitalAssetsCat Aggregated/Updated'", CStr(target))))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedMergeAnswersNothingAndLogsNothing()
        Using connect = Db.Fresh()
            Dim a = Db.Add(connect, "CRCapitalAssetsCat", "Code=C2")
            connect.Execute("INSERT INTO SAF_AuditLevel VALUES ('REGISTER', 'CRCapitalAssetsCat', 4)")
            Dim params = connect.Parent.NewISAFParams()
            ParamsValue(params, "ID", "1") = a
            ParamsValue(params, "TargetID") = a + 1000
            ' A TargetID that does not exist makes AggregateRecords return Nothing. The source
            ' category stays and, despite the audit level, nothing is logged.
            Assert.Null(connect.Parent.NewObject("CRCapitalAssetsCat").Execute("AggregateRecords", params))
            Assert.Equal(1L, CLng(Db.Value(connect, "SELECT count(*) FROM CRCapitalAssetsCat")))
            Assert.Equal(0L, CLng(Db.Value(connect, "SELECT count(*) FROM SAF_Log")))
        End Using
    End Sub
End Class
