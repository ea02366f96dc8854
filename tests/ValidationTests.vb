Public Class ValidationTests

    Private Const BREAKDOWN As String = "'0000020000: Receivables, breakdown and entered value differ"
    Private Const RULE_R010 As String = "'Fixed assets are negative'"
    Private Const RULE_R020 As String = "'Cost of sales exceed receivables'"

    ''' <summary>A test run with validation that writes revenue of unit C1000 in the first quarter.</summary>
    Private Shared Function Validate(ByVal aPath As String) As CSetDataResult
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(aPath)
        Dim lVectors As CVector() = {SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"), SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"),
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")}
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", True, SignHandlingType.NORMAL, True, lVectors,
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

End Class
