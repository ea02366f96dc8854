''' <summary>
''' Checks logon, Quit and the connector's metadata calls (aspects, characteristic definitions,
''' dependencies, documentation and program texts) against the sample database. Logon returns False
''' when the user, the password or the path is empty, and throws for a wrong password. After Quit,
''' or on a second Logon to another file, later calls must use the newly opened database. Two tests
''' reuse one connector across two logons and check that documentation and key figures come from the
''' second file.
''' </summary>
Public Class MetadataTests

    <Fact>
    Public Sub LogonOpensTheDatabaseAndQuitClosesIt()
        ' Uses New GAXL directly rather than LoggedOn, so the result of each logon and the Quit
        ' between them can be asserted.
        Dim lConnector As ISAPConsConnector = New GAXL
        Dim lPath As String = SampleDatabase.Build()
        Assert.True(lConnector.Logon(SampleDatabase.LogonData(lPath)))
        lConnector.Quit()
        ' After Quit the connector holds no database; a new logon opens it again.
        Assert.True(lConnector.Logon(SampleDatabase.LogonData(lPath)))
        ' After the second logon the aspect list holds exactly one aspect, CONS.
        Assert.Equal("CONS", lConnector.AspectList().Single().AspectID)
    End Sub

    <Fact>
    Public Sub ASecondLogonReadsTheNewDatabaseOnce()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' Reading documentation before the second logon means the next assertion shows it is
        ' replaced by the new file's details, not kept.
        lConnector.Documentation()
        Dim lPath As String = SampleDatabase.Build()
        Assert.True(lConnector.Logon(SampleDatabase.LogonData(lPath)))
        Assert.Equal(lPath, lConnector.Documentation().Database)
        ' the key figures are read once, so the key figure of a cell is found
        Dim lResult As CGetDataResult = lConnector.GetData("CONS", SignHandlingType.NORMAL, True, {
            SampleDatabase.Vector(DirectionType.None, "DIMEN", "C1"), SampleDatabase.Vector(DirectionType.None, "RVERS", "100"),
            SampleDatabase.Vector(DirectionType.None, "RYEAR", "2026"), SampleDatabase.Vector(DirectionType.None, "PERID", "Q1"),
            SampleDatabase.Vector(DirectionType.None, "KEYFIG", "HW"), SampleDatabase.Vector(DirectionType.X, "BUNIT", "C1000"),
            SampleDatabase.Vector(DirectionType.Y, "RITEM", "20000")})
        Assert.Equal("", lResult.Exception)
        ' Single() also fails if the cell comes back twice or not at all.
        Assert.Equal(12050, lResult.Data.Single().Value)
    End Sub

    <Fact>
    Public Sub LogonWithoutAliasesSucceeds()
        Dim lPath As String = SampleDatabase.Build()
        ' The alias table is emptied before logon; logon must still succeed with no alias rows.
        SampleDatabase.Query(lPath, "DELETE FROM GAXL_ALIAS")
        Assert.True(New GAXL().Logon(SampleDatabase.LogonData(lPath)))
    End Sub

    <Fact>
    Public Sub LogonWithAnEmptyFieldReturnsFalse()
        Dim lPath As String = SampleDatabase.Build()
        ' Each empty field makes Logon return False instead of throwing: first the user, then the
        ' password, then the path.
        Assert.False(New GAXL().Logon(SampleDatabase.LogonData(lPath, "")))
        Assert.False(New GAXL().Logon(SampleDatabase.LogonData(lPath, "ADMIN", "")))
        Assert.False(New GAXL().Logon(SampleDatabase.LogonData("")))
    End Sub

    <Fact>
    Public Sub LogonWithAWrongPasswordFails()
        ' Unlike the empty-field cases, a wrong password throws rather than returning False.
        Dim lError As ApplicationException = Assert.Throws(Of ApplicationException)(
            Function() New GAXL().Logon(SampleDatabase.LogonData(SampleDatabase.Build(), "ADMIN", "wrong")))
        Assert.Equal("Invalid user name or password", lError.Message)
    End Sub

    <Fact>
    Public Sub AspectListAndAspectGiveTheDatabasesAspect()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        Dim lAspect As CAspectInstance = lConnector.AspectList().Single()
        Assert.Equal("Consolidation sample", lAspect.AspectDescription)
        ' Aspect("CONS") gives the same description as the single entry of AspectList.
        Assert.Equal("Consolidation sample", lConnector.Aspect("CONS").AspectDescription)
    End Sub

    <Fact>
    Public Sub AnUnknownAspectGivesTheZiaText()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' The ZIA text is "Aspect &1 is not valid" (see GetProgramText below), with &1 replaced by
        ' the requested id. Aspect and AspectDefinitionList both use it.
        Assert.Equal("Aspect XYZ is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.Aspect("XYZ")).Message)
        Assert.Equal("Aspect XYZ is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.AspectDefinitionList("XYZ")).Message)
    End Sub

    <Fact>
    Public Sub AspectDefinitionListReadsTheCharacteristics()
        Dim lChars As List(Of CCharDefinition) = SampleDatabase.LoggedOn().AspectDefinitionList("CONS").ToList()
        ' The expected list fixes both which characteristics are returned and their order.
        Assert.Equal({"DIMEN", "RVERS", "RYEAR", "PERID", "BUNIT", "PBUNIT", "RITEM", "KEYFIG"}, lChars.Select(Function(p) p.CharId))
        Dim lUnit As CCharDefinition = lChars.Single(Function(p) p.CharId = "BUNIT")
        Assert.Equal("Consolidation unit", lUnit.Description)
        Assert.True(lUnit.IsSummable)
        ' BUNIT is summable, RYEAR is not.
        Assert.False(lChars.Single(Function(p) p.CharId = "RYEAR").IsSummable)
    End Sub

    <Fact>
    Public Sub DependantCharFollowsTheUsageFlags()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' BUNIT depends on DIMEN for its values but on nothing for its attributes, in line with
        ' CharAttributeList needing no binding; RITEM depends on nothing.
        Assert.Equal({"DIMEN"}, lConnector.DependantChar("CONS", "BUNIT", UsageType.Value))
        Assert.Empty(lConnector.DependantChar("CONS", "BUNIT", UsageType.Attribute))
        Assert.Empty(lConnector.DependantChar("CONS", "RITEM", UsageType.Value))
    End Sub

    <Fact>
    Public Sub DocumentationDescribesTheDatabase()
        Dim lPath As String = SampleDatabase.Build()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        Dim lDocu As CDocuInstance = lConnector.Documentation()
        Assert.Equal(lPath, lDocu.Database)
        Assert.Equal("ADMIN", lDocu.User)
        ' Version has four numeric parts. DbVersion has four parts and a parenthesised suffix.
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", lDocu.Version)
        Assert.Matches("^\d+\.\d+\.\d+\.\d+ \(.+\)$", lDocu.DbVersion)
        ' QueryDate is the database file's last write time, formatted in the invariant culture.
        Assert.Equal(IO.File.GetLastWriteTime(lPath).ToString(Globalization.CultureInfo.InvariantCulture), lDocu.QueryDate)
    End Sub

    <Fact>
    Public Sub GetProgramTextReadsTheTextTable()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        Assert.Equal("Aspect &1 is not valid", lConnector.GetProgramText("ZIA"))
        ' An unknown key returns the key followed by ": TEXT_NOT_FOUND" instead of throwing.
        Assert.Equal("NOPE: TEXT_NOT_FOUND", lConnector.GetProgramText("NOPE"))
    End Sub

End Class
