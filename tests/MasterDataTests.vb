''' <summary>
''' Checks the connector's master-data reads (value lists, sets, hierarchies and attributes of
''' characteristics) for aspect CONS against a freshly built sample database, each through a
''' connector from SampleDatabase.LoggedOn. Bind wraps one characteristic/value pair as the
''' one-element selection that a dependent characteristic needs, here DIMEN for BUNIT, and Ids
''' projects returned values to their Id so whole lists can be compared in order. Error cases
''' compare the ApplicationException message, which fixes the exact wording with the offending
''' characteristic, set, hierarchy, attribute or value substituted into it.
''' </summary>
Public Class MasterDataTests

    ''' <summary>
    ''' Always yields exactly one binding; tests that need none pass an empty array {} instead, and
    ''' the missing-binding test relies on that empty selection.
    ''' </summary>
    Private Shared Function Bind(ByVal aCharId As String, ByVal aValueId As String) As CCharIdValueId()
        Return {New CCharIdValueId With {.CharId = aCharId, .ValueId = aValueId}}
    End Function

    ''' <summary>
    ''' The projection is deferred, and Assert.Equal enumerates it and compares element by element,
    ''' so each assertion also fixes the order in which the connector returns values.
    ''' </summary>
    Private Shared Function Ids(ByVal aValues As IEnumerable(Of CValue)) As IEnumerable(Of String)
        Return aValues.Select(Function(p) p.Id)
    End Function

    <Fact>
    Public Sub CharValueListFollowsTheBindingAndTheOutputExit()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' Binding DIMEN to C1 restricts BUNIT to the C-units, returned as C1000, C2000, C3000.
        Assert.Equal({"C1000", "C2000", "C3000"}, Ids(lConnector.CharValueList("CONS", "BUNIT", Bind("DIMEN", "C1"), TextType.Name)))
        ' Lowercase bunit and c2 still resolve to the M-units, so the characteristic id and the
        ' bound value are matched without regard to case.
        Assert.Equal({"M1000", "M2000"}, Ids(lConnector.CharValueList("CONS", "bunit", Bind("DIMEN", "c2"), TextType.Name)))
        ' item numbers are stored with leading zeros and shown without them
        Dim lItem As CValue = lConnector.CharValueList("CONS", "RITEM", {}, TextType.Name).First()
        Assert.Equal("10000", lItem.Id)
        Assert.Equal("Fixed assets", lItem.Text)
    End Sub

    <Fact>
    Public Sub CharValueListShowsTheValuesTheUserMayRead()
        Dim lAdmin As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' ADMIN sees both versions, 100 and 200.
        Assert.Equal({"100", "200"}, Ids(lAdmin.CharValueList("CONS", "RVERS", {}, TextType.Name)))
        ' CLERK logs on to a separate new file and sees only 100, so the value list is filtered by
        ' what the logged-on user may read.
        Dim lClerk As ISAPConsConnector = SampleDatabase.LoggedOn(SampleDatabase.Build(), "CLERK", "clerk")
        Assert.Equal({"100"}, Ids(lClerk.CharValueList("CONS", "RVERS", {}, TextType.Name)))
    End Sub

    <Fact>
    Public Sub AMissingBindingOrAnUnknownCharacteristicGivesTheCodesText()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' The same text is expected from three calls: a value list, a set list and a set's values
        ' of BUNIT without DIMEN. The set list call does pass a binding, but for RVERS, which does
        ' not satisfy BUNIT's dependency.
        Const NO_BINDING As String = "A dependent characteristic is not specified"
        Assert.Equal(NO_BINDING, Assert.Throws(Of ApplicationException)(Function() lConnector.CharValueList("CONS", "BUNIT", {}, TextType.Name)).Message)
        Assert.Equal(NO_BINDING, Assert.Throws(Of ApplicationException)(Function() lConnector.CharSetList("CONS", "BUNIT", Bind("RVERS", "100"))).Message)
        Assert.Equal(NO_BINDING, Assert.Throws(Of ApplicationException)(Function() lConnector.SetValues("CONS", "BUNIT", "ALL", {}, TextType.Name)).Message)
        ' attributes of BUNIT need no binding, but AttributeValue checks all selections
        Assert.Equal(2, lConnector.CharAttributeList("CONS", "BUNIT", {}).Count())
        Assert.Equal(NO_BINDING, Assert.Throws(Of ApplicationException)(Function() lConnector.AttributeValue("CONS", "BUNIT", "COUNTRY", "C1000", {})).Message)
        ' An unknown characteristic id is reported with the id substituted into the message.
        Assert.Equal("Characteristic XYZ is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.CharHierarchyList("CONS", "XYZ", {})).Message)
    End Sub

    <Fact>
    Public Sub CharSetListAndSetValuesReadTheSets()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' Both sets of BUNIT exist under C1. The values of ALL then follow the binding: the
        ' C-units for C1 and the M-units for C2.
        Assert.Equal({"ALL", "GERMANY"}, Ids(lConnector.CharSetList("CONS", "BUNIT", Bind("DIMEN", "C1"))))
        Assert.Equal({"C1000", "C2000", "C3000"}, Ids(lConnector.SetValues("CONS", "BUNIT", "ALL", Bind("DIMEN", "C1"), TextType.Name)))
        Assert.Equal({"M1000", "M2000"}, Ids(lConnector.SetValues("CONS", "BUNIT", "ALL", Bind("DIMEN", "C2"), TextType.Name)))
        ' RITEM needs no binding; its set PL holds items 40000 and 50000, returned without leading
        ' zeros.
        Assert.Equal({"40000", "50000"}, Ids(lConnector.SetValues("CONS", "RITEM", "PL", {}, TextType.Name)))
        ' GERMANY is listed under C1 but rejected under C2, so set validity is checked against the
        ' bound dimension.
        Assert.Equal("Set GERMANY is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.SetValues("CONS", "BUNIT", "GERMANY", Bind("DIMEN", "C2"), TextType.Name)).Message)
    End Sub

    <Fact>
    Public Sub CharHierarchyListAndHierarchyValuesReadTheHierarchies()
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn()
        ' Single() fails the test unless C1 has exactly one hierarchy; under C2 the list is empty.
        Dim lHier As CValue = lConnector.CharHierarchyList("CONS", "BUNIT", Bind("DIMEN", "C1")).Single()
        Assert.Equal("H1", lHier.Id)
        Assert.Equal("Group structure", lHier.Text)
        Assert.Empty(lConnector.CharHierarchyList("CONS", "BUNIT", Bind("DIMEN", "C2")))

        Dim lNodes As List(Of CHryValue) = lConnector.HierarchyValues("CONS", "BUNIT", "H1", Bind("DIMEN", "C1"), TextType.Name).ToList()
        ' Nodes come parent first: GROUP at level 0, then C3000 as a leaf and EUROPE as an inner
        ' node at level 1, then EUROPE's two leaves at level 2.
        Assert.Equal({"GROUP", "C3000", "EUROPE", "C1000", "C2000"}, lNodes.Select(Function(p) p.Value))
        Assert.Equal({0, 1, 1, 2, 2}, lNodes.Select(Function(p) p.HierLevel))
        Assert.Equal({False, True, False, True, True}, lNodes.Select(Function(p) p.IsLeaf))
        ' Index 3 is C1000, and its ParentCharId is the node value EUROPE directly above it.
        Assert.Equal("EUROPE", lNodes(3).ParentCharId)
        ' two top nodes are both on level 1
        Assert.Equal({1, 2, 2, 2, 1, 2, 2}, lConnector.HierarchyValues("CONS", "RITEM", "FS", {}, TextType.Name).Select(Function(p) p.HierLevel))
        ' H1 is the only hierarchy under C1, so H2 is rejected with its name in the text.
        Assert.Equal("Hierarchy H2 is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.HierarchyValues("CONS", "BUNIT", "H2", Bind("DIMEN", "C1"), TextType.Name)).Message)
    End Sub

    <Fact>
    Public Sub CharAttributeListAndAttributeValueReadTheAttributes()
        ' Uses its own file because it adds an attribute and its stored query before any connector
        ' logs on.
        Dim lPath As String = SampleDatabase.Build()
        ' an attribute query that also returns the characteristic's AlphaExit, empty for BUNIT
        SampleDatabase.Query(lPath, "INSERT INTO CharAttr VALUES ('BUNIT', 'ISO', 'Country code', -1);" &
            "INSERT INTO MSysQueryDefs VALUES ('GAXL_ATTR_VAL_BUNIT_ISO', 'PARAMETERS [PBUNIT] Text(255), [PDIMEN] Text(255); " &
            "SELECT Country AS [Value], GAXL_CHAR_DEF.AlphaExit FROM Bunit_T, GAXL_CHAR_DEF WHERE Bunit = [PBUNIT] AND Dimen = [PDIMEN] AND GAXL_CHAR_DEF.char_id = ""BUNIT"";', '2026-11-30 10:00:00')")
        ' The logon comes after the inserts, so the added ISO attribute and its query are in the
        ' database the connector opens.
        Dim lConnector As ISAPConsConnector = SampleDatabase.LoggedOn(lPath)
        ' a hidden attribute is not listed
        Assert.Equal({"SIGN"}, Ids(lConnector.CharAttributeList("CONS", "RITEM", {})))
        Assert.Equal("USD", lConnector.AttributeValue("CONS", "BUNIT", "CURRENCY", "C3000", Bind("DIMEN", "C1")))
        ' The added query takes the unit and the bound dimension as PBUNIT and PDIMEN and returns
        ' DE for C1000 in C1; the extra AlphaExit column beside Value does not change the answer.
        Assert.Equal("DE", lConnector.AttributeValue("CONS", "BUNIT", "ISO", "C1000", Bind("DIMEN", "C1")))
        ' the input exit pads the item number to the stored form
        Assert.Equal("-", lConnector.AttributeValue("CONS", "RITEM", "SIGN", "40000", {}))
        ' An attribute not defined for RITEM is rejected by name.
        Assert.Equal("Attribute COLOR is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.AttributeValue("CONS", "RITEM", "COLOR", "40000", {})).Message)
        ' The message shows the value after the input exit, 99999 padded to ten digits as
        ' 0000099999, and names the characteristic by its text Item rather than by RITEM.
        Assert.Equal("Characteristic value Item = 0000099999 is not valid", Assert.Throws(Of ApplicationException)(Function() lConnector.AttributeValue("CONS", "RITEM", "SIGN", "99999", {})).Message)
    End Sub

End Class
