''' <summary>
''' Checks writing through SetData and the write check Updateable against fresh sample databases,
''' reading results back with GetData. Vectors builds the context every test shares: dimension C1, a
''' fixed year, the first quarter and key figure HW, followed by the test's own vectors.
''' RevenueAndCost and Read set up the usual grid of unit C1000 in version 100, and Read adds item
''' 90000 so each check sees net income recomputed from the posted items. Cells are addressed by Row
''' (position among the Y vectors) and Column (position among the X vectors). Messages are compared
''' as "row,column text", which fixes both their targets and their order. Several tests change the
''' database file with SampleDatabase.Query before logon to alter decimals or an authorization
''' query, or to force a failure.
''' </summary>
Public Class SetDataTests

    ''' <summary>Dimension C1, year 2026, first quarter, values, then the given vectors.</summary>
    Private Shared Function Vectors(ByVal ParamArray aVectors As CVector()) As List(Of CVector)
        ' The four fixed vectors come first; callers add RVERS, BUNIT and RITEM with whatever
        ' directions the test needs.
        Dim lResult As New List(Of CVector) From {
            SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"),
            SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"), SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW")}
        lResult.AddRange(aVectors)
        Return lResult
    End Function

    ''' <summary>Version 100, unit C1000 on X; revenue and cost of sales on Y.</summary>
    Private Shared Function RevenueAndCost() As List(Of CVector)
        ' The two Y vectors give row 0 (item 40000) and row 1 (item 50000); the single X vector
        ' gives column 0.
        Return Vectors(SampleDatabase.Vector(DirectionType.None, "RVERS", "100"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
                       SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "50000"))
    End Function

    ''' <summary>
    ''' Every cell is in EUR with two decimal places. Value is the whole-number amount at that
    ''' precision, as the four-decimal test shows with -15001234 stored as -1500.1234.
    ''' </summary>
    Private Shared Function Cell(ByVal aRow As Integer, ByVal aColumn As Integer, ByVal aValue As Long) As CDataInstance
        Return New CDataInstance With {.Row = aRow, .Column = aColumn, .Value = aValue, .DecimalPlaces = 2, .Unit = "EUR"}
    End Function

    ''' <summary>HW of unit C1000, version 100, for revenue, cost of sales and net income.</summary>
    Private Shared Function Read(ByVal aConnector As ISAPConsConnector) As IEnumerable(Of Long)
        ' Besides the two posted items, item 90000 is read as a third row, which is where net
        ' income appears.
        Dim lResult As CGetDataResult = aConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "RVERS", "100"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "50000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "90000")))
        ' Ordering by Row yields 40000, 50000, 90000 whatever order GetData returns the cells in.
        Return lResult.Data.OrderBy(Function(p) p.Row).Select(Function(p) p.Value)
    End Function

    Private Shared Function Messages(ByVal aResult As CSetDataResult) As IEnumerable(Of String)
        ' Renders each message as "row,column text" to match the expected strings in the
        ' assertions.
        Return aResult.Messages.Select(Function(p) p.Row & "," & p.Column & " " & p.Message)
    End Function

    <Fact>
    Public Sub APostingIsReadBackWithNetIncomeRecomputed()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' NORMAL sign handling reads back exactly what was entered. Unconditional is the only
        ' update mode accepted (see OnlyUnconditionalUpdatesAreSupported).
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(),
                                                           {Cell(0, 0, -150000), Cell(1, 0, 70000)}, UpdateModeType.Unconditional)
        Assert.Equal(SetDataResultType.Success, lResult.SuccessFlag)
        Assert.Empty(lResult.Messages)
        ' Net income is recomputed from the posted items: -150000 + 70000 = -80000.
        Assert.Equal({-150000L, 70000L, -80000L}, Read(lConnector))
    End Sub

    <Fact>
    Public Sub AValueWithFourDecimalsIsStoredWhole()
        Dim lPath As String = SampleDatabase.Build()
        ' Raising EUR to four decimals before logon makes the connector scale cell values by 10^4
        ' instead of 10^2.
        SampleDatabase.Query(lPath, "UPDATE Unit_T SET decimals = 4 WHERE Unit = 'EUR'")
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(),
            {New CDataInstance With {.Row = 0, .Column = 0, .Value = -15001234, .DecimalPlaces = 4, .Unit = "EUR"}}, UpdateModeType.Unconditional)
        Assert.Equal(SetDataResultType.Success, lResult.SuccessFlag)
        ' The stored HW is -15001234 / 10^4 = -1500.1234, compared to six decimals. The row is
        ' found by its stored keys, with the item padded to ten digits.
        Assert.Equal(-1500.1234, CDbl(SampleDatabase.Query(lPath, "SELECT HW FROM FILC_DB WHERE Rvers = '100' AND Perid = '003' AND Bunit = 'C1000' AND Item = '0000040000'")), 6)
        ' and read back whole
        Assert.Equal(-15001234L, Read(lConnector).First())
    End Sub

    <Fact>
    Public Sub ATestRunChangesNothing()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' True as the second argument makes this a test run: it reports Success, yet the read
        ' shows the sample's original figures, -100000 + 60000 = -40000.
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", True, SignHandlingType.NORMAL, False, RevenueAndCost(),
                                                           {Cell(0, 0, -150000), Cell(1, 0, 70000)}, UpdateModeType.Unconditional)
        Assert.Equal(SetDataResultType.Success, lResult.SuccessFlag)
        Assert.Equal({-100000L, 60000L, -40000L}, Read(lConnector))
    End Sub

    <Fact>
    Public Sub SignHandlingTurnsEnteredValues()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' Plus: everything entered positive, credit items are stored negative
        lConnector.SetData("CONS", False, SignHandlingType.Plus, False, RevenueAndCost(), {Cell(0, 0, 150000), Cell(1, 0, 70000)}, UpdateModeType.Unconditional)
        ' Plus: the revenue entered as 150000 is stored as -150000, cost stays 70000, and net
        ' income is -80000.
        Assert.Equal({-150000L, 70000L, -80000L}, Read(lConnector))
        ' Minus: everything entered negative, debit items are stored positive
        lConnector.SetData("CONS", False, SignHandlingType.Minus, False, RevenueAndCost(), {Cell(0, 0, -160000), Cell(1, 0, -90000)}, UpdateModeType.Unconditional)
        ' Minus: revenue -160000 stays negative, cost -90000 becomes 90000, and net income is
        ' -70000.
        Assert.Equal({-160000L, 90000L, -70000L}, Read(lConnector))
        ' Reverse: stored as entered
        lConnector.SetData("CONS", False, SignHandlingType.Reverse, False, RevenueAndCost(), {Cell(0, 0, 10000), Cell(1, 0, -20000)}, UpdateModeType.Unconditional)
        ' Reverse: 10000 and -20000 give net income -10000.
        Assert.Equal({10000L, -20000L, -10000L}, Read(lConnector))
    End Sub

    <Fact>
    Public Sub CellsThatMayNotBeWrittenAreReportedAndLeftAlone()
        Dim lPath As String = SampleDatabase.Build()
        ' CLERK is logged on to the same file that ADMIN writes to later in this test.
        Dim lClerk As ISAPConsConnector = SampleDatabase.LoggedOn(lPath, "CLERK", "clerk")
        ' the clerk may read but not write version 100
        Dim lResult As CSetDataResult = lClerk.SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(),
                                                       {Cell(0, 0, -150000), Cell(1, 0, 70000)}, UpdateModeType.Unconditional)
        ' The whole call reports Failure, each rejected cell gets its own message, and the stored
        ' figures stay at the sample values.
        Assert.Equal(SetDataResultType.Failure, lResult.SuccessFlag)
        Assert.Equal({"0,0 You may not write 100", "1,0 You may not write 100"}, Messages(lResult))
        Assert.Equal({-100000L, 60000L, -40000L}, Read(lClerk))

        ' a set, a unit of another dimension and a sum item are not written; the other cell is
        Dim lAdmin As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' The columns are C1000, EUROPE and M1000; the rows are items 40000 and 90000. Of the four
        ' cells given, only 0,0 may be written.
        lResult = lAdmin.SetData("CONS", False, SignHandlingType.NORMAL, False, Vectors(SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "EUROPE"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "M1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "90000")),
            {Cell(0, 0, -150000), Cell(0, 1, 1), Cell(0, 2, 2), Cell(1, 0, 3)}, UpdateModeType.Unconditional)
        ' One message for each rejected cell, in the order the cells were given: EUROPE is a set,
        ' M1000 lies outside dimension C1, and 90000 is a sum item.
        Assert.Equal({"0,1 EUROPE is a set and cannot be written", "0,2 The consolidation unit does not belong to the dimension",
                      "1,0 The item is a sum item and is computed"}, Messages(lResult))
        ' Revenue becomes -150000 while cost keeps 60000, so net income is recomputed as -90000.
        Assert.Equal({-150000L, 60000L, -90000L}, Read(lAdmin))
    End Sub

    <Fact>
    Public Sub AnAuthorizationQueryWithoutRowsRejectsTheValue()
        Dim lPath As String = SampleDatabase.Build()
        ' the query returns a row only for a value the user may write
        SampleDatabase.Query(lPath, "UPDATE GAXL_QUERIES SET sql = 'PARAMETERS [PRVERS] Text(255), [PUSER] Text(255); SELECT may_write FROM GAXL_AUTH " &
                             "WHERE user = [PUSER] AND char_id = ""RVERS"" AND value_id = [PRVERS] AND may_write = True;' WHERE ID = 'GAXL_AUTH_VAL_WRITE_RVERS'")
        ' The changed query is in place before this logon, so the clerk's write check runs through
        ' it.
        Dim lClerk As ISAPConsConnector = SampleDatabase.LoggedOn(lPath, "CLERK", "clerk")
        Dim lResult As CSetDataResult = lClerk.SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(),
                                                       {Cell(0, 0, -150000), Cell(1, 0, 70000)}, UpdateModeType.Unconditional)
        ' A query with no rows must yield per-cell messages, not an exception; the exception text
        ' is passed as the assertion's failure message.
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        Assert.Equal({"0,0 You may not write 100", "1,0 You may not write 100"}, Messages(lResult))
        Assert.Equal({-100000L, 60000L, -40000L}, Read(lClerk))
    End Sub

    <Fact>
    Public Sub ALogonToAnotherDatabaseChecksAgainstThatDatabase()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' the version (SetData) and the unit (Updateable) are checked last here and first after the logon
        Assert.Empty(lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(), {Cell(0, 0, -150000)}, UpdateModeType.Unconditional).Messages)
        Assert.Empty(lConnector.Updateable("CONS", Vectors(SampleDatabase.Vector(DirectionType.X, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.None, "BUNIT", "C1000"))).Messages)
        ' The second logon opens a fresh file; the checks that follow must run against it.
        Assert.True(lConnector.Logon(SampleDatabase.LogonData(SampleDatabase.Build())))
        ' Here RVERS is on X and EUROPE is the fixed unit, so the single cell is rejected as a
        ' set, with no exception.
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, Vectors(SampleDatabase.Vector(DirectionType.X, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.None, "BUNIT", "EUROPE")), {Cell(0, 0, -150000)}, UpdateModeType.Unconditional)
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        Assert.Equal({"0,0 EUROPE is a set and cannot be written"}, Messages(lResult))
        ' The same check through Updateable, with EUROPE on X instead, gives the same single
        ' message.
        lResult = lConnector.Updateable("CONS", Vectors(SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "EUROPE"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")))
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        Assert.Equal({"0,0 EUROPE is a set and cannot be written"}, Messages(lResult))
    End Sub

    <Fact>
    Public Sub TheUnitIsFoundWhereverTheDimensionsHoldIt()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' version and unit on X, one column; two items on Y
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, Vectors(
            SampleDatabase.Vector(DirectionType.X, "RVERS", "100"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "50000")),
            {Cell(0, 0, -150000), Cell(1, 0, 70000)}, UpdateModeType.Unconditional)
        ' Version and unit both on X still form one column, so cells 0,0 and 1,0 address items
        ' 40000 and 50000.
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        Assert.Empty(lResult.Messages)
        Assert.Equal({-150000L, 70000L, -80000L}, Read(lConnector))

        ' item and unit on Y, one row
        lResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, Vectors(SampleDatabase.Vector(DirectionType.X, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "BUNIT", "C1000")),
            {Cell(0, 0, -160000)}, UpdateModeType.Unconditional)
        Assert.Empty(lResult.Messages)
        ' Revenue is overwritten with -160000 while cost keeps 70000 from the first call, so net
        ' income is -90000.
        Assert.Equal({-160000L, 70000L, -90000L}, Read(lConnector))

        ' two items on X, the unit on Y
        lResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, Vectors(SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.X, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.X, "RITEM", "50000"),
            SampleDatabase.Vector(DirectionType.Y, "BUNIT", "C1000")), {Cell(0, 0, -170000), Cell(0, 1, 80000)}, UpdateModeType.Unconditional)
        Assert.True(String.IsNullOrEmpty(lResult.Exception), lResult.Exception)
        Assert.Empty(lResult.Messages)
        ' The columns now carry the items (0,0 is 40000 and 0,1 is 50000), and net income is
        ' -170000 + 80000 = -90000.
        Assert.Equal({-170000L, 80000L, -90000L}, Read(lConnector))
    End Sub

    <Fact>
    Public Sub OnlyUnconditionalUpdatesAreSupported()
        ' ReadFromDb is refused for the whole call: Failure, with the text in Exception rather
        ' than in per-cell messages.
        Dim lResult As CSetDataResult = SampleDatabase.LoggedOn().SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(),
                                                                          {Cell(0, 0, -150000)}, UpdateModeType.ReadFromDb)
        Assert.Equal(SetDataResultType.Failure, lResult.SuccessFlag)
        Assert.Equal("Update mode not supported: only unconditional updates are possible", lResult.Exception)
    End Sub

    <Fact>
    Public Sub AFailingSliceQueryRollsBackTheSlicePosting()
        Dim lPath As String = SampleDatabase.Build()
        ' the last slice query fails: the posting log written before it is rolled back
        SampleDatabase.Query(lPath, "CREATE TRIGGER KeepSlices BEFORE DELETE ON GAXL_SLICE BEGIN SELECT RAISE(ABORT, 'slices are kept'); END")
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        Dim lResult As CSetDataResult = lConnector.SetData("CONS", False, SignHandlingType.NORMAL, False, RevenueAndCost(),
                                                           {Cell(0, 0, -150000)}, UpdateModeType.Unconditional)
        Assert.Equal(SetDataResultType.Failure, lResult.SuccessFlag)
        ' The final message reports that the write was incomplete.
        Assert.Equal("The data was not written completely", lResult.Messages.Last().Message)
        ' GAXL_POSTED is empty again after the rollback.
        Assert.Equal(0L, SampleDatabase.Query(lPath, "SELECT Count(*) FROM GAXL_POSTED"))
        ' the merge before it stays
        Assert.Equal(-150000L, Read(lConnector).First())
    End Sub

    <Fact>
    Public Sub UpdateableGeneratesTheNetIncomeRowOfEverySlice()
        Dim lPath As String = SampleDatabase.Build()
        ' the second quarter has no net income rows for these units
        SampleDatabase.LoggedOn(lPath).Updateable("CONS", New List(Of CVector) From {
            SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"),
            SampleDatabase.Vector(DirectionType.None, "PERID", "Q2"), SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "C2000"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C3000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")})
        ' Exactly one net income row per unit now exists for the second quarter, although
        ' Updateable was given no values.
        Assert.Equal(2L, CLng(SampleDatabase.Query(lPath, "SELECT Count(*) FROM FILC_DB WHERE Perid = '006' AND Bunit IN ('C2000', 'C3000') AND Item = '0000090000'")))
    End Sub

    <Fact>
    Public Sub UpdateableReportsTheCellsThatCannotBeWritten()
        Dim lPath As String = SampleDatabase.Build()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        ' The same grid as the SetData case above, without values: columns C1000, EUROPE and
        ' M1000, rows 40000 and 90000.
        Dim lResult As CSetDataResult = lConnector.Updateable("CONS", Vectors(SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "EUROPE"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "M1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "90000")))
        ' Updateable reports Success even though cells are rejected; rejections appear only as
        ' messages.
        Assert.Equal(SetDataResultType.Success, lResult.SuccessFlag)
        ' Each rejected cell gets a single message. 1,1 is both a set and a sum item but reports
        ' only the set; 1,2 is both outside the dimension and a sum item but reports only the sum
        ' item. The expected order is fixed as listed.
        Assert.Equal({"0,1 EUROPE is a set and cannot be written", "1,1 EUROPE is a set and cannot be written",
                      "1,0 The item is a sum item and is computed", "0,2 The consolidation unit does not belong to the dimension",
                      "1,2 The item is a sum item and is computed"}, Messages(lResult))
        ' nothing is written
        Assert.Equal(0L, SampleDatabase.Query(lPath, "SELECT Count(*) FROM FILC_DB WHERE HW = 0"))

        ' a set as fixed value: no cell can be written
        lResult = lConnector.Updateable("CONS", Vectors(SampleDatabase.Vector(DirectionType.None, "BUNIT", "EUROPE"), SampleDatabase.Vector(DirectionType.X, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "50000")))
        ' With EUROPE fixed, both rows of the single column are rejected, one message per cell.
        Assert.Equal({"0,0 EUROPE is a set and cannot be written", "1,0 EUROPE is a set and cannot be written"}, Messages(lResult))

        ' a set and an ignored unit on Y: one message for each cell of the set, none for the ignored unit
        Dim lIgnored As CVector = SampleDatabase.Vector(DirectionType.Y, "BUNIT", "C2000")
        ' CanIgnore on this vector means its row, row 1, draws no message.
        lIgnored.CanIgnore = True
        lResult = lConnector.Updateable("CONS", Vectors(SampleDatabase.Vector(DirectionType.None, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.X, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.Y, "BUNIT", "EUROPE"), lIgnored))
        ' Only row 0, the EUROPE row in the RVERS column, is reported.
        Assert.Equal({"0,0 EUROPE is a set and cannot be written"}, Messages(lResult))
    End Sub

End Class
