Public Class ValidationTests

    Private Const BREAKDOWN As String = "'0000020000: Receivables, breakdown and entered value differ"
    Private Const RULE_R010 As String = "'Fixed assets are negative'"
    Private Const RULE_R020 As String = "'Cost of sales exceed receivables'"

    ''' <summary>A test run (or a posting) with validation that writes revenue of unit C1000 in the first quarter.</summary>
    Private Shared Function Validate(ByVal aPath As String, Optional ByVal aTestRun As Boolean = True) As CSetDataResult
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(aPath)
        Dim lVectors As CVector() = {SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"), SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"),
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")}
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", aTestRun, SignHandlingType.NORMAL, True, lVectors,
            {New CDataInstance With {.Row = 0, .Column = 0, .Value = -150000, .DecimalPlaces = 2}}, UpdateModeType.Unconditional)
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        Return lResult
    End Function

    Private Shared Function Errors(ByVal aResult As CSetDataResult) As IEnumerable(Of String)
        Return aResult.Messages.Where(Function(p) p.MessageType = MessageType.Error).Select(Function(p) p.Message)
    End Function

    <Fact>
    Public Sub TheEngineOfVersion46ReportsFailingRulesAndTheBreakdown()
        Dim lResult As CSetDataResult = Validate(SampleDatabase.Build())
        Assert.Equal("Validation of unit 'C1000' in period '003' (first valuation)", lResult.Messages.Single(Function(p) p.MessageType = MessageType.Info).Message)
        Assert.Equal({BREAKDOWN & "'", RULE_R020}, Errors(lResult))

        ' without a breakdown difference and with R020 passing, nothing is reported
        Dim lPath As String = SampleDatabase.Build()
        SampleDatabase.Query(lPath, "UPDATE FILC_DB SET AW = HWE; UPDATE ValRl SET Opert = '>' WHERE ValRl = 'R020' AND Seqnr = '1'")
        Assert.Equal(MessageType.Info, Validate(lPath).Messages.Single().MessageType)
    End Sub

    <Fact>
    Public Sub TheOlderEngineReportsFailingRulesAndTheBreakdown()
        Dim lResult As CSetDataResult = Validate(SampleDatabase.Build(True))
        Assert.Equal("Validation of unit 'C1000' in period '003' (second valuation)", lResult.Messages.Single(Function(p) p.MessageType = MessageType.Info).Message)
        ' the older engine builds the breakdown text from the Messages table, each part followed by blanks
        Assert.Equal({BREAKDOWN & "  '", RULE_R020}, Errors(lResult))
    End Sub

    <Fact>
    Public Sub TheEngineOfVersion46KeepsTheErrorsOfEachValuation()
        Dim lPath As String = SampleDatabase.Build()
        SampleDatabase.Query(lPath, "INSERT INTO ValArea VALUES (2, 'Second valuation');" &
            "INSERT INTO MSysQueryDefs SELECT Name || '_HB2', SQL, LastUpdated FROM MSysQueryDefs WHERE Name IN ('Val_XL_Eval_Item', 'Val_XL_Eval_SumItem')")
        Dim lVectors As CVector() = {SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"), SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"),
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")}
        ' a posting, so that Val_Error keeps what the validation stored
        Dim lResult As CSetDataResult = SampleDatabase.LoggedOn(lPath).SetData("CONS", False, SignHandlingType.NORMAL, True, lVectors,
            {New CDataInstance With {.Row = 0, .Column = 0, .Value = -150000, .DecimalPlaces = 2}}, UpdateModeType.Unconditional)
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        ' the breakdown and R020 fail in both valuations
        Assert.Equal(2L, SampleDatabase.Query(lPath, "SELECT Count(*) FROM Val_Error WHERE HB = 0"))
        Assert.Equal(2L, SampleDatabase.Query(lPath, "SELECT Count(*) FROM Val_Error WHERE HB = 1"))
    End Sub

    <Fact>
    Public Sub TheEngineOfVersion46ReportsARuleItCannotEvaluate()
        Dim lPath As String = SampleDatabase.Build()
        SampleDatabase.Query(lPath, "UPDATE FILC_DB SET AW = HWE; UPDATE ValRl SET Opert = '=>' WHERE ValRl = 'R010' AND Seqnr = '1'")
        ' the unknown operator of R010 is reported for the unit
        Assert.StartsWith("Validation error ", Assert.Single(Errors(Validate(lPath))))
    End Sub

    <Fact>
    Public Sub TheEngineOfVersion46HasNothingToShowWhenNoCellIsWritten()
        Dim lPath As String = SampleDatabase.Build()
        SampleDatabase.Query(lPath, "UPDATE item SET sumitem = -1 WHERE item = '0000040000'")
        Dim lResult As CSetDataResult = Validate(lPath)
        Assert.Equal(SetDataResultType.Success, lResult.SuccessFlag)
        Assert.Equal("The item is a sum item and is computed", lResult.Messages.Single().Message)
    End Sub

    ''' <summary>
    ''' Rule R020 compares cost of sales (600) with receivables (120.5) under each operator; with
    ''' "+" the second operand becomes receivables plus fixed assets (620.5).
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TheOperatorsOfTheFormulasDecide(ByVal aLegacy As Boolean)
        For Each lCase As String() In {({"<=", "3", "fails"}), ({">", "3", "passes"}), ({"<>", "3", "passes"}), ({"=", "3", "fails"}),
                                       ({">=", "3", "passes"}), ({"<", "3", "fails"}), ({"<=", "4", "passes"}), ({">", "4", "fails"})}
            Dim lPath As String = SampleDatabase.Build(aLegacy)
            SampleDatabase.Query(lPath, "INSERT INTO ValRl (ValRl, Seqnr, Opert, Op1, Op2) VALUES ('R020', '4', '+', '3', '5');" &
                "INSERT INTO ValRl (ValRl, Seqnr, Op3, Param1, Value1, Param2, Value2) VALUES ('R020', '5', 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000010000');" &
                "UPDATE ValRl SET Opert = '" & lCase(0) & "', Op2 = '" & lCase(1) & "' WHERE ValRl = 'R020' AND Seqnr = '1'")
            Dim lErrors As List(Of String) = Errors(Validate(lPath)).ToList()
            Assert.True(lErrors.Contains(RULE_R020) = (lCase(2) = "fails"), String.Join(" ", lCase))
            Assert.DoesNotContain(RULE_R010, lErrors)
        Next
    End Sub

    ''' <summary>Adds rule aValRl with the message text aText to group G1 of the sample database.</summary>
    Private Shared Sub AddRule(ByVal aPath As String, ByVal aValRl As String, ByVal aText As String, ByVal aRows As String)
        SampleDatabase.Query(aPath, "INSERT INTO ValGrp_Rl VALUES ('G1', '" & aValRl & "'); INSERT INTO ValRl_Mess VALUES ('" & aValRl & "', 'E', 'M" & aValRl & "');" &
            "INSERT INTO ValMess VALUES ('M" & aValRl & "', 'E', '" & aText & "');" &
            "INSERT INTO ValRl (ValRl, Seqnr, Opert, Op1, Op2, Op3, Param1, Value1, Param2, Value2) VALUES " & aRows.Replace("(", "('" & aValRl & "', "))
    End Sub

    ''' <summary>
    ''' In the older engine a formula row may combine other formula rows: each result goes to its own
    ''' row, and NOT and OR work on the True and False of comparisons; a comparison of two zeros gives
    ''' no result, which counts as False.
    ''' </summary>
    <Fact>
    Public Sub TheOlderEngineCombinesFormulas()
        Dim lPath As String = SampleDatabase.Build(True)
        Const COST As String = "NULL, NULL, NULL, 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000050000'"
        Const RECEIVABLES As String = "NULL, NULL, NULL, 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000020000'"
        ' R030: not (cost of sales > receivables) fails; R040: cost of sales > receivables or 0 = 0 passes
        AddRule(lPath, "R030", "R030 fails", "('1', 'NOT', '2', NULL, NULL, NULL, NULL, NULL, NULL), ('2', '>', '3', '4', NULL, NULL, NULL, NULL, NULL)," &
            "('3', " & COST & "), ('4', " & RECEIVABLES & ")")
        AddRule(lPath, "R040", "R040 fails", "('1', 'OR', '2', '5', NULL, NULL, NULL, NULL, NULL), ('2', '>', '3', '4', NULL, NULL, NULL, NULL, NULL)," &
            "('3', " & COST & "), ('4', " & RECEIVABLES & "), ('5', '=', '6', '6', NULL, NULL, NULL, NULL, NULL), ('6', NULL, NULL, NULL, '0', NULL, NULL, NULL, NULL)")
        ' R020 compares cost of sales with receivables plus fixed assets (620.5)
        SampleDatabase.Query(lPath, "INSERT INTO ValRl (ValRl, Seqnr, Opert, Op1, Op2) VALUES ('R020', '4', '+', '3', '5');" &
            "INSERT INTO ValRl (ValRl, Seqnr, Op3, Param1, Value1, Param2, Value2) VALUES ('R020', '5', 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000010000');" &
            "UPDATE ValRl SET Opert = '>', Op2 = '4' WHERE ValRl = 'R020' AND Seqnr = '1'")
        Dim lErrors As List(Of String) = Errors(Validate(lPath, False)).ToList()
        Assert.Contains(RULE_R020, lErrors)
        Assert.Contains("'R030 fails'", lErrors)
        Assert.DoesNotContain("'R040 fails'", lErrors)
        ' the posting keeps the results of the formula rows of R020
        Assert.Equal("False|620.5", SampleDatabase.Query(lPath, "SELECT group_concat(Reslt, '|') FROM (SELECT Reslt FROM ValRl WHERE ValRl = 'R020' AND Seqnr IN ('1', '4') ORDER BY Seqnr)"))
    End Sub

    ''' <summary>The older engine reports a unit that no validation group is assigned to.</summary>
    <Fact>
    Public Sub TheOlderEngineReportsAUnitWithoutGroup()
        Dim lPath As String = SampleDatabase.Build(True)
        SampleDatabase.Query(lPath, "DELETE FROM ValGrp_Unit WHERE Bunit = 'C1000'")
        Assert.Equal({"No validation group for unit C1000 "}, Errors(Validate(lPath)))
    End Sub

    ''' <summary>When every cell is rejected, the older engine has no slice to validate and reports nothing.</summary>
    <Fact>
    Public Sub TheOlderEngineValidatesNothingWhenEveryCellIsRejected()
        Dim lPath As String = SampleDatabase.Build(True)
        SampleDatabase.Query(lPath, "UPDATE item SET sumitem = -1 WHERE item = '0000040000'")
        Assert.Equal({"The item is a sum item and is computed"}, Validate(lPath).Messages.Select(Function(p) p.Message))
    End Sub

    ''' <summary>
    ''' Operand queries with more than one row are compared row by row, on the key columns both have in
    ''' front of HW: R030 compares values by item and unit, R040 by item only.
    ''' </summary>
    <Fact>
    Public Sub TheOlderEngineComparesOperandRowsByTheirOwnKeys()
        Dim lPath As String = SampleDatabase.Build(True)
        Const SLICE As String = "PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PRyear] Text(255), [PPerid] Text(255), [PItclg] Text(255); SELECT "
        Const WHERE_SLICE As String = " FROM FILC_DB WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Ryear = [PRyear] AND Perid = [PPerid] AND Itclg = [PItclg]"
        SampleDatabase.Query(lPath, "INSERT INTO MSysQueryDefs VALUES ('Val_Dyn_Item_Unit', '" & SLICE & "Item, Bunit, HW" & WHERE_SLICE & ";', '2026-11-30 10:00:00');" &
            "INSERT INTO MSysQueryDefs VALUES ('Val_Dyn_Item', '" & SLICE & "Item, Sum(HW) AS HW" & WHERE_SLICE & " GROUP BY Item;', '2026-11-30 10:00:00')")
        ' R030: each value equals itself (passes); R040: each item total exceeds itself (fails)
        AddRule(lPath, "R030", "R030 fails", "('1', '=', '2', '2', NULL, NULL, NULL, NULL, NULL), ('2', NULL, NULL, NULL, 'Val_Dyn_Item_Unit', 'PItclg', '01', NULL, NULL)")
        AddRule(lPath, "R040", "R040 fails", "('1', '>', '2', '2', NULL, NULL, NULL, NULL, NULL), ('2', NULL, NULL, NULL, 'Val_Dyn_Item', 'PItclg', '01', NULL, NULL)")
        Dim lErrors As List(Of String) = Errors(Validate(lPath)).ToList()
        Assert.DoesNotContain("'R030 fails'", lErrors)
        Assert.Contains("'R040 fails'", lErrors)
    End Sub

End Class
