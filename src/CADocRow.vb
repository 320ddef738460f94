' Defines a COM-visible business object for capital-asset document rows that wraps an inner
' ISAFObject supplied by the connection and forwards most ISAFObject calls to it. Assigning
' SAFConnect for the first time creates that inner object and runs InitFields, which declares the
' row's columns, indexes and linked objects; every other member dereferences the inner object, so
' SAFConnect must be assigned before anything else. Execute sends two named commands to local code
' and passes any other name to the inner object. CalculateMovementAmounts fills a row's cost and
' net amounts from the asset's other rows and a monthly depreciation charge, while
' UpdateTableStruc moves stored data across structure changes keyed to a database option. Option
' Compare Text makes every string comparison and Select Case in the class case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' These attributes expose the class to COM under its ProgId with ISAFObject as the default
''' interface and no generated class interface, so COM clients reach it only through ISAFObject,
''' whose members are all implemented privately below and mostly delegate to the inner object.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
 <ComVisible(True)> _
 <ProgId("CADocRow_NET.CADocRow")> _
 <ComDefaultInterface(GetType(ISAFObject))> _
Public Class CADocRow
    Implements ISAFObject
    ''' <summary>
    ''' Connection assigned through the SAFConnect property; it supplies the inner object, stored
    ''' options, direct SQL execution and new parameter sets, and is used by every method that
    ''' reaches the database.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the field definitions, the query and the current record; it is
    ''' created once, on the first SAFConnect assignment, and nearly every interface member forwards
    ''' to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Value assigned through the Parent property; it is only stored and returned, because the
    ''' inner object's own Parent is set to this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only by IsValid and returned for the SAFErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Hook run by the Update wrapper just before the inner object saves; it is empty, so code
    ''' added here would run on every Update made through the interface, but not on the direct
    ''' mData.Update in CalculateMovementAmounts.
    ''' </summary>
    Private Sub OnUpdate()

    End Sub

    ''' <summary>
    ''' Hook run by the Delete wrapper before the inner object deletes the current record; it is
    ''' empty.
    ''' </summary>
    Private Sub OnDelete()

    End Sub
    ''' <summary>
    ''' Recomputes the current row's basic cost and net amount in the three currency variants
    ''' (plain, Base and Ref) from the same asset's rows in other documents up to the DocDate
    ''' parameter. Rows whose IDCRCapitalAssets is zero are left untouched. The function returns
    ''' Nothing in every case, so its only effects are the saved row or a raised error.
    ''' </summary>
    Public Function CalculateMovementAmounts(ByRef pParams As ISAFParams)
        ' Stays at the Date default when the DocDate parameter is missing or not a date, so every
        ' date comparison and month count below then uses that default value.
        Dim HermesDocDate As Date
        Dim dao As ISAFObject
        If IsDate(SAFServFunctions.ParamsValue(pParams, "DocDate")) Then HermesDocDate = SAFServFunctions.ParamsValue(pParams, "DocDate")

        ' Any failure from here jumps to the cleanup at Errors, which cancels the fields already
        ' assigned and raises the failure again to the caller.
        On Error GoTo Errors

        With mData
            ' Only rows tied to an asset are recalculated; for zero the With block ends without
            ' writing anything and the handler below finds no error to raise.
            If CInt(.Field("IDCRCapitalAssets")) <> 0 Then
                ' DepDocDate is the date from which months of depreciation are counted; it comes
                ' either from the last earlier amortizing document or from the asset's earliest
                ' row in another document.
                Dim DepDocDate As Date 'επευσυσης εγγραφης που εχει καταχωρηθει
                ' Counts CDAmortizing documents dated strictly before DocDate and takes the latest
                ' of their dates; an aggregate without GROUP BY always returns one row, so C can
                ' be read without an EOF check.
                dao = .SAFConnect.Parent.InitObject("SELECT Count(*) as C, Max(DocDate) AS DDate FROM GDocument WHERE Docname=N'CDAmortizing' AND DocDate<" & SAFServFunctions.SQLDate(HermesDocDate), "", "", "", SAFRecordSetType.Activate)

                ' With no earlier amortizing document, the start date has to be derived from the
                ' asset's own rows instead.
                If CInt(dao.Field("C")) = 0 Then
                    dao = Nothing
                    ' Takes the earliest DocDate among the asset's rows in other documents whose
                    ' year is not after the DocDate's year, moving a row one month later when its
                    ' DepreciationBegin is 'N'. Excluding the current document keeps the row being
                    ' recalculated from setting its own start date.
                    dao = .SAFConnect.Parent.InitObject("SELECT Count(*) as C, Min(DateAdd('m',case when DepreciationBegin=N'N' then 1 else 0 end,DocDate)) AS DDate FROM CADocRow WHERE IDCADocument<>" & CStr(.Field("IDCADocument")) & " AND Year(DocDate)<=" & Year(HermesDocDate) & " AND IDCRCapitalAssets=" & CStr(.Field("IDCRCapitalAssets")), "", "", "", SAFRecordSetType.Create)
                    If CInt(dao.Field("C")) = 0 Then
                        ' No such row exists for the asset: the jump reaches the handler with no
                        ' error set, so the row is left unchanged and the caller sees no failure.
                        GoTo Errors
                    End If
                    DepDocDate = dao.Field("DDate")
                Else
                    ' Counting restarts the day after the last amortizing document; a last
                    ' amortizing date at the end of a month gives the first day of the next month,
                    ' and DateDiff below then counts month boundaries from there.
                    DepDocDate = CDate(dao.Field("DDate")).AddDays(1)
                End If

                dao = Nothing
                ' Sums the asset's rows in other documents dated up to and including DocDate,
                ' skipping CDMovement rows. CDConsumption rows subtract from the basic cost, and
                ' both CDAmortizing and CDConsumption rows subtract from the amount, so A is the
                ' net remaining value before the current charge. The Base and Ref columns are
                ' summed the same way.
                dao = .SAFConnect.Parent.InitObject("SELECT Sum(case when A.DocName=N'CDConsumption' then -A.BasicCost else A.BasicCost end) as BCost, Sum(case when A.DocName=N'CDConsumption' then -A.BasicCostBase else A.BasicCostBase end) as BCostBase, Sum(case when A.DocName=N'CDConsumption' then -A.BasicCostRef else A.BasicCostRef end) as BCostRef, Sum(case when A.DocName In ('CDAmortizing','CDConsumption') then -A.Amount else A.Amount end) as A, Sum(case when A.DocName In ('CDAmortizing','CDConsumption') then -A.AmountBase else A.AmountBase end) as ABase, Sum(case when A.DocName In ('CDAmortizing','CDConsumption') then -A.AmountRef else A.AmountRef end) as ARef FROM CADocRow A WHERE A.DocName <> 'CDMovement' AND A.IDCADocument<>" & CStr(.Field("IDCADocument")) & " AND A.IDCRCapitalAssets=" & CStr(.Field("IDCRCapitalAssets")) & " AND A.DocDate <= " & SAFServFunctions.SQLDate(HermesDocDate), "", "", "", SAFRecordSetType.Create)

                ' All six totals start at zero, so if the query returned no row the fields below
                ' are written as zeros.
                Dim BCost As Decimal
                Dim BCostBase As Decimal
                Dim BCostRef As Decimal
                Dim Amount As Decimal
                Dim AmountBase As Decimal
                Dim AmountRef As Decimal
                ' An aggregate query returns one row, so EOF is normally false here and the totals
                ' are read from that row.
                If Not dao.EOF Then
                    BCost = dao.Field("BCost")
                    BCostBase = dao.Field("BCostBase")
                    BCostRef = dao.Field("BCostRef")
                    ' Net amount is the summed amount minus a monthly charge times a month count.
                    ' The charge is BCost/12*DepreciationRate/100; the count is DateDiff in
                    ' months, plus one when DepreciationBegin is 'N'. Example: BCost 12000, rate
                    ' 20, A 10000, five months apart: charge 200; with 'N' it is 200*6 = 1200
                    ' giving 8800, with any other flag 200*5 = 1000 giving 9000. The result is
                    ' rounded to two decimals.
                    Amount = SAFServFunctions.Round(CDec(dao.Field("A")) - ((BCost / 12) * CDec(.Field("DepreciationRate")) / 100) * (If(CStr(.Field("DepreciationBegin")) <> "N", 0, 1) + CDec(DateDiff(DateInterval.Month, DepDocDate, HermesDocDate))), 2)
                    ' The Base and Ref lines repeat the formula with their own cost and amount
                    ' totals but the same rate, flag and month count as the plain amount.
                    AmountBase = SAFServFunctions.Round(CDec(dao.Field("ABase")) - ((BCostBase / 12) * CDec(.Field("DepreciationRate")) / 100) * (If(CStr(.Field("DepreciationBegin")) <> "N", 0, 1) + DateDiff(DateInterval.Month, DepDocDate, HermesDocDate)), 2)
                    AmountRef = SAFServFunctions.Round(CDec(dao.Field("ARef")) - ((BCostRef / 12) * CDec(.Field("DepreciationRate")) / 100) * (If(CStr(.Field("DepreciationBegin")) <> "N", 0, 1) + DateDiff(DateInterval.Month, DepDocDate, HermesDocDate)), 2)
                End If

                ' Releases the result object on the success path; the handler sets it to Nothing
                ' again, which has no further effect.
                dao = Nothing
                ' Depreciation keeps growing with the month count and can exceed the remaining
                ' value; each amount is floored at zero so a fully depreciated asset reads 0.
                ' Example: A 1000 with 1200 charged gives -200, stored as 0.
                If Amount < 0 Then Amount = 0
                If AmountBase < 0 Then AmountBase = 0
                If AmountRef < 0 Then AmountRef = 0

                ' The summed costs are written unchanged while the amounts carry the depreciation;
                ' a failure in any assignment or in Update goes to the handler, which cancels all
                ' of them together.
                .Field("BasicCost") = BCost
                .Field("BasicCostBase") = BCostBase
                .Field("BasicCostRef") = BCostRef
                .Field("Amount") = Amount
                .Field("AmountBase") = AmountBase
                .Field("AmountRef") = AmountRef
                ' Calls the inner object's Update directly, so this class's OnUpdate hook does not
                ' run for this save.
                .Update()
            End If
        End With
