' The connector keeps process-wide state (the open GAXL_QUERIES table, caches, the saved config
' file), as a host that runs one connector at a time may; so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds a fresh database from example/Sample.sql for each test and logs on to it through GAXL,
''' as the host program does.
''' </summary>
Friend Module SampleDatabase

    ''' <summary>A new database from Sample.sql, in the older layout when aLegacy is set (Legacy.sql).</summary>
    Friend Function Build(Optional ByVal aLegacy As Boolean = False) As String
        Dim lPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "sapconsaccess-" & Guid.NewGuid().ToString("N") & ".db")
        Query(lPath, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.sql")))
        If aLegacy Then
            Query(lPath, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Legacy.sql")))
        End If
        Return lPath
    End Function

    ''' <summary>Runs SQL on the database file directly, beside the connector.</summary>
    Friend Function Query(ByVal aPath As String, ByVal aSql As String) As Object
        Using lConnection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & aPath)
            lConnection.Open()
            Using lCommand As Mono.Data.Sqlite.SqliteCommand = lConnection.CreateCommand()
                lCommand.CommandText = aSql
                Return lCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    Friend Function LogonData(ByVal aPath As String, Optional ByVal aUser As String = "ADMIN", Optional ByVal aPassword As String = "secret") As CLogonData
        Return New CLogonData With {.SystemId = aPath, .User = aUser, .Password = aPassword}
    End Function

    ''' <summary>A connector logged on to aPath, or to a new database.</summary>
    Friend Function LoggedOn(Optional ByVal aPath As String = Nothing, Optional ByVal aUser As String = "ADMIN", Optional ByVal aPassword As String = "secret") As ISAPConsConnector
        Dim lConnector As ISAPConsConnector = New GAXL
        Assert.True(lConnector.Logon(LogonData(If(aPath, Build()), aUser, aPassword)))
        Return lConnector
    End Function

    Friend Function Vector(ByVal aDirection As DirectionType, ByVal aCharId As String, ByVal aValueId As String) As CVector
        Return New CVector With {.Direction = aDirection, .CharId = aCharId, .ValueId = aValueId}
    End Function

End Module
