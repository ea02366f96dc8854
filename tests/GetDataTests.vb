''' <summary>
''' Checks the connector's GetData on aspect CONS against the sample database, one behaviour per
''' test. Each test builds a vector list, mostly through Vectors, which puts the fixed dimension,
''' version, year and period in front. Each result is then read either as cells through Cells or as
''' its Exception text. Cells asserts an empty Exception first, so a failed call stops there and
''' shows its message. Tests that change data take a path from SampleDatabase.Build, run SQL on it
''' with Query and log on to that path; the others call LoggedOn() without a path. The expected
''' numbers rest on the sample data and recur from test to test.
''' </summary>
Public Class GetDataTests

    ''' <summary>Dimension C1, version 100, year 2026, first quarter, then the given vectors.</summary>
    Private Shared Function Vectors(ByVal ParamArray aVectors As CVector()) As List(Of CVector)
        ' The fixed four come first and the caller's vectors follow in their own order. Callers
        ' may still edit the returned list: GetDataReportsMissingHeadersKeyFiguresAndSums removes
        ' RVERS, and RepeatedVectorsOfACharacteristicAreCheckedAgainstTheFirst gives RVERS a
        ' second time.
        Dim lResult As New List(Of CVector) From {
            SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"), SampleDatabase.Vector(DirectionType.None, "PERID", "Q1")}
        lResult.AddRange(aVectors)
        Return lResult
    End Function

    ''' <summary>The cells as "row,column=value unit", value unscaled.</summary>
    Private Shared Function Cells(ByVal aResult As CGetDataResult) As IEnumerable(Of String)
        ' A successful call must leave Exception as the empty string rather than Nothing; any
        ' error text fails the test here and appears in the assert message.
        Assert.Equal("", aResult.Exception)
        ' Sorting by row, then column, makes the order of Data irrelevant. The invariant culture
        ' keeps "." as the decimal point on any machine, so Value 12050 with DecimalPlaces 2 gives
        ' "120.5". An empty or missing Unit leaves a trailing space, as
        ' UnitsAndDecimalsFollowTheKeyFigure expects when units are turned off.
        Return aResult.Data.OrderBy(Function(p) p.Row).ThenBy(Function(p) p.Column).Select(
            Function(p) p.Row & "," & p.Column & "=" & (p.Value / 10 ^ p.DecimalPlaces).ToString(Globalization.CultureInfo.InvariantCulture) & " " & p.Unit)
    End Function

    <Fact>
    Public Sub GetDataReadsSingleValues()
        ' X vectors become columns and Y vectors become rows, in the order given: C1000 is column
        ' 0, C2000 column 1, item 20000 row 0 and item 40000 row 1. KEYFIG HW is fixed here.
        Dim lResult As CGetDataResult = SampleDatabase.LoggedOn().GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C2000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")))
        Assert.Equal({"0,0=120.5 EUR", "0,1=80.25 EUR", "1,0=-1000 EUR", "1,1=-300 EUR"}, Cells(lResult))
        ' Every HW cell comes back with two decimal places, whatever its value.
        Assert.All(lResult.Data, Sub(p) Assert.Equal(2, p.DecimalPlaces))
    End Sub

    <Fact>
    Public Sub GetDataSumsOverASetAndAHierarchyNode()
        ' A node vector needs IsNode and its hierarchy in HierId; a set vector needs IsSet. On
        ' item 20000 the set GERMANY gives 200.75, which equals C1000 (120.5) plus C2000 (80.25)
        ' from GetDataReadsSingleValues, and the node GROUP gives 50 more.
        Dim lNode As CVector = SampleDatabase.Vector(DirectionType.X, "BUNIT", "GROUP")
        lNode.IsNode = True
        lNode.HierId = "H1"
        Dim lSet As CVector = SampleDatabase.Vector(DirectionType.X, "BUNIT", "GERMANY")
        lSet.IsSet = True
        ' PL stands for the items of the set PL (GAXL_EXPAND_RITEM), shown with turned sign (GAXL_SIGN)
        Assert.Equal({"0,0=250.75 EUR", "0,1=200.75 EUR", "1,0=600 EUR", "1,1=500 EUR"}, Cells(SampleDatabase.LoggedOn().GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), lNode, lSet,
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "PL")))))
    End Sub

    <Fact>
    Public Sub SignHandlingTurnsTheSignsOfItemsAndRules()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' Rows follow the Y order: 40000 is row 0, 10000 row 1 and PL row 2, all in column 0 for
        ' C1000. Across the three handlings, 40000 moves between -1000 and 1000 and 10000 between
        ' 500 and -500, while PL reads 400 each time.
        Dim lVectors As List(Of CVector) = Vectors(SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "10000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "PL"))
        ' NORMAL keeps the stored signs but for the GAXL_SIGN rule on PL
        Assert.Equal({"0,0=-1000 EUR", "1,0=500 EUR", "2,0=400 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, lVectors)))
        ' INVERT turns items of sign "-"
        Assert.Equal({"0,0=1000 EUR", "1,0=500 EUR", "2,0=400 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.INVERT, True, lVectors)))
        ' any other sign handling turns every value
        Assert.Equal({"0,0=1000 EUR", "1,0=-500 EUR", "2,0=400 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.AUTO_CONSOLIDATION, True, lVectors)))
        ' under INVERT a set whose items have different signs is ambiguous
        Assert.Equal("Sign handling is ambiguous", lConnector.GetData("CONS", SignHandlingType.INVERT, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "BALANCE"))).Exception)
    End Sub

    <Fact>
    Public Sub UnitsAndDecimalsFollowTheKeyFigure()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' BUNIT C3000 is fixed and the key figure lies on X, so column 0 is HW and column 1 is
        ' QTY. HW comes in USD with two decimals, QTY in PC with one. With aReturnUnits False the
        ' units are empty, but DecimalPlaces is still filled, so the unscaled values do not
        ' change.
        Dim lVectors As List(Of CVector) = Vectors(SampleDatabase.Vector(DirectionType.None, "BUNIT", "C3000"),
            SampleDatabase.Vector(DirectionType.X, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "KEYFIG", "QTY"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"))
        Assert.Equal({"0,0=-250 USD", "0,1=-10 PC"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, lVectors)))
        Dim lResult As CGetDataResult = lConnector.GetData("CONS", SignHandlingType.NORMAL, False, lVectors)
        Assert.Equal({"0,0=-250 ", "0,1=-10 "}, Cells(lResult))
        Assert.Equal({2, 1}, lResult.Data.OrderBy(Function(p) p.Column).Select(Function(p) p.DecimalPlaces))
        ' the currency depends on the unit, so summing over units has no unit
        Assert.Equal("The unit of Consolidation unit is missing", lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "RITEM", "40000"))).Exception)
    End Sub

    <Fact>
    Public Sub GetDataReportsMissingHeadersKeyFiguresAndSums()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' These two calls pass bare arrays with no fixed part and no key figure. A single axis is
        ' reported as the other axis lacking a header, so the header check is reported ahead of
        ' everything else these calls lack.
        Assert.Equal("The X axis has no valid header", lConnector.GetData("CONS", SignHandlingType.NORMAL, True, {SampleDatabase.Vector(DirectionType.Y, "KEYFIG", "HW")}).Exception)
        Assert.Equal("The Y axis has no valid header", lConnector.GetData("CONS", SignHandlingType.NORMAL, True, {SampleDatabase.Vector(DirectionType.X, "KEYFIG", "HW")}).Exception)
        Dim lAxes As CVector() = {SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")}
        ' With both axes and the fixed part but no KEYFIG, the call fails. A KEYFIG with an
        ' unknown value gives a message that names the characteristic by its description, "Key
        ' figure", along with the value.
        Assert.Equal("No key figure is specified", lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(lAxes)).Exception)
        Assert.Equal("Characteristic value Key figure = XX is not valid", lConnector.GetData("CONS", SignHandlingType.NORMAL, True,
            Vectors(lAxes.Concat({SampleDatabase.Vector(DirectionType.None, "KEYFIG", "XX")}).ToArray())).Exception)
        ' a characteristic that is neither fixed nor on an axis is summed, which a version cannot be
        Dim lNoVersion As List(Of CVector) = Vectors(lAxes.Concat({SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW")}).ToArray())
        lNoVersion.RemoveAll(Function(p) p.CharId = "RVERS")
        Assert.Equal("Characteristic Version cannot be summed", lConnector.GetData("CONS", SignHandlingType.NORMAL, True, lNoVersion).Exception)
    End Sub

    <Fact>
    Public Sub RepeatedVectorsOfACharacteristicAreCheckedAgainstTheFirst()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' the version given twice in the fixed part
        Assert.Equal({"0,0=120.5 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "RVERS", "100"), SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000")))))
        ' a second run of items on the Y axis agrees on line 0 and not on line 1, which is dropped
        Assert.Equal({"0,0=120.5 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"),
            SampleDatabase.Vector(DirectionType.Y, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.Y, "KEYFIG", "HW"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "50000")))))
    End Sub

    <Fact>
    Public Sub AKeyFigurePatternReadsItsKeyFigures()
        ' H* stands for the key figures that match the pattern. It yields one column, holding the
        ' same 120.5 as HW for C1000 on item 20000, so only HW matched here.
        Assert.Equal({"0,0=120.5 EUR"}, Cells(SampleDatabase.LoggedOn().GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "BUNIT", "C1000"), SampleDatabase.Vector(DirectionType.X, "KEYFIG", "H*"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000")))))
    End Sub

    <Fact>
    Public Sub PatternsAndSetsOfOneCharacteristicExpandTheirOwnMembers()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' *9* matches net income, which is in no set
        Dim lSet As CVector = SampleDatabase.Vector(DirectionType.Y, "RITEM", "PL")
        Dim lPattern As CVector = SampleDatabase.Vector(DirectionType.Y, "RITEM", "*9*")
        Dim lAxes As CVector() = {SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000")}
        ' Each vector expands only its own members and keeps its own place among the rows. The set
        ' PL sums to 400 and the pattern *9* to -400, so swapping the two vectors swaps the two
        ' rows.
        Assert.Equal({"0,0=400 EUR", "1,0=-400 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(lAxes.Concat({lSet, lPattern}).ToArray()))))
        Assert.Equal({"0,0=-400 EUR", "1,0=400 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(lAxes.Concat({lPattern, lSet}).ToArray()))))
    End Sub

    <Fact>
    Public Sub ANodeCountsTheMembersOfAllItsNodes()
        ' After these edits the sum on item 20000 stays 250.75, the value GROUP gave in
        ' GetDataSumsOverASetAndAHierarchyNode. So a member that hangs below a nested node is
        ' counted once.
        Dim lPath As String = SampleDatabase.Build()
        ' GROUP holds the nodes EUROPE (C1000, C2000) and AMERICAS (C3000)
        SampleDatabase.Query(lPath, "UPDATE HierNode SET parent_id = 'AMERICAS', depth = 2 WHERE node_id = 'C3000'; " &
            "INSERT INTO HierNode VALUES ('BUNIT', 'GROUP', 'AMERICAS', 'Americas', 0, 1);")
        Dim lNode As CVector = SampleDatabase.Vector(DirectionType.X, "BUNIT", "GROUP")
        lNode.IsNode = True
        lNode.HierId = "H1"
        Assert.Equal({"0,0=250.75 EUR"}, Cells(SampleDatabase.LoggedOn(lPath).GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), lNode, SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000")))))
    End Sub

    <Fact>
    Public Sub AnAliasForSetsLeavesSingleValuesAlone()
        Dim lPath As String = SampleDatabase.Build()
        ' With the alias row in place, the single value C1000 still reads 120.5 and the set
        ' GERMANY still reads 200.75. These are the same cells the unaltered database gives in
        ' GetDataReadsSingleValues and GetDataSumsOverASetAndAHierarchyNode.
        SampleDatabase.Query(lPath, "INSERT INTO GAXL_ALIAS VALUES ('BUNIT', 'BUNIT', 'S', 'S');")
        Dim lSet As CVector = SampleDatabase.Vector(DirectionType.X, "BUNIT", "GERMANY")
        lSet.IsSet = True
        Assert.Equal({"0,0=120.5 EUR", "0,1=200.75 EUR"}, Cells(SampleDatabase.LoggedOn(lPath).GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"), lSet,
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000")))))
    End Sub

    <Fact>
    Public Sub SetsThatDependOnTheDimensionAreExpandedPerDimension()
        ' revenue of the named sets GERMANY in dimension C1 and ALL in C2 (GAXL_SET_VAL_BUNIT binds the dimension)
        Dim lGermany As CVector = SampleDatabase.Vector(DirectionType.X, "BUNIT", "GERMANY")
        lGermany.IsSet = True
        Dim lAll As CVector = SampleDatabase.Vector(DirectionType.X, "BUNIT", "ALL")
        lAll.IsSet = True
        ' Vectors is not used here because the dimension must lie on the X axis rather than be
        ' fixed. The X vectors pair by position into two columns: C1 with GERMANY and C2 with ALL.
        ' In C1, GERMANY gives -1000 + -300 = -1300, the item-40000 values of C1000 and C2000 from
        ' GetDataReadsSingleValues.
        Assert.Equal({"0,0=-1300 EUR", "0,1=-1300 EUR"}, Cells(SampleDatabase.LoggedOn().GetData("CONS", SignHandlingType.NORMAL, True, New List(Of CVector) From {
            SampleDatabase.Vector(DirectionType.None, "RVERS", "100"), SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"),
            SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"), SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"),
            SampleDatabase.Vector(DirectionType.X, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.X, "DIMEN", "C2"), lGermany, lAll})))
    End Sub

    <Fact>
    Public Sub AnExpansionThatWaitsForABindingLeavesTheNextRequestWhole()
        ' IsSet = -1 is True as Access stores it, so PBUNIT becomes a characteristic with sets.
        ' The added saved query expands a partner set to those BUNIT set values whose unit belongs
        ' to the dimension passed as PDIMEN.
        Dim lPath As String = SampleDatabase.Build()
        ' partner units come in sets of the dimension's units
        SampleDatabase.Query(lPath, "UPDATE GAXL_CHAR_DEF SET IsSet = -1 WHERE char_id = 'PBUNIT'; INSERT INTO MSysQueryDefs VALUES ('GAXL_EXPAND_PBUNIT', " &
            "'PARAMETERS [PDIMEN] Text(255); SELECT CharSetVal.set_id, CharSetVal.value_id, False AS IsSet FROM CharSetVal, Bunit_T " &
            "WHERE CharSetVal.char_id = ""BUNIT"" AND Bunit_T.Bunit = CharSetVal.value_id AND Bunit_T.Dimen = [PDIMEN];', '2026-11-30 10:00:00');")
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        ' the partner's expansion waits for one of two dimensions
        lConnector.GetData("CONS", SignHandlingType.NORMAL, True, New List(Of CVector) From {
            SampleDatabase.Vector(DirectionType.None, "RVERS", "100"), SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"),
            SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"), SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"),
            SampleDatabase.Vector(DirectionType.None, "PBUNIT", "NNNN"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"),
            SampleDatabase.Vector(DirectionType.X, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.X, "DIMEN", "C2")})
        ' The first call's result is not checked. What matters is that this next request, which no
        ' longer gives PBUNIT, returns the same -1000 for C1000 on item 40000 as
        ' GetDataReadsSingleValues.
        Assert.Equal({"0,0=-1000 EUR"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000"),
            SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000")))))
    End Sub

    <Fact>
    Public Sub UnitColumnsUnitsWithoutDecimalsAndKeyFiguresOnBothAxes()
        Dim lPath As String = SampleDatabase.Build()
        ' PC has no decimals, and the unit of HW is read from the column Tcurr
        SampleDatabase.Query(lPath, "UPDATE Unit_T SET decimals = 0 WHERE Unit = 'PC'; UPDATE GAXL_KEYFIG SET unit = 'Tcurr' WHERE value_id = 'HW'; " &
            "UPDATE FILC_DB SET Tcurr = 'USD' WHERE Bunit = 'C3000'")
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        ' Compared with UnitsAndDecimalsFollowTheKeyFigure, HW now takes its unit from the Tcurr
        ' column of C3000, which is set to USD, so its cell is unchanged. QTY keeps -10 PC, but
        ' with PC set to 0 decimals it reports DecimalPlaces 0 instead of 1.
        Dim lResult As CGetDataResult = lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(SampleDatabase.Vector(DirectionType.None, "BUNIT", "C3000"),
            SampleDatabase.Vector(DirectionType.X, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "KEYFIG", "QTY"), SampleDatabase.Vector(DirectionType.Y, "RITEM", "40000")))
        Assert.Equal({"0,0=-250 USD", "0,1=-10 PC"}, Cells(lResult))
        Assert.Equal({2, 0}, lResult.Data.OrderBy(Function(p) p.Column).Select(Function(p) p.DecimalPlaces))
        ' with the key figure on both axes and all else fixed there is nothing to group by
        Assert.Equal({"0,0=-250 USD"}, Cells(lConnector.GetData("CONS", SignHandlingType.NORMAL, True, Vectors(SampleDatabase.Vector(DirectionType.None, "BUNIT", "C3000"),
            SampleDatabase.Vector(DirectionType.None, "RITEM", "40000"), SampleDatabase.Vector(DirectionType.X, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.Y, "KEYFIG", "HW")))))
    End Sub

End Class