' Reached both on success and on failure. Errors raised during the cleanup are ignored.
Errors:
        ' Err is copied before On Error Resume Next, because any On Error statement resets the Err
        ' object; without the copy the re-raise below would lose the number and text.
        Dim ErrNumber As Integer = Err.Number
        Dim ErrDescription As String = Err.Description
        On Error Resume Next


        dao = Nothing
        ' A nonzero number means the block above failed part way; zero covers both normal
        ' completion and the GoTo taken when no start date exists.
        If ErrNumber <> 0 Then
            ' Discards the field values assigned so far, so the inner object is not left holding a
            ' half-written row.
            mData.CancelUpdate()
            ' Turns Resume Next off so the Raise below propagates to the caller instead of being
            ' ignored.
            On Error GoTo 0
            ' Re-raises with the original number and description; the source argument is left to
            ' its default.
            Err.Raise(ErrNumber, , ErrDescription)
        End If
    End Function
    ''' <summary>
    ''' Runs data migrations tied to database structure changes, driven by the Action parameter and
    ''' the stored LastStrucChange option. Each block runs only while the option is nonzero and
    ''' below that block's threshold, so a database already at or past a threshold skips it. Returns
    ''' Nothing after handing the same call on to the inner object.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        UpdateTableStruc = Nothing
        ' Reads the option with 0 as the default, so a missing option behaves like 0 and skips
        ' every block below.
        Dim LastStrucChange As Integer = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0)
        ' The first block saves old columns during Update_Table and restores them during
        ' Update_View; only Update_Table fills the temporary table, so the two actions must run in
        ' that order for the restore to do anything.
        If LastStrucChange <> 0 And LastStrucChange < 38611 Then
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_Table" Then
                ' The snapshot is taken only when RunQuery returns True for a query over these
                ' five column names.
                If SAFServFunctions.RunQuery(mSAFConnect, "SELECT BasicCostBase, SalesAmount, SalesAmountBase, SalesAmountRef, IDGRArticle FROM CADocRow") Then
                    ' An existing temporary table is emptied rather than recreated, so a repeated
                    ' Update_Table leaves one copy of each row instead of duplicates.
                    If SAFServFunctions.ExistsTable(mSAFConnect, "tmpCADocRowUpdate") Then
                        mSAFConnect.ExecuteSQL("DELETE FROM tmpCADocRowUpdate")
                    Else
                        ' The new table's columns mirror the five saved columns plus the row ID
                        ' used to join back.
                        mSAFConnect.ExecuteSQL("CREATE TABLE tmpCADocRowUpdate (ID int, BasicCostBase money, SalesAmount money, SalesAmountBase money, SalesAmountRef money, IDGRArticle int)")
                    End If
                    ' Snapshots every row's ID with the five columns; ID is the join key used by
                    ' each statement in Update_View.
                    mSAFConnect.ExecuteSQL("INSERT INTO tmpCADocRowUpdate (ID, BasicCostBase, SalesAmount, SalesAmountBase, SalesAmountRef, IDGRArticle) SELECT ID, BasicCostBase, SalesAmount, SalesAmountBase, SalesAmountRef, IDGRArticle FROM CADocRow")
                End If
            ElseIf CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then
                ' Without the temporary table the restore is skipped entirely and the rows keep
                ' their current values.
                If SAFServFunctions.ExistsTable(mSAFConnect, "tmpCADocRowUpdate") Then
                    mSAFConnect.ExecuteSQL("UPDATE R  SET BasicCost=T.BasicCostBase, IBasicCost=0, IBasicCostRef=0, IDepreciatedCost=0, IDepreciatedCostRef=0, DepreciatedCost=R.AmountBase, DepreciatedCostRef=R.AmountRef, IDReceiverArticle=T.IDGRArticle, IDSenderArticle=T.IDGRArticle from CADocRow R, tmpCADocRowUpdate T WHERE R.ID=T.ID AND R.DocName IN('CDReceipts','CDRebuilding')")
                    ' In an UPDATE every right-hand R column reads the row's value from before the
                    ' statement, so DepreciatedCost receives the old AmountBase even though the
                    ' Amount columns are zeroed in the same SET list.
                    mSAFConnect.ExecuteSQL("UPDATE R  SET BasicCost=0, BasicCostRef=0, DepreciatedCost=R.AmountBase, DepreciatedCostRef=R.AmountRef, Amount=0, AmountBase=0, AmountRef=0, IDReceiverArticle=T.IDGRArticle, IDSenderArticle=T.IDGRArticle from CADocRow R, tmpCADocRowUpdate T WHERE R.ID=T.ID AND R.DocName=N'CDAmortizing'")
                    ' CDMovement rows keep a basic cost from the saved column and have their
                    ' amounts cleared after copying them to DepreciatedCost.
                    mSAFConnect.ExecuteSQL("UPDATE R  SET BasicCost=T.BasicCostBase, DepreciatedCost=R.AmountBase, DepreciatedCostRef=R.AmountRef, Amount=0, AmountBase=0, AmountRef=0, IDReceiverArticle=T.IDGRArticle, IDSenderArticle=T.IDGRArticle from CADocRow R, tmpCADocRowUpdate T WHERE R.ID=T.ID AND R.DocName=N'CDMovement'")
                    ' CDConsumption rows take Amount, AmountBase and AmountRef from the saved
                    ' SalesAmount columns, after the old values are copied to DepreciatedCost.
                    mSAFConnect.ExecuteSQL("UPDATE R  SET BasicCost=T.BasicCostBase, DepreciatedCost=R.AmountBase, DepreciatedCostRef=R.AmountRef, Amount=T.SalesAmount, AmountBase=T.SalesAmountBase, AmountRef=T.SalesAmountRef, IDReceiverArticle=T.IDGRArticle, IDSenderArticle=T.IDGRArticle from CADocRow R, tmpCADocRowUpdate T WHERE R.ID=T.ID AND R.DocName=N'CDConsumption'")
                    ' The drop runs only after all four updates have used the table; the OBJECT_ID
                    ' guard keeps the statement from failing if the table no longer exists.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpCADocRowUpdate', N'U') IS NOT NULL DROP TABLE tmpCADocRowUpdate")
                End If
            End If
        End If
        ' Second migration: recomputes the opening balance columns for every row during
        ' Update_View; it runs after the first block in the same call, so rows restored above are
        ' already in their new shape.
        If LastStrucChange <> 0 And LastStrucChange < 38642 Then
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then
                Dim CADocRowO As ISAFObject
                ' Opens every CADocRow row in Update mode through a separate object so each row
                ' can be written back while the set is walked.
                CADocRowO = mSAFConnect.Parent.InitObject("CADocRow", "", "", "", SAFRecordSetType.Update)
                With CADocRowO
                    ' Rows for which CountCABalance returns False are skipped and keep their
                    ' current values; NextRec runs either way, so the loop always advances to EOF.
                    Do While Not .EOF
                        ' Declared inside the loop without initial values, these keep their
                        ' contents from one pass to the next, so they are only used when
                        ' CountCABalance reports success.
                        Dim I_IBasicCost As Decimal
                        Dim I_IBasicCostRef As Decimal
                        Dim I_IDepreciatedCost As Decimal
                        Dim I_IDepreciatedCostRef As Decimal
                        ' Passed the row's asset, the row's ID and a fixed date literal, and fills
                        ' the four balance variables.
                        If SAFServFunctions.CountCABalance(mSAFConnect, .Field("IDCRCapitalAssets"), .Field("ID"), #12/30/1899#, I_IBasicCost, I_IBasicCostRef, I_IDepreciatedCost, I_IDepreciatedCostRef) Then
                            .Field("IBasicCost") = I_IBasicCost
                            .Field("IBasicCostRef") = I_IBasicCostRef
                            .Field("IDepreciatedCost") = I_IDepreciatedCost
                            .Field("IDepreciatedCostRef") = I_IDepreciatedCostRef
                            .Update()
                        End If
                        .NextRec()
                    Loop
                End With
                ' Each row was updated separately, so an error part way through leaves the earlier
                ' rows already updated.
                CADocRowO = Nothing
            End If
        End If
        ' Third migration, Update_View only: fills ChargeTo on receipt rows and on their assets.
        If LastStrucChange <> 0 And LastStrucChange < 39238 Then
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then
                ' A CDReceipts row whose ChargeTo converts to an integer below 2 gets the DocDate
                ' of its parent document.
                mSAFConnect.ExecuteSQL("UPDATE R SET ChargeTo=D.DocDate from CADocRow R, GDocument D WHERE D.ID=R.IDCADocument AND D.DocName=N'CDReceipts' AND cast(R.ChargeTo as int)<2", SQLExecuteEnum.ExecuteNone)
                ' Has to follow the statement above: it copies the row ChargeTo just filled onto
                ' the linked asset wherever the asset's own ChargeTo is below the same cut-off.
                mSAFConnect.ExecuteSQL("UPDATE A SET ChargeTo=R.ChargeTo from CADocRow R, CRCapitalAssets A WHERE A.ID=R.IDCRCapitalAssets AND R.DocName=N'CDReceipts' AND cast(A.ChargeTo as int)<2")
            End If
        End If
        ' Always reached, whatever the option or Action, so the inner object runs its own
        ' UpdateTableStruc with the same parameters after this class's migrations.
        mData.Execute("UpdateTableStruc", pParams)
    End Function

    ''' <summary>
    ''' Entry point for named commands. A missing params is replaced by a new set, with ID stored
    ''' when pID is nonzero, so the handlers can read parameters without a null check; because
    ''' params is ByRef, the caller receives the created set.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A pID of 0 leaves the new set without an ID.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes these case labels case-insensitive, so a name written in any
        ' letter case reaches the same handler.
        Select Case name
            Case "CalculateMovementAmounts"
                ISAFObject_Execute = CalculateMovementAmounts(params)
            Case "UpdateTableStruc"
                ISAFObject_Execute = UpdateTableStruc(params)
            Case Else
                ' Any other command, including unknown names, goes to the inner object with the
                ' same parameter set.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Builds the inner object's schema from scratch: each field is created with newField,
    ''' configured and added in order. Plain columns come first, then IT_OBJECT link fields that
    ''' resolve a foreign key to a related object, and finally the default query. Runs once, when
    ''' SAFConnect first creates the inner object.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim field As ISAFField
        fields = mData.Fields
        ' Clearing first means a repeated call rebuilds the list instead of appending duplicates.
        fields.Clear()

        field = fields.newField()
        With field
            ' Primary key; SafObjectClusteredDef in the Attributes getter names it again as the
            ' primary column.
            .Name = "ID"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.IsPrimaryKey
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' System flags column, required on every row.
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Tax amount, the first of many columns kept in three currency variants: plain, Base
            ' and Ref.
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Required GUID column with a non-unique index, listed again as I_CADocRow_ROWGUID in
            ' SafObjectClusteredDef.
            .Name = "ROWGUID"
            .FType = SAFDataType.IT_BIN_GUID
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "QUANTITY"
            .FType = SAFDataType.IT_NUMERIC
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Opening balance columns; the first Update_View migration zeroes them for receipt
            ' rows and the second fills them from CountCABalance.
            .Name = "IDEPRECIATEDCOSTREF"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDEPRECIATEDCOST"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IBASICCOSTREF"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IBASICCOST"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Free-text memo column.
            .Name = "EXPLANATION"
            .FType = SAFDataType.IT_STR_MEMO
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Document kind, such as CDReceipts, CDAmortizing, CDMovement or CDConsumption; the
            ' SQL in this class branches on these values, and the size limits a name to 20
            ' characters.
            .Name = "DOCNAME"
            .FType = SAFDataType.IT_STR
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Row date; it is indexed, and the depreciation queries filter the asset's rows by it.
            .Name = "DOCDATE"
            .FType = SAFDataType.IT_DATE
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Annual percentage: CalculateMovementAmounts divides it by 100 and spreads the cost
            ' over 12 months, so 20 means 20 percent of the cost a year.
            .Name = "DEPRECIATIONRATE"
            .FType = SAFDataType.IT_NUMERIC
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' One-character flag defaulting to 'C'. Only 'N' changes the calculation: it adds one
            ' month to the depreciation count and moves the row's date a month later in the
            ' start-date query.
            .Name = "DEPRECIATIONBEGIN"
            .FType = SAFDataType.IT_STR
            .Size = 1
            .DefaultValue = "C"
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DEPRECIATEDCOSTREF"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Depreciated cost columns; the Update_View migration fills them from the old
            ' AmountBase and AmountRef.
            .Name = "DEPRECIATEDCOST"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Date column; the third migration fills it from the document date and copies it on to
            ' the asset.
            .Name = "CHARGETO"
            .FType = SAFDataType.IT_DATE
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "BASICCOSTREF"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        ' CalculateMovementAmounts sums and writes BasicCostBase beside BasicCost and BasicCostRef.
        field = fields.newField()
        With field
            .Name = "BASICCOSTBASE"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Basic cost; CalculateMovementAmounts overwrites it with the summed cost of the
            ' asset's other rows.
            .Name = "BASICCOST"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "BASEQUANTITY"
            .FType = SAFDataType.IT_NUMERIC
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Net amount columns; CalculateMovementAmounts writes them after depreciation, floored
            ' at zero.
            .Name = "AMOUNT"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "AMOUNTBASE"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "AMOUNTREF"
            .FType = SAFDataType.IT_CY
            .Attributes(ISAFFieldAttributeEnum.HideNullValue) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Ten receiver register keys (GB and GA, numbered 1 to 5) and ten matching sender keys
            ' follow; each is a required foreign key with a matching IT_OBJECT link field further
            ' down.
            .Name = "IDRECEIVERGBREGISTER5"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGBREGISTER4"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGBREGISTER3"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGBREGISTER2"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGBREGISTER1"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGAREGISTER5"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGAREGISTER4"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGAREGISTER3"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGAREGISTER2"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERGAREGISTER1"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGBREGISTER5"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGBREGISTER4"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGBREGISTER3"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGBREGISTER2"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGBREGISTER1"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGAREGISTER5"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGAREGISTER4"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGAREGISTER3"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGAREGISTER2"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERGAREGISTER1"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Parent document key; indexed, and excluded in CalculateMovementAmounts so the
            ' current document's rows do not count toward the asset totals.
            .Name = "IDCADOCUMENT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Sender and receiver article keys; the first migration sets both from the old
            ' IDGRArticle column.
            .Name = "IDSENDERARTICLE"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERARTICLE"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDGRUNIT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDGRTAX"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERDEPARTMENT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERDEPARTMENT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERPROJECT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERPROJECT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERACCOUNT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        ' Like the unit, tax, store and register keys, the worker keys get no index entry.
        field = fields.newField()
        With field
            .Name = "IDSENDERWORKER"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERWORKER"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERCACAT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERCACAT"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Asset key; a nonzero value makes CalculateMovementAmounts recalculate the row, and
            ' SafObjectClusteredDef names it as the clustered column, so an asset's rows are
            ' stored together.
            .Name = "IDCRCAPITALASSETS"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
            .IndexType = IndexTypeEnum.NoneUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDSENDERSTORE"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDRECEIVERSTORE"
            .FType = SAFDataType.IT_I4
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
        End With
        fields.Add(field)

        ' Link field: the value of the row field named by LinkProperty replaces the <?>
        ' placeholder in LinkQuery to find the GBREGISTER5 object. Every link field below follows
        ' the same pattern with its own key.
        field = fields.newField()
        With field
            .Name = "RECEIVERGBREGISTER5"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGBREGISTER5"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGBREGISTER4"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGBREGISTER4"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGBREGISTER3"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGBREGISTER3"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGBREGISTER2"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGBREGISTER2"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGBREGISTER1"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGBREGISTER1"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGAREGISTER5"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGAREGISTER5"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGAREGISTER4"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGAREGISTER4"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGAREGISTER3"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGAREGISTER3"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGAREGISTER2"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGAREGISTER2"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERGAREGISTER1"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERGAREGISTER1"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGBREGISTER5"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGBREGISTER5"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGBREGISTER4"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGBREGISTER4"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGBREGISTER3"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGBREGISTER3"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGBREGISTER2"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGBREGISTER2"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGBREGISTER1"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGBREGISTER1"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGAREGISTER5"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGAREGISTER5"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGAREGISTER4"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGAREGISTER4"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGAREGISTER3"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGAREGISTER3"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGAREGISTER2"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGAREGISTER2"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERGAREGISTER1"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERGAREGISTER1"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Unlike the other links, this one matches the document on IDREF rather than ID.
            .Name = "CADOCUMENT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "CADOCUMENT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDCADOCUMENT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Sender and receiver articles both link to GRARTICLE; several targets below are
            ' shared the same way, such as GRDEPARTMENT, GRPROJECT, BRACCOUNT, EREMPLOYEE and
            ' DRSTORE.
            .Name = "SENDERARTICLE"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERARTICLE"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERARTICLE"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERARTICLE"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "GRUNIT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRUNIT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRUNIT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "GRTAX"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERDEPARTMENT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERDEPARTMENT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERDEPARTMENT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERDEPARTMENT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERPROJECT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERPROJECT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERPROJECT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERPROJECT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "BRACCOUNT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERACCOUNT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERACCOUNT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "GRCOMPANY"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERWORKER"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERWORKER"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERWORKER"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERWORKER"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERCACAT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "CRCAPITALASSETSCAT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERCACAT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERCACAT"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "CRCAPITALASSETSCAT"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERCACAT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Link to the asset through IDCRCAPITALASSETS; a dotted name beginning with this
            ' field's name in the Field setter writes into the linked asset.
            .Name = "CRCAPITALASSETS"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "CRCAPITALASSETS"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCRCAPITALASSETS"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SENDERSTORE"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERSTORE"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECEIVERSTORE"
            .FType = SAFDataType.IT_OBJECT
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.Optional Or LinkAttributeEnum.Outer
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERSTORE"
            End With
        End With
        fields.Add(field)


        ' Default query for the inner object; the Query property reads and replaces it.
        mData.Query = "SELECT * FROM CADOCROW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Type name reported to the framework; it is the same string Execute and the SQL use
            ' as the table name.
            ISAFObject_SAFType = "CADocRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Init, AddNew, CancelUpdate and the navigation wrappers return the inner object's result
        ' unchanged.
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' OnUpdate runs before the save, so code placed there can still change fields that the
        ' save will store.
        OnUpdate()
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' OnDelete runs while the record still exists, before the inner object removes it.
        OnDelete()
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Passes the offset and the optional start position through unchanged.
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' Forwards all three query flags with their defaults as given here.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_Forward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default of -1 rows is passed through as it is, along with the other arguments.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner object; writes choose between object assignment and value
    ''' assignment, and support one level of dotted path into a linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string reference values are assigned as object references; strings, though
            ' reference types, take the value path with every other value.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name such as 'CRCAPITALASSETS.CHARGETO' splits at the first dot: the
                ' part before names a field of this row holding an object, and the rest is set on
                ' that object. For 'A.B.C' the name 'B.C' is passed on to A.
                If InStr(1, pIndex, ".") > 0 Then
                    ' SAFObjectSplitFields is switched on for the inner object and never switched off here.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectSplitFields, True)
                    Dim dotP As Integer = InStr(1, pIndex, ".")
                    ' The field before the dot has to hold an ISAFObject; a plain column value
                    ' there fails the assignment to I_O.
                    Dim I_O As ISAFObject = mData.Field(Left(pIndex, dotP - 1))
                    I_O.Field(Mid(pIndex, dotP + 1)) = value
                Else
                    ' Plain names use let_Field, the value-assignment form of the inner object's
                    ' Field.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Order, Filter and Query live on the inner object, so setting them here is the same as
    ''' setting them there; Query starts as the value InitFields assigned.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ' BOF and EOF report the inner object's cursor position, which every navigation
            ' wrapper moves.
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns the inner object's validity; on failure it first captures the inner error text so a
    ''' later SAFErrorDescription read can return it. The EOF branch returns True, the same value
    ''' IsValid already holds on that path.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' When the inner object is invalid, its error text is kept for the SAFErrorDescription
            ' attribute before returning False.
            Dim IsValid As Boolean = mData.IsValid
            If Not IsValid Then
                ' The stored text is only overwritten on failure, so after a later success the
                ' attribute still shows the last failure's description.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                ISAFObject_IsValid = False
                Return False
            Else
                If mData.EOF Then
                    ISAFObject_IsValid = True
                    Return ISAFObject_IsValid
                End If
                ISAFObject_IsValid = IsValid
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few attributes are answered locally; every other index is read from the inner
            ' object.
            Select Case index
                ' Builds a new parameter set on each read describing the physical layout:
                ' Clustered and Primary columns, then one I_CADocRow_ entry naming its column as
                ' Field_1. The sixteen entries match the sixteen fields given a NoneUnique index
                ' in InitFields.
                Case ISAFObjectAttributeEnum.SafObjectClusteredDef
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "IDCRCapitalAssets"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_ROWGUID", "Field_1") = "ROWGUID"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_DOCNAME", "Field_1") = "DOCNAME"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_DOCDATE", "Field_1") = "DOCDATE"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDCADOCUMENT", "Field_1") = "IDCADOCUMENT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDSENDERARTICLE", "Field_1") = "IDSENDERARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDRECEIVERARTICLE", "Field_1") = "IDRECEIVERARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDSENDERDEPARTMENT", "Field_1") = "IDSENDERDEPARTMENT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDRECEIVERDEPARTMENT", "Field_1") = "IDRECEIVERDEPARTMENT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDSENDERPROJECT", "Field_1") = "IDSENDERPROJECT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDRECEIVERPROJECT", "Field_1") = "IDRECEIVERPROJECT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDSENDERACCOUNT", "Field_1") = "IDSENDERACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDSENDERCACAT", "Field_1") = "IDSENDERCACAT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDRECEIVERCACAT", "Field_1") = "IDRECEIVERCACAT"
                    SAFServFunctions.ParamsValue(params, "I_CADocRow_IDCRCAPITALASSETS", "Field_1") = "IDCRCAPITALASSETS"
                    Return params

                Case ISAFObjectAttributeEnum.SAFDependencies
                    ' Two rows by three columns: for CPMovementRow and CPReportRow, the dependent
                    ' object's name, the field there that holds this row's ID, and a False flag.
                    Dim DependsOn(1, 2) As Object
                    DependsOn(0, 0) = "CPMovementRow"
                    DependsOn(0, 1) = "IDCADOCROW"
                    DependsOn(0, 2) = False
                    DependsOn(1, 0) = "CPReportRow"
                    DependsOn(1, 1) = "IDCADOCROW"
                    DependsOn(1, 2) = False
                    Return DependsOn

                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Both are forced to False whatever the inner object's setting.
                Case ISAFObjectAttributeEnum.MultiEditable
                    Return False
                Case ISAFObjectAttributeEnum.SelectDistinct
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Same reference-versus-value split as the Field setter; every write reaches the inner
            ' object, including writes to attributes the getter answers locally, so those writes
            ' do not change what the getter returns.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If

        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on the inner object and read back from it.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The first assignment creates the inner object, points its Parent at this wrapper and
            ' runs InitFields; later assignments replace only mSAFConnect, so the inner object
            ' keeps the connection it was given first. Every other member uses mData, so this
            ' setter has to run before them.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored and returned only; it is not passed on to the inner object.
            mParent = value
        End Set
    End Property

End Class
